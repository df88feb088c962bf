using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;

namespace CrmSynchAddIn.com.ralvonex.outlook
{
	[GeneratedCode("System.Web.Services", "4.7.3056.0")]
	[DebuggerStepThrough]
	[DesignerCategory("code")]
	public class ListContactsCompletedEventArgs : AsyncCompletedEventArgs
	{
		private object[] results;

		internal ListContactsCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
			: base(exception, cancelled, userState)
		{
			this.results = results;
		}

		public Contact[] Result
		{
			get
			{
				RaiseExceptionIfNecessary();
				return (Contact[])results[0];
			}
		}
	}
}
