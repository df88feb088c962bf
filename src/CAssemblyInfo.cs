using System.Reflection;
using System.Windows.Forms;
using System.Runtime.CompilerServices;


///  ============================================================================
///  <summary> Wrapper for accessor and mutator methods on the Assembly Info on the running code </summary>
///  ============================================================================
namespace CrmSynchAddIn
{
	/// <summary>
	/// Summary description for CAssemblyInfo.
	/// </summary>
	public class CAssemblyInfo
	{
		/// <summary>
		/// <para>The assembly information is based upon the executing Assembly (default) but can be changed</para>
		/// </summary>
		Assembly _assembly;


		/// <summary>
		/// <para>The default constructor initialises the target 'assembly' as the current executing code</para>
		/// </summary>
		public CAssemblyInfo() 
		{
			//
			// Bind to the current assembly
			//
			_assembly = Assembly.GetExecutingAssembly();
			return;
		}  // No explicit destructor required for this type of class
        
		/// <summary>
		/// <para>To bind to the executing method (default), call nothing, or to test a different attribute,
		///       add the required code at the earliest opportunity within the running code</para>
		///  This is a write only property
		/// </summary>
		public System.Reflection.Assembly Target
		{
			set 
			{
				_assembly = value;
				return;
			}
		}
        

		/// <summary>
		/// <para>Retrieve the Company attribute for the current assembly 
        ///       (or the externally provided assembly if bound via the Target property)</para>
		/// </summary>
		public string Company
		{
			get 
			{
				AssemblyCompanyAttribute companyAttribute;
				companyAttribute = ((AssemblyCompanyAttribute) _assembly.GetCustomAttributes(typeof(AssemblyCompanyAttribute), false)[0]);
				return companyAttribute.Company.ToString(System.Globalization.CultureInfo.InvariantCulture);
			}
		}  // No explicit mutator for this attribute defined


		/// <summary>
		/// <para>Retrieve the Copyright attribute for the current assembly 
        ///       (or the externally provided assembly if bound via the Target property)</para>
		/// </summary>
		public string Copyright
		{
			get 
			{
				AssemblyCopyrightAttribute copyrightAttribute;
				copyrightAttribute = ((AssemblyCopyrightAttribute) _assembly.GetCustomAttributes(typeof(AssemblyCopyrightAttribute), false)[0]);
				return copyrightAttribute.Copyright;
			}
		}  // No explicit mutator for this attribute defined
		

		/// <summary>
		/// <para>Retrieve the Description attribute for the current assembly 
        ///       (or the externally provided assembly if bound via the Target property)</para>
		/// </summary>
		public string Description
		{
			get 
			{
				AssemblyDescriptionAttribute descriptionAttribute;
				descriptionAttribute = ((AssemblyDescriptionAttribute) _assembly.GetCustomAttributes(typeof(AssemblyDescriptionAttribute), false)[0]);
				return descriptionAttribute.Description;
			}
		}  // No explicit mutator for this attribute defined


		/// <summary>
		/// <para>Retrieve the Product attribute for the current assembly 
        ///       (or the externally provided assembly if bound via the Target property)</para>
		/// </summary>
		public string Product
		{
			get 
			{
				AssemblyProductAttribute productAttribute;
				productAttribute = ((AssemblyProductAttribute) _assembly.GetCustomAttributes(typeof(AssemblyProductAttribute), false)[0]);
				return productAttribute.Product;
			}
		} // No explicit mutator for this attribute defined


		/// <summary>
		/// <para>Retrieve the Title attribute for the current assembly 
        ///       (or the externally provided assembly if bound via the Target property)</para>
		/// </summary>
		public string Title
		{
			get 
			{
				AssemblyTitleAttribute titleAttribute;
				titleAttribute = ((AssemblyTitleAttribute) _assembly.GetCustomAttributes(typeof(AssemblyTitleAttribute), false)[0]);
				return titleAttribute.Title;
			}
		} // No explicit mutator for this attribute defined


		/// <summary>
		/// <para>Retrieve the Trademark attribute for the current assembly 
        ///       (or the externally provided assembly if bound via the Target property)</para>
		/// </summary>
		public string Trademark
		{
			get 
			{
				AssemblyTrademarkAttribute trademarkAttribute;
				trademarkAttribute = ((AssemblyTrademarkAttribute) _assembly.GetCustomAttributes(typeof(AssemblyTrademarkAttribute), false)[0]);
				return trademarkAttribute.Trademark;
			}
		} // No explicit mutator for this attribute defined

	} // of Class CAssemblyInfo
} // of Namespace
