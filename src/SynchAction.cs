/*
 * Runs the add-in's exchanges with the CRM web service: pulling and pushing contacts and events,
 * logging a mail message with its attachments, and logging in or out. Each operation sets
 * InProcess, makes sure a session exists through Authenticate (cached Globals credentials first,
 * then a login dialog), calls the proxy held in _svcCrm, and records its outcome in the shared
 * _actionStatus, showing an alert for some failures. Callers set Contacts, Events, LastUpdate or
 * ContactIdList before an operation and read Contacts or Events afterwards. AbortRequest clears
 * InProcess before aborting the proxy, so a later InvalidOperationException is reported as a
 * cancellation. The finalizer logs out and disposes the proxy.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web.Services.Protocols;
using System.Windows.Forms;
using CrmSynchAddIn.com.ralvonex.outlook;
using CrmSynchAddIn.Forms;
using CrmSynchAddIn.Properties;
using CrmSynchAddIn.Utilities;
using Attachment = CrmSynchAddIn.com.ralvonex.outlook.Attachment;
using Message = CrmSynchAddIn.com.ralvonex.outlook.Message;

namespace CrmSynchAddIn
{
    /// <summary>
    /// One instance owns one service proxy and one status record, so the operations share session
    /// state and each overwrites the outcome left by the one before it.
    /// </summary>
    internal class SynchAction
    {
        private const string Class = "SynchAction.";

        /// <summary>
        /// Shared logger instance; the finalizer sets it to null as its last step.
        /// </summary>
        Logger _logger = Logger.GetInstance();

        /// <summary>
        /// Service proxy created in InitWS and disposed and nulled in CleanupSessionWS; every
        /// operation and the Authenticated and ServiceUrl properties read it.
        /// </summary>
        private CrmSyncService _svcCrm;

        #region Enums, Structs and Delegates

        /// <summary>
        /// Names the operation currently running; each public operation except LogMessage writes it
        /// on entry.
        /// </summary>
        internal enum Action
        {
            getContacts, sendContacts, getEvents, sendEvents, logMessage
        }
        
        /// <summary>
        /// Outcome of the most recent operation. isSuccessSpecified is set to true together with
        /// every assignment of isSuccess, marking that a result was recorded.
        /// </summary>
        public struct ActionStatus
        {
            public bool isSuccess;
            public bool isSuccessSpecified;
            /// <summary>
            /// Either "success", a short fixed reason such as "request cancelled", or a user-facing
            /// message built from resources or an exception message.
            /// </summary>
            public string details;
        }

        /// <summary>
        /// Signature for progress callbacks that take a text message.
        /// </summary>
        internal delegate void ProgressHandler(string message);

        #endregion

        /// <summary>
        /// The proxy is built at construction, so ServiceUrl and the operations can be used
        /// straight away.
        /// </summary>
        public SynchAction()
        {
            InitWS();
        }

        /// <summary>
        /// Builds the proxy and applies the configured endpoint and proxy credentials. Any
        /// exception is only logged, so after a failure the instance holds whatever state had been
        /// reached, possibly no proxy at all.
        /// </summary>
        internal void InitWS()
        {
            _logger.Verbose("SynchAction.InitWS", "initialize web service");
            try
            {
                // The cookie container lets cookies set by one response be sent on later calls
                // through this proxy; 5 is the container's total cookie capacity.
                _svcCrm = new CrmSyncService { CookieContainer = new CookieContainer(5) };
                string url = Settings.Default.EndpointURL;
                // An empty or missing setting keeps the proxy's built-in URL.
                if (!string.IsNullOrEmpty(url)) _svcCrm.Url = url;
                _logger.Info("SynchAction.InitWS", "EndPointURL set to {0}; Timeout = {1}", _svcCrm.Url, _svcCrm.Timeout);
                // When a proxy server is configured, both it and the service get the current
                // Windows user's default credentials.
                if (_svcCrm.Proxy != null)
                {
                    _logger.Info("SynchAction.InitWS", "found proxy, assigning default credentials");
                    _svcCrm.Proxy.Credentials = CredentialCache.DefaultCredentials;
                    _svcCrm.Credentials = CredentialCache.DefaultCredentials;
                }
            }
            catch (Exception except)
            {
                _logger.Error("SynchAction.InitWS", "Initialization error: {0}", except.Message);
            }
        }

        // This call back accepts only certificates that pass SSL validation
        public bool CertificateValidator(Object sender, X509Certificate certificate, X509Chain chain, System.Net.Security.SslPolicyErrors errors)
        {
            return errors == System.Net.Security.SslPolicyErrors.None;
        }

        /// <summary>
        /// Drops every subscriber from the progress delegate; returns at once when there is none.
        /// </summary>
        public void ClearProgressHandler()
        {
            if (_dlgProgress == null) return;
            if (_dlgProgress.GetInvocationList().Length == 0) return;
            try
            {
                // Removing the delegate's own invocation list from itself leaves null, so the
                // field ends up null.
                _dlgProgress = (ProgressHandler)Delegate.RemoveAll(_dlgProgress, _dlgProgress);
            }
            catch (Exception except)
            {
                _logger.Error("SynchAction.ClearProgressHandler", except.ToString());
            }
        }

        /// <summary>
        /// True while an operation runs; CleanupProcess and AbortRequest set it back to false.
        /// </summary>
        internal bool InProcess { get; private set; }
        /// <summary>
        /// Asks the service proxy each time rather than caching, so it throws if the proxy has been
        /// disposed and nulled.
        /// </summary>
        private bool Authenticated { get { return _svcCrm.IsAuthenticated(); } }
        /// <summary>
        /// Input for SendContacts and output of GetContacts; SendContacts replaces each element in
        /// place with what the service returns.
        /// </summary>
        internal Contact[] Contacts { get; set; }
        /// <summary>
        /// Same role for events: filled by GetEvents, read and replaced element by element by
        /// SendEvents.
        /// </summary>
        internal CallBackEvent[] Events { get; set; }
        /// <summary>
        /// Start of the change window for GetContacts and GetEvents; the end is always DateTime.Now
        /// at call time.
        /// </summary>
        internal DateTime LastUpdate { private get; set; }
        /// <summary>
        /// Passed unchanged to the service's contact listing.
        /// </summary>
        internal string ContactIdList { private get; set; }
        internal string ServiceUrl { get { return _svcCrm.Url; } }

        private Action _currentAction;
        private ActionStatus _actionStatus;
        private ProgressHandler _dlgProgress;

        #region Private methods

        /// <summary>
        /// Returns true when a session already exists, when the cached Globals credentials log in,
        /// or when the user confirms the login dialog. Only a cancelled dialog returns false, and
        /// only that path writes _actionStatus ("Login cancelled").
        /// </summary>
        private bool Authenticate()
        {
            // check if already logged in
            if (Authenticated)
            {
                _logger.Verbose("SynchAction.Authenticate", "already logged in");
                return true;
            }
            // attempt a login using cached credentials
            if (!string.IsNullOrEmpty(Globals.UserName) && !string.IsNullOrEmpty(Globals.Password))
            {
                string version = Assembly.GetExecutingAssembly().GetName().Version.ToString();
                if (_svcCrm.Login(Globals.UserName, Globals.Password, version))
                {
                    _logger.Info("SynchAction.Authenticate", "Login successful");
                    return true;
                }
            }
            // still not authenticated, try manual login
            using (var login = new LoginForm {PromptOnChange = false})
            {
                // Any result other than OK, including closing the dialog, counts as a cancel.
                if (login.ShowDialog() != DialogResult.OK)
                {
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = "Login cancelled";
                    return false;
                }
                // The confirmed dialog's values replace the cached credentials and the method
                // reports success without calling the service here.
                Globals.UserName = login.txtUserName.Text;
                Globals.Password = login.txtPassword.Text;
                return true;
            }
        }

        #endregion

        /// <summary>
        /// Fetches contacts changed between LastUpdate and now into Contacts. The inner handlers
        /// map each failure to a status and sometimes an alert; the outer handlers catch failures
        /// from authentication, including the login dialog, and from the inner handlers themselves.
        /// </summary>
        internal void GetContacts()
        {
            _currentAction = Action.getContacts;
            InProcess = true;
            try
            {
                // Authenticate repeats this check internally; checking here first skips its
                // verbose log when a session exists.
                if (!Authenticated)
                {
                    if (!Authenticate())
                    {
                        // On a cancelled login the status keeps "Login cancelled" from
                        // Authenticate; when authentication instead throws, the outer handlers
                        // record the error.
                        CleanupProcess();
                        return;
                    }
                }
                try
                {
                    // On any exception Contacts keeps its previous value, because the assignment
                    // happens only after the call returns.
                    Contacts = _svcCrm.ListContacts(LastUpdate, DateTime.Now, ContactIdList);
                    _actionStatus.isSuccess = true;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = "success";
                }
                catch (ThreadAbortException except)
                {
                    _logger.Error("SynchAction.GetContacts", except.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = "thread aborted";
                }
                catch (ThreadInterruptedException except)
                {
                    _logger.Error("SynchAction.GetContacts", except.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = "thread interrupted";
                }
                catch (SoapException except)
                {
                    _logger.Error("SynchAction.GetContacts", except.ToString());
                    string alert;
                    // Client and server SOAP faults show the service's own message; any other
                    // fault code gets the generic unknown-error text.
                    if (except.Code.Equals(SoapException.ClientFaultCode))
                    {
                        alert = string.Format("{0}", except.Message);
                    }
                    else if (except.Code.Equals(SoapException.ServerFaultCode))
                    {
                        alert = string.Format("{0}", except.Message);
                    }
                    else
                    {
                        // Resource texts joined by a line break, for example
                        // "<unknown_error>\r\n<try_later>" on Windows.
                        alert = Resources.unknown_error + Environment.NewLine + Resources.try_later;
                    }
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = alert;
                    Utils.ShowAlert(alert, MessageBoxIcon.Exclamation);
                }
                catch (WebException except)
                {
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    // A request stopped through AbortRequest ends as RequestCanceled and gets no
                    // alert; every other web failure status is reported as a timeout with an
                    // alert.
                    if (except.Status == WebExceptionStatus.RequestCanceled) // stopped by user
                    {
                        _logger.Info("SynchAction.GetContacts", "request cancelled");
                        _actionStatus.details = "request cancelled";
                    }
                    else
                    {
                        _logger.Error("SynchAction.GetContacts", except.ToString());
                        _actionStatus.details = Resources.request_timeout + Environment.NewLine + Resources.try_later;
                        Utils.ShowAlert(_actionStatus.details);
                    }
                }
                catch (InvalidOperationException except)
                {
                    _logger.Error("SynchAction.GetContacts", except.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    // AbortRequest clears InProcess before aborting, so a failure seen after that
                    // is treated as the user's cancel, not a server problem.
                    if (!InProcess)
                    {
                        _actionStatus.details = "request cancelled";
                    }
                    else if (except.Message.LastIndexOf("'text/html", StringComparison.InvariantCultureIgnoreCase) > -1)
                    {
                        // A message mentioning a 'text/html content type means the server returned
                        // a web page instead of a SOAP reply, reported as the server being
                        // unavailable.
                        _actionStatus.details = Resources.server_unavailable + new string(' ', 1) + Resources.try_later;
                        Utils.ShowAlert(_actionStatus.details);
                    }
                    else
                    {
                        _actionStatus.details = Resources.invalid_operation + new string(' ', 1) + except.Message;
                    }
                }
                catch (Exception e)
                {
                    _logger.Error("SynchAction.GetContacts", e.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = e.Message;
                }
            }
            catch (ThreadAbortException)
            {
                // No logging here, unlike the general handler below; the status alone records the
                // interruption.
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                _actionStatus.details = "thread aborted";
            }
            catch (ThreadInterruptedException)
            {
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                _actionStatus.details = "thread interrupted";
            }
            catch (Exception e)
            {
                _logger.Error("SynchAction.GetContacts", "error retrieving contacts: {0}", e.Message);
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                _actionStatus.details = e.Message;
            }
            // Reached after every handled path, so InProcess is cleared even when an exception was
            // caught.
            CleanupProcess();
        }

        /// <summary>
        /// Submits every element of Contacts to the service and stores each returned contact back
        /// in the same slot. Error handling matches GetContacts.
        /// </summary>
        internal void SendContacts()
        {
            _currentAction = Action.sendContacts;
            InProcess = true;
            try
            {
                if (!Authenticated)
                {
                    if (!Authenticate())
                    {
                        // Overwrites the "Login cancelled" status that Authenticate wrote with
                        // "login failed".
                        _actionStatus.isSuccess = false;
                        _actionStatus.isSuccessSpecified = true;
                        _actionStatus.details = "login failed";
                        CleanupProcess();
                        return;
                    }
                }
                try
                {
                    // A null Contacts array throws here and is caught below with the exception
                    // message as details; an empty array succeeds with no service calls.
                    for (int x = 0; x < Contacts.Length; x++)
                    {
                        // If a call throws partway, earlier slots already hold the service's
                        // results and later ones still hold the originals; each call is stamped
                        // with its own DateTime.Now.
                        Contacts[x] = _svcCrm.SubmitUpdate(Contacts[x], DateTime.Now);
                    }
                    _actionStatus.isSuccess = true;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = "success";
                }
                catch (ThreadAbortException except)
                {
                    _logger.Error("SynchAction.SendContacts", except.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = "thread aborted";
                }
                catch (ThreadInterruptedException except)
                {
                    _logger.Error("SynchAction.SendContacts", except.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = "thread interrupted";
                }
                catch (SoapException except)
                {
                    _logger.Error("SynchAction.SendContacts", except.ToString());
                    string alert;
                    if (except.Code.Equals(SoapException.ClientFaultCode))
                    {
                        alert = string.Format("{0}", except.Message);
                    }
                    else if (except.Code.Equals(SoapException.ServerFaultCode))
                    {
                        alert = string.Format("{0}", except.Message);
                    }
                    else
                    {
                        alert = Resources.unknown_error + Environment.NewLine + Resources.try_later;
                    }
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = alert;
                    Utils.ShowAlert(alert, MessageBoxIcon.Exclamation);
                }
                catch (WebException except)
                {
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    if (except.Status == WebExceptionStatus.RequestCanceled) 
                    {
                        _logger.Info("SynchAction.SendContacts", "request cancelled");
                        _actionStatus.details = "request cancelled";
                    }
                    else
                    {
                        _logger.Error("SynchAction.SendContacts", except.ToString());
                        _actionStatus.details = Resources.request_timeout + Environment.NewLine + Resources.try_later;
                        Utils.ShowAlert(_actionStatus.details);
                    }
                }
                catch (InvalidOperationException except)
                {
                    _logger.Error("SynchAction.SendContacts", except.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    if (!InProcess)
                    {
                        _actionStatus.details = "request cancelled";
                    }
                    else if (except.Message.LastIndexOf("'text/html", StringComparison.InvariantCultureIgnoreCase) > -1)
                    {
                        _actionStatus.details = Resources.server_unavailable + new string(' ', 1) + Resources.try_later;
                        Utils.ShowAlert(_actionStatus.details);
                    }
                    else
                    {
                        _actionStatus.details = Resources.invalid_operation + new string(' ', 1) + except.Message;
                    }
                }
                catch (Exception e)
                {
                    _logger.Error("SynchAction.SendContacts", e.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = e.Message;
                }
            }
            catch (ThreadAbortException)
            {
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                _actionStatus.details = "thread aborted";
            }
            catch (ThreadInterruptedException)
            {
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                _actionStatus.details = "thread interrupted";
            }
            catch (Exception e)
            {
                _logger.Error("SynchAction.SendContacts", "error synching contacts: {0}", e.Message);
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                _actionStatus.details = e.Message;
            }
            CleanupProcess();
        }

        /// <summary>
        /// Fetches events changed between LastUpdate and now into Events, with the same status and
        /// alert handling as GetContacts.
        /// </summary>
        internal void GetEvents()
        {
            _currentAction = Action.getEvents;
            InProcess = true;
            try
            {
                // Called without a prior Authenticated check; Authenticate performs that check
                // itself and returns true at once for an existing session.
                if (!Authenticate())
                {
                    CleanupProcess();
                    return;
                }
                try
                {
                    // Events is left unchanged when the listing throws.
                    Events = _svcCrm.ListEvents(LastUpdate, DateTime.Now);
                    _actionStatus.isSuccess = true;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = "success";
                }
                catch (ThreadAbortException except)
                {
                    _logger.Error("SynchAction.GetEvents", except.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = "thread aborted";
                }
                catch (ThreadInterruptedException except)
                {
                    _logger.Error("SynchAction.GetEvents", except.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = "thread interrupted";
                }
                catch (SoapException except)
                {
                    _logger.Error("SynchAction.GetEvents", except.ToString());
                    string alert;
                    if (except.Code.Equals(SoapException.ClientFaultCode))
                    {
                        alert = string.Format("{0}", except.Message);
                    }
                    else if (except.Code.Equals(SoapException.ServerFaultCode))
                    {
                        alert = string.Format("{0}", except.Message);
                    }
                    else
                    {
                        alert = Resources.unknown_error + Environment.NewLine + Resources.try_later;
                    }
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = alert;
                    Utils.ShowAlert(alert, MessageBoxIcon.Exclamation);
                }
                catch (WebException except)
                {
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    if (except.Status == WebExceptionStatus.RequestCanceled) // stopped by user
                    {
                        _logger.Info("SynchAction.GetEvents", "request cancelled");
                        _actionStatus.details = "request cancelled";
                    }
                    else
                    {
                        _logger.Error("SynchAction.GetEvents", except.ToString());
                        _actionStatus.details = Resources.request_timeout + Environment.NewLine + Resources.try_later;
                        Utils.ShowAlert(_actionStatus.details);
                    }
                }
                catch (InvalidOperationException except)
                {
                    _logger.Error("SynchAction.GetEvents", except.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    if (!InProcess)
                    {
                        _actionStatus.details = "request cancelled";
                    }
                    else if (except.Message.LastIndexOf("'text/html", StringComparison.InvariantCultureIgnoreCase) > -1)
                    {
                        _actionStatus.details = Resources.server_unavailable + new string(' ', 1) + Resources.try_later;
                        Utils.ShowAlert(_actionStatus.details);
                    }
                    else
                    {
                        _actionStatus.details = Resources.invalid_operation + new string(' ', 1) + except.Message;
                    }
                }
                catch (Exception e)
                {
                    _logger.Error("SynchAction.GetEvents", e.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = e.Message;
                }
            }
            catch (ThreadAbortException)
            {
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                _actionStatus.details = "thread aborted";
            }
            catch (ThreadInterruptedException)
            {
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                _actionStatus.details = "thread interrupted";
            }
            catch (Exception e)
            {
                _logger.Error("SynchAction.GetEvents", "error retrieving appointments: {0}", e.Message);
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                _actionStatus.details = e.Message;
            }
            CleanupProcess();
        }

        /// <summary>
        /// Submits each element of Events and replaces it with the service's result, with the same
        /// partial-update behaviour on failure as SendContacts.
        /// </summary>
        internal void SendEvents()
        {
            _currentAction = Action.sendEvents;
            InProcess = true;
            try
            {
                if (!Authenticate())
                {
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = "login failed";
                    CleanupProcess();
                    return;
                }
                try
                {
                    // A null Events array ends in the inner general handler; an empty one reports
                    // success.
                    for (int x = 0; x < Events.Length; x++)
                    {
                        Events[x] = _svcCrm.SubmitEvent(Events[x], DateTime.Now);
                    }
                    _actionStatus.isSuccess = true;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = "success";
                }
                catch (ThreadAbortException except)
                {
                    _logger.Error("SynchAction.SendEvents", except.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = "thread aborted";
                }
                catch (ThreadInterruptedException except)
                {
                    _logger.Error("SynchAction.SendEvents", except.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = "thread interrupted";
                }
                catch (SoapException except)
                {
                    _logger.Error("SynchAction.SendEvents", except.ToString());
                    string alert;
                    if (except.Code.Equals(SoapException.ClientFaultCode))
                    {
                        alert = string.Format("{0}", except.Message);
                    }
                    else if (except.Code.Equals(SoapException.ServerFaultCode))
                    {
                        alert = string.Format("{0}", except.Message);
                    }
                    else
                    {
                        alert = Resources.unknown_error + Environment.NewLine + Resources.try_later;
                    }
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = alert;
                    Utils.ShowAlert(alert, MessageBoxIcon.Exclamation);
                }
                catch (WebException except)
                {
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    if (except.Status == WebExceptionStatus.RequestCanceled) // stopped by user
                    {
                        _logger.Info("SynchAction.SendEvents", "request cancelled");
                        _actionStatus.details = "request cancelled";
                    }
                    else
                    {
                        _logger.Error("SynchAction.SendEvents", except.ToString());
                        _actionStatus.details = Resources.request_timeout + Environment.NewLine + Resources.try_later;
                        Utils.ShowAlert(_actionStatus.details);
                    }
                }
                catch (InvalidOperationException except)
                {
                    _logger.Error("SynchAction.SendEvents", except.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    if (!InProcess)
                    {
                        _actionStatus.details = "request cancelled";
                    }
                    else if (except.Message.LastIndexOf("'text/html", StringComparison.InvariantCultureIgnoreCase) > -1)
                    {
                        _actionStatus.details = Resources.server_unavailable + new string(' ', 1) + Resources.try_later;
                        Utils.ShowAlert(_actionStatus.details);
                    }
                    else
                    {
                        _actionStatus.details = Resources.invalid_operation + new string(' ', 1) + except.Message;
                    }
                }
                catch (Exception e)
                {
                    _logger.Error("SynchAction.SendEvents", e.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = e.Message;
                }
            }
            catch (ThreadAbortException)
            {
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                _actionStatus.details = "thread aborted";
            }
            catch (ThreadInterruptedException)
            {
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                _actionStatus.details = "thread interrupted";
            }
            catch (Exception e)
            {
                _logger.Error("SynchAction.SendEvents", "error synching appointment: {0}", e.Message);
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                _actionStatus.details = e.Message;
            }
            CleanupProcess();
        }

        /// <summary>
        /// Ends the service session so the next operation has to authenticate again; any failure is
        /// only logged.
        /// </summary>
        internal void ChangeUser()
        {
            _logger.Verbose("SynchAction.ChangeUser", "");
            try
            {
                _svcCrm.Logout();
            }
            catch (Exception e)
            {
                _logger.Error("SynchAction.ChangeUser", e.ToString());
            }
        }

        /// <summary>
        /// Cancels the request running on the proxy. InProcess is cleared first so the operation's
        /// handlers can tell a user cancel from a server failure.
        /// </summary>
        internal void AbortRequest()
        {
            InProcess = false;
            _logger.Info("SynchAction.AbortRequest", "aborting web service request");
            try
            {
                // Exceptions from aborting are logged and not passed on.
                _svcCrm.Abort();
            }
            catch (Exception except)
            {
                _logger.Error("SynchAction.AbortRequest", "error on abort: {0}", except);
            }
        }

        /// <summary>
        /// Logs in with the given credentials and returns "success" or a user-facing error text; it
        /// never shows an alert itself, leaving display to the caller. Failures also set
        /// _actionStatus, but a successful login leaves it unchanged.
        /// </summary>
        internal string Login(string userName, string password)
        {
            try
            {
                // The same version string Authenticate sends.
                string version = Assembly.GetExecutingAssembly().GetName().Version.ToString();
                if (_svcCrm.Login(userName, password, version))
                {
                    _logger.Info("SynchAction.Login", "Login successful");
                    return "success";
                }
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                _actionStatus.details = "Login failed";
                _logger.Error("SynchAction.Login", _actionStatus.details);
                return _actionStatus.details;
            }
            catch (ThreadAbortException except)
            {
                _logger.Error("SynchAction.Login", except.ToString());
                // Unlike the other operations, thread abort and interrupt are logged and rethrown
                // to the caller.
                throw;
            }
            catch (ThreadInterruptedException except)
            {
                _logger.Error("SynchAction.Login", except.ToString());
                throw;
            }
            catch (SoapException except)
            {
                _logger.Error("SynchAction.Login", except.ToString());
                // Fault codes other than client or server return a generic login-failure text
                // without touching _actionStatus.
                if (!except.Code.Equals(SoapException.ClientFaultCode) && !except.Code.Equals(SoapException.ServerFaultCode))
                {
                    return Resources.login_failure + Environment.NewLine + Resources.try_later;
                }
                // The service's fault message is returned as is when it has text.
                string message = except.Message;
                if (string.IsNullOrEmpty(message))
                {
                    var reg = new Regex(".SoapException:([\\S\\s]+?)\\n", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                    message = reg.Match(except.Message).Groups[1].Value;
                }
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                _actionStatus.details = message;
                return message;
            }
            catch (WebException except)
            {
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                if (except.Status == WebExceptionStatus.RequestCanceled) // stopped by user
                {
                    _logger.Info("SynchAction.Login", "request cancelled");
                    _actionStatus.details = "request cancelled";
                }
                else
                {
                    _logger.Error("SynchAction.Login", except.ToString());
                    // Here non-cancel web failures are reported as the server being unavailable,
                    // not as a timeout.
                    _actionStatus.details = Resources.server_unavailable + Environment.NewLine + Resources.try_later;
                }
                return _actionStatus.details;
            }
            catch (InvalidOperationException except)
            {
                _logger.Error("SynchAction.Login", except.ToString());
                string alert = Resources.invalid_operation + new string(' ', 1) + except.Message;
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                // Matches "text/html" without the leading quote used in the other operations.
                if (except.Message.LastIndexOf("text/html", StringComparison.InvariantCultureIgnoreCase) > -1)
                {
                    _actionStatus.details = Resources.server_unavailable + new string(' ', 1) + Resources.try_later;
                }
                else
                {
                    _actionStatus.details = alert;
                }
                return _actionStatus.details;
            }
            catch (Exception except)
            {
                _logger.Error("SynchAction.Login", except.ToString());
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                _actionStatus.details = except.Message;
                return _actionStatus.details;
            }
        }

        /// <summary>
        /// Sends a mail message to the service and then uploads each attachment's content in
        /// chunks, but only when the service reports the message as Succeeded. The finally block
        /// clears InProcess on every path after the type check, including the early returns inside
        /// the try.
        /// </summary>
        internal void LogMessage(object arg)
        {
            // Any argument that is not a Message, including null, returns at once without touching
            // _actionStatus or InProcess. InProcess is set for the call and cleared at its end.
            if (!(arg is Message)) return;
            var message = (Message)arg;
            InProcess = true;
            try
            {
                if (!Authenticated)
                {
                    if (!Authenticate())
                    {
                        _actionStatus.isSuccess = false;
                        _actionStatus.isSuccessSpecified = true;
                        _actionStatus.details = "login failed";
                        return;
                    }
                }
                try
                {
                    // The attachment array is kept locally because the message is sent without it.
                    Attachment[] attachments = message.Attachments;
                    message.AttachmentList = GetAttachmentList(attachments);
                    // Only the comma-joined file names travel with the message; the contents
                    // follow through SaveAttachment.
                    message.Attachments = null;
                    LogMessageResult result = _svcCrm.LogMessage(message);
                    _actionStatus.isSuccess = true;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = "success";
                    _logger.Action(string.Format("{0}: logged '{1}' from {2} to {3}", DateTime.Now.ToShortTimeString(), message.Subject, message.From, message.SentTo), false);
                    // The status is already "success" at this point, so a result other than
                    // Succeeded or a later upload failure leaves it unchanged.
                    if (result != LogMessageResult.Succeeded) return;
                    if (attachments == null || attachments.Length == 0) return;
                    for (int x = 0; x < attachments.Length; x++)
                    {
                        Attachment attach = attachments[x];
                        // Attachments with no content are skipped and never uploaded.
                        if (attach.Content == null || attach.Content.Length == 0) continue;
                        try
                        {
                            var fileData = new System.IO.MemoryStream(attach.Content);
                            int fileLength = attach.Content.Length;
                            int offset = 0;
                            while (offset < fileLength)
                            {
                                // upload file in chunks of 512000 bytes
                                int bytesLeft = fileLength - offset;
                                // Example: a 1,200,000 byte file goes up as 512000, 512000 and
                                // 176000 bytes at offsets 0, 512000 and 1024000.
                                int chunkSize = bytesLeft >= 512000 ? 512000 : bytesLeft;
                                var data = new byte[chunkSize];
                                // get chunk of file
                                fileData.Seek(offset, System.IO.SeekOrigin.Begin);
                                fileData.Read(data, 0, chunkSize);
                                // SaveAttachment expects parameters: (string fileName, string recordId, byte[] bytesSoFar, int offset)
                                if (_svcCrm.SaveAttachment(attach.FileName, message.Id, data, offset))
                                {
                                    // For the 1,200,000 byte example, 1024000 + 176000 reaches the
                                    // length on the third chunk, so the post is logged once.
                                    if (offset + chunkSize >= fileLength) // log once the last chunk has been uploaded
                                    {
                                        _logger.Action(string.Format("{0}: posted '{1}' attachment to '{2}' to {3}",
                                            DateTime.Now.ToShortTimeString(), attach.FileName, message.Subject, message.From), false);
                                    }
                                }
                                else
                                {
                                    // A false result stops this attachment only; the outer loop
                                    // moves on to the next one.
                                    _logger.Warning("SynchAction.LogMessage", "quit uploading '{0}' attachment to {1} after {2} bytes", attach.FileName, message.Subject, offset);
                                    break;
                                }
                                // Advances past the chunk just sent; a loop ends when offset
                                // reaches the file length.
                                offset += chunkSize;
                            }
                        }
                        catch (Exception exce)
                        {
                            // A failing attachment is logged and skipped so the remaining
                            // attachments are still tried.
                            _logger.Error("SynchAction.LogMessage", "exception posting '{0}': {1}", attach.FileName, exce);
                        }
                    }
                }
                catch (ThreadAbortException except)
                {
                    _logger.Error("SynchAction.LogMessage", except.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = "thread aborted";
                }
                catch (ThreadInterruptedException except)
                {
                    _logger.Error("SynchAction.LogMessage", except.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = "thread interrupted";
                }
                catch (SoapException except)
                {
                    _logger.Error("SynchAction.LogMessage", except.ToString());
                    string alert;
                    if (except.Code.Equals(SoapException.ClientFaultCode))
                    {
                        alert = string.Format("{0}", except.Message);
                    }
                    else if (except.Code.Equals(SoapException.ServerFaultCode))
                    {
                        alert = string.Format("{0}", except.Message);
                    }
                    else
                    {
                        alert = string.Format("{0}{1}{2}", Resources.unknown_error, Environment.NewLine, Resources.try_later);
                    }
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = alert;
                    Utils.ShowAlert(alert, MessageBoxIcon.Exclamation);
                }
                catch (WebException except)
                {
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    if (except.Status == WebExceptionStatus.RequestCanceled) // stopped by user
                    {
                        _logger.Info("SynchAction.LogMessage", "request cancelled");
                        _actionStatus.details = "request cancelled";
                    }
                    else
                    {
                        _logger.Error("SynchAction.LogMessage", except.ToString());
                        _actionStatus.details = string.Format("{0}{1}{2}", Resources.request_timeout, Environment.NewLine, Resources.try_later);
                        Utils.ShowAlert(_actionStatus.details);
                    }
                }
                catch (InvalidOperationException except)
                {
                    _logger.Error("SynchAction.LogMessage", except.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    // Same cancel test as the other operations; here the message parts are joined
                    // with a line break instead of a space.
                    if (!InProcess) // stopped by user
                    {
                        _actionStatus.details = "request cancelled";
                    }
                    else if (except.Message.LastIndexOf("'text/html", StringComparison.InvariantCultureIgnoreCase) > -1)
                    {
                        _actionStatus.details = string.Format("{0}{1}{2}", Resources.server_unavailable, Environment.NewLine, Resources.try_later);
                        Utils.ShowAlert(_actionStatus.details);
                    }
                    else
                    {
                        _actionStatus.details = string.Format("{0}{1}{2}", Resources.invalid_operation, Environment.NewLine, except.Message);
                    }
                }
                catch (Exception e)
                {
                    _logger.Error("SynchAction.LogMessage", e.ToString());
                    _actionStatus.isSuccess = false;
                    _actionStatus.isSuccessSpecified = true;
                    _actionStatus.details = e.Message;
                }
            }
            catch (ThreadAbortException)
            {
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                _actionStatus.details = "thread aborted";
            }
            catch (ThreadInterruptedException)
            {
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                _actionStatus.details = "thread interrupted";
            }
            catch (Exception e)
            {
                _logger.Error("SynchAction.LogMessage", "error logging message: {0}", e.Message);
                _actionStatus.isSuccess = false;
                _actionStatus.isSuccessSpecified = true;
                _actionStatus.details = e.Message;
            }
            finally
            {
                // Runs even on the returns inside the try, so InProcess never stays set after the
                // type check passes.
                CleanupProcess();
            }
        }

        /// <summary>
        /// Marks the instance as idle; the operations call it on every exit path.
        /// </summary>
        private void CleanupProcess()
        {
            InProcess = false;
            _logger.Verbose("SynchAction.CleanupProcess", "cleanup complete");
        }

        /// <summary>
        /// Logs out when a session exists, then disposes and drops the proxy even if logout or the
        /// session check throws; afterwards Authenticated and ServiceUrl throw.
        /// </summary>
        private void CleanupSessionWS()
        {
            try
            {
                // Asks the proxy, so this throws when the proxy is null; the catch logs it and the
                // finally still runs.
                if (Authenticated)
                {
                    _logger.Verbose("SynchAction.CleanupSessionWS", "logging out of WS session");
                    _svcCrm.Logout();
                }
            }
            catch (Exception except)
            {
                _logger.Error("SynchAction.CleanupSessionWS", except.ToString());
            }
            finally
            {
                // _svcCrm is null when InitWS failed.
                if (_svcCrm != null) _svcCrm.Dispose();
                // Cleared so the proxy cannot be used after being disposed.
                _svcCrm = null;
            }
            _logger.Verbose("SynchAction.CleanupSessionWS", "session cleanup complete");
        }

        /// <summary>
        /// Finalizer: clears the busy flag, ends the service session, then drops progress
        /// subscribers, in that order.
        /// </summary>
        ~SynchAction()
        {
            // Logs through _logger, which is only set to null after all three steps.
            CleanupProcess();
            CleanupSessionWS();
            ClearProgressHandler();
            _logger = null;
        }

        /// <summary>
        /// Joins attachment file names with commas, for example "a.pdf" and "b.doc" give
        /// "a.pdf,b.doc".
        /// </summary>
        private string GetAttachmentList(Attachment[] attachments)
        {
            // A null or empty array gives an empty string, not null.
            if (attachments == null || attachments.Length == 0) return string.Empty;
            var list = new List<string>();
            foreach (var attachment in attachments)
            {
                list.Add(attachment.FileName);
            }
            // The separator has no space, and a null file name adds an empty entry.
            return string.Join(",", list.ToArray());
        }
    }
}
