using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

namespace CrmSynchAddIn.com.ralvonex.outlook
{
	/// <summary>
	/// An e-mail logged to the CRM. The attachments' contents follow separately through
	/// SaveAttachment; AttachmentList holds their comma-joined file names.
	/// </summary>
	[Serializable]
	[GeneratedCode("System.Xml", "4.7.3056.0")]
	[DebuggerStepThrough]
	[DesignerCategory("code")]
	[XmlType(Namespace = "http://tempuri.org/CRMtool/CrmSyncService")]
	public class Message
	{
		private string idField;

		private string subjectField;

		private string bodyField;

		private string sentToField;

		private string ccField;

		private string fromField;

		private DateTime dateSentField;

		private string syncAddressField;

		private Attachment[] attachmentsField;

		private string attachmentListField;

		public string Id
		{
			get
			{
				return idField;
			}
			set
			{
				idField = value;
			}
		}

		public string Subject
		{
			get
			{
				return subjectField;
			}
			set
			{
				subjectField = value;
			}
		}

		public string Body
		{
			get
			{
				return bodyField;
			}
			set
			{
				bodyField = value;
			}
		}

		public string SentTo
		{
			get
			{
				return sentToField;
			}
			set
			{
				sentToField = value;
			}
		}

		public string Cc
		{
			get
			{
				return ccField;
			}
			set
			{
				ccField = value;
			}
		}

		public string From
		{
			get
			{
				return fromField;
			}
			set
			{
				fromField = value;
			}
		}

		public DateTime DateSent
		{
			get
			{
				return dateSentField;
			}
			set
			{
				dateSentField = value;
			}
		}

		public string SyncAddress
		{
			get
			{
				return syncAddressField;
			}
			set
			{
				syncAddressField = value;
			}
		}

		public Attachment[] Attachments
		{
			get
			{
				return attachmentsField;
			}
			set
			{
				attachmentsField = value;
			}
		}

		public string AttachmentList
		{
			get
			{
				return attachmentListField;
			}
			set
			{
				attachmentListField = value;
			}
		}
	}
}
