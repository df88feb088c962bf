using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

namespace CrmSynchAddIn.com.ralvonex.outlook
{
	/// <remarks/>
	[Serializable]
	[GeneratedCode("System.Xml", "4.7.3056.0")]
	[DebuggerStepThrough]
	[DesignerCategory("code")]
	[XmlType(Namespace = "http://tempuri.org/CRMtool/CrmSyncService")]
	public class Company
	{
		private int iDField;

		private string nameField;

		public int ID
		{
			get
			{
				return iDField;
			}
			set
			{
				iDField = value;
			}
		}

		public string Name
		{
			get
			{
				return nameField;
			}
			set
			{
				nameField = value;
			}
		}
	}
}
