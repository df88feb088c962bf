using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Xml.Serialization;

namespace CrmSynchAddIn.com.ralvonex.outlook
{
	[GeneratedCode("System.Web.Services", "4.7.3056.0")]
	public delegate void IsAuthenticatedCompletedEventHandler(object sender, IsAuthenticatedCompletedEventArgs e);

	[GeneratedCode("System.Web.Services", "4.7.3056.0")]
	public delegate void ListCompaniesCompletedEventHandler(object sender, ListCompaniesCompletedEventArgs e);

	[GeneratedCode("System.Web.Services", "4.7.3056.0")]
	public delegate void ListContactsCompletedEventHandler(object sender, ListContactsCompletedEventArgs e);

	[GeneratedCode("System.Web.Services", "4.7.3056.0")]
	public delegate void ListEventsCompletedEventHandler(object sender, ListEventsCompletedEventArgs e);

	[GeneratedCode("System.Web.Services", "4.7.3056.0")]
	public delegate void LogMessageCompletedEventHandler(object sender, LogMessageCompletedEventArgs e);

	[System.Serializable]
	[GeneratedCode("System.Xml", "4.7.3056.0")]
	[XmlType(Namespace = "http://tempuri.org/CRMtool/CrmSyncService")]
	public enum LogMessageResult
	{
		Failed = 0,
		Succeeded = 1,
		Exists = 2,
	}

	[GeneratedCode("System.Web.Services", "4.7.3056.0")]
	public delegate void LoginCompletedEventHandler(object sender, LoginCompletedEventArgs e);

	[GeneratedCode("System.Web.Services", "4.7.3056.0")]
	public delegate void LogoutCompletedEventHandler(object sender, AsyncCompletedEventArgs e);

	[GeneratedCode("System.Web.Services", "4.7.3056.0")]
	public delegate void SaveAttachmentCompletedEventHandler(object sender, SaveAttachmentCompletedEventArgs e);

	[System.Serializable]
	[GeneratedCode("System.Xml", "4.7.3056.0")]
	[XmlType(Namespace = "http://tempuri.org/CRMtool/CrmSyncService")]
	public enum ServerAction
	{
		None = 0,
		Insert = 1,
		List = 2,
		Overwrite = 3,
		Update = 4,
		Delete = 5,
	}

	[GeneratedCode("System.Web.Services", "4.7.3056.0")]
	public delegate void SubmitEventCompletedEventHandler(object sender, SubmitEventCompletedEventArgs e);

	[GeneratedCode("System.Web.Services", "4.7.3056.0")]
	public delegate void SubmitUpdateCompletedEventHandler(object sender, SubmitUpdateCompletedEventArgs e);
}
