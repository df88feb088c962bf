using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

namespace CrmSynchAddIn.com.ralvonex.outlook
{
	/// <summary>
	/// The server's answer for one contact or event: what it did (Action), whether it worked
	/// (Success) and why not (Detail).
	/// </summary>
	[Serializable]
	[GeneratedCode("System.Xml", "4.7.3056.0")]
	[DebuggerStepThrough]
	[DesignerCategory("code")]
	[XmlType(Namespace = "http://tempuri.org/CRMtool/CrmSyncService")]
	public class SynchStatus
	{
		private bool successField;

		private string detailField;

		private ServerAction actionField;

		public bool Success
		{
			get
			{
				return successField;
			}
			set
			{
				successField = value;
			}
		}

		public string Detail
		{
			get
			{
				return detailField;
			}
			set
			{
				detailField = value;
			}
		}

		public ServerAction Action
		{
			get
			{
				return actionField;
			}
			set
			{
				actionField = value;
			}
		}
	}
}
