using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

namespace CrmSynchAddIn.com.ralvonex.outlook
{
	/// <summary>
	/// A CRM contact as the service sends and receives it. SynchID carries the Outlook EntryID,
	/// Status the server's answer to the last call.
	/// </summary>
	[Serializable]
	[GeneratedCode("System.Xml", "4.7.3056.0")]
	[DebuggerStepThrough]
	[DesignerCategory("code")]
	[XmlType(Namespace = "http://tempuri.org/CRMtool/CrmSyncService")]
	public class Contact
	{
		private int contactIDField;

		private string prefixField;

		private string firstNameField;

		private string lastNameField;

		private string address1Field;

		private string address2Field;

		private string address3Field;

		private string cityField;

		private string stateField;

		private string zipField;

		private string countryField;

		private string titleField;

		private string phone1Field;

		private string phone2Field;

		private string cellPhoneField;

		private string faxField;

		private string emailField;

		private string contactNoteField;

		private string companyField;

		private string webAddressField;

		private DateTime lastUpdatedField;

		private DateTime lastSynchDateField;

		private string synchIDField;

		private SynchStatus statusField;

		public int ContactID
		{
			get
			{
				return contactIDField;
			}
			set
			{
				contactIDField = value;
			}
		}

		public string Prefix
		{
			get
			{
				return prefixField;
			}
			set
			{
				prefixField = value;
			}
		}

		public string FirstName
		{
			get
			{
				return firstNameField;
			}
			set
			{
				firstNameField = value;
			}
		}

		public string LastName
		{
			get
			{
				return lastNameField;
			}
			set
			{
				lastNameField = value;
			}
		}

		public string Address1
		{
			get
			{
				return address1Field;
			}
			set
			{
				address1Field = value;
			}
		}

		public string Address2
		{
			get
			{
				return address2Field;
			}
			set
			{
				address2Field = value;
			}
		}

		public string Address3
		{
			get
			{
				return address3Field;
			}
			set
			{
				address3Field = value;
			}
		}

		public string City
		{
			get
			{
				return cityField;
			}
			set
			{
				cityField = value;
			}
		}

		public string State
		{
			get
			{
				return stateField;
			}
			set
			{
				stateField = value;
			}
		}

		public string Zip
		{
			get
			{
				return zipField;
			}
			set
			{
				zipField = value;
			}
		}

		public string Country
		{
			get
			{
				return countryField;
			}
			set
			{
				countryField = value;
			}
		}

		public string Title
		{
			get
			{
				return titleField;
			}
			set
			{
				titleField = value;
			}
		}

		public string Phone1
		{
			get
			{
				return phone1Field;
			}
			set
			{
				phone1Field = value;
			}
		}

		public string Phone2
		{
			get
			{
				return phone2Field;
			}
			set
			{
				phone2Field = value;
			}
		}

		public string CellPhone
		{
			get
			{
				return cellPhoneField;
			}
			set
			{
				cellPhoneField = value;
			}
		}

		public string Fax
		{
			get
			{
				return faxField;
			}
			set
			{
				faxField = value;
			}
		}

		public string Email
		{
			get
			{
				return emailField;
			}
			set
			{
				emailField = value;
			}
		}

		public string ContactNote
		{
			get
			{
				return contactNoteField;
			}
			set
			{
				contactNoteField = value;
			}
		}

		public string Company
		{
			get
			{
				return companyField;
			}
			set
			{
				companyField = value;
			}
		}

		public string WebAddress
		{
			get
			{
				return webAddressField;
			}
			set
			{
				webAddressField = value;
			}
		}

		public DateTime LastUpdated
		{
			get
			{
				return lastUpdatedField;
			}
			set
			{
				lastUpdatedField = value;
			}
		}

		public DateTime LastSynchDate
		{
			get
			{
				return lastSynchDateField;
			}
			set
			{
				lastSynchDateField = value;
			}
		}

		public string SynchID
		{
			get
			{
				return synchIDField;
			}
			set
			{
				synchIDField = value;
			}
		}

		public SynchStatus Status
		{
			get
			{
				return statusField;
			}
			set
			{
				statusField = value;
			}
		}
	}
}
