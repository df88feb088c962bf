using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Web.Services;
using System.Web.Services.Description;
using System.Web.Services.Protocols;
using System.Xml.Serialization;

namespace CrmSynchAddIn.com.ralvonex.outlook
{
	/// <summary>
	/// SOAP client for the CRM sync service (SOAP 1.1, document/literal, wrapped). Only the blocking
	/// form of each operation is kept; SynchAction sets Url from Settings.EndpointURL, and the
	/// built-in Url below points at this machine.
	/// </summary>
	[GeneratedCode("System.Web.Services", "4.7.3056.0")]
	[DebuggerStepThrough]
	[DesignerCategory("code")]
	[WebServiceBinding(Name = "CrmSyncServiceSoap", Namespace = "http://tempuri.org/CRMtool/CrmSyncService")]
	public class CrmSyncService : SoapHttpClientProtocol
	{
		public CrmSyncService()
		{
			Url = "http://127.0.0.1:18080/CrmSyncService.asmx";
		}

		[SoapDocumentMethod("http://tempuri.org/CRMtool/CrmSyncService/Login", RequestNamespace = "http://tempuri.org/CRMtool/CrmSyncService", ResponseNamespace = "http://tempuri.org/CRMtool/CrmSyncService", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
		public bool Login(string UserName, string Password, string ClientVersion)
		{
			object[] results = Invoke("Login", new object[] { UserName, Password, ClientVersion });
			return (bool)results[0];
		}

		[SoapDocumentMethod("http://tempuri.org/CRMtool/CrmSyncService/IsAuthenticated", RequestNamespace = "http://tempuri.org/CRMtool/CrmSyncService", ResponseNamespace = "http://tempuri.org/CRMtool/CrmSyncService", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
		public bool IsAuthenticated()
		{
			object[] results = Invoke("IsAuthenticated", new object[0]);
			return (bool)results[0];
		}

		[SoapDocumentMethod("http://tempuri.org/CRMtool/CrmSyncService/Logout", RequestNamespace = "http://tempuri.org/CRMtool/CrmSyncService", ResponseNamespace = "http://tempuri.org/CRMtool/CrmSyncService", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
		public void Logout()
		{
			Invoke("Logout", new object[0]);
		}

		[SoapDocumentMethod("http://tempuri.org/CRMtool/CrmSyncService/ListContacts", RequestNamespace = "http://tempuri.org/CRMtool/CrmSyncService", ResponseNamespace = "http://tempuri.org/CRMtool/CrmSyncService", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
		[return: XmlArrayItem(IsNullable = false)]
		public Contact[] ListContacts(DateTime LastUpdated, DateTime CurrentDate, string CurrentList)
		{
			object[] results = Invoke("ListContacts", new object[] { LastUpdated, CurrentDate, CurrentList });
			return (Contact[])results[0];
		}

		[SoapDocumentMethod("http://tempuri.org/CRMtool/CrmSyncService/SubmitUpdate", RequestNamespace = "http://tempuri.org/CRMtool/CrmSyncService", ResponseNamespace = "http://tempuri.org/CRMtool/CrmSyncService", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
		public Contact SubmitUpdate(Contact thisContact, DateTime CurrentDate)
		{
			object[] results = Invoke("SubmitUpdate", new object[] { thisContact, CurrentDate });
			return (Contact)results[0];
		}

		[SoapDocumentMethod("http://tempuri.org/CRMtool/CrmSyncService/ListEvents", RequestNamespace = "http://tempuri.org/CRMtool/CrmSyncService", ResponseNamespace = "http://tempuri.org/CRMtool/CrmSyncService", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
		[return: XmlArrayItem(IsNullable = false)]
		public CallBackEvent[] ListEvents(DateTime LastUpdated, DateTime CurrentDate)
		{
			object[] results = Invoke("ListEvents", new object[] { LastUpdated, CurrentDate });
			return (CallBackEvent[])results[0];
		}

		[SoapDocumentMethod("http://tempuri.org/CRMtool/CrmSyncService/SubmitEvent", RequestNamespace = "http://tempuri.org/CRMtool/CrmSyncService", ResponseNamespace = "http://tempuri.org/CRMtool/CrmSyncService", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
		public CallBackEvent SubmitEvent(CallBackEvent thisEvent, DateTime CurrentDate)
		{
			object[] results = Invoke("SubmitEvent", new object[] { thisEvent, CurrentDate });
			return (CallBackEvent)results[0];
		}

		[SoapDocumentMethod("http://tempuri.org/CRMtool/CrmSyncService/LogMessage", RequestNamespace = "http://tempuri.org/CRMtool/CrmSyncService", ResponseNamespace = "http://tempuri.org/CRMtool/CrmSyncService", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
		public LogMessageResult LogMessage(Message message)
		{
			object[] results = Invoke("LogMessage", new object[] { message });
			return (LogMessageResult)results[0];
		}

		[SoapDocumentMethod("http://tempuri.org/CRMtool/CrmSyncService/SaveAttachment", RequestNamespace = "http://tempuri.org/CRMtool/CrmSyncService", ResponseNamespace = "http://tempuri.org/CRMtool/CrmSyncService", Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
		public bool SaveAttachment(string fileName, string recordId, [XmlElement(DataType = "base64Binary")] byte[] bytesSoFar, int offset)
		{
			object[] results = Invoke("SaveAttachment", new object[] { fileName, recordId, bytesSoFar, offset });
			return (bool)results[0];
		}
	}
}
