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
	public class Attachment
	{
		private string messageIdField;

		private string fileNameField;

		private byte[] contentField;

		public string MessageId
		{
			get
			{
				return messageIdField;
			}
			set
			{
				messageIdField = value;
			}
		}

		public string FileName
		{
			get
			{
				return fileNameField;
			}
			set
			{
				fileNameField = value;
			}
		}

		[XmlElement(DataType = "base64Binary")]
		public byte[] Content
		{
			get
			{
				return contentField;
			}
			set
			{
				contentField = value;
			}
		}
	}
}
