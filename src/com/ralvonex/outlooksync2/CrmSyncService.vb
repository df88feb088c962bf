' Client for a CRM synchronisation SOAP web service: it signs in and out, checks the session,
' lists companies, contacts and callback events changed since a date, and sends updated contacts
' and events back. Each operation comes in three forms: a blocking call through Invoke, a
' Begin/End pair built on IAsyncResult, and an event-based XxxAsync overload whose completion runs
' a cached SendOrPostCallback that raises the matching XxxCompleted event. State shared across
' calls is the base class's endpoint and credentials, one lazily created callback delegate per
' operation, and a flag recording whether the caller set UseDefaultCredentials, which the Url
' setter reads. Option Strict Off permits late binding and implicit narrowing in this file,
' although every result is still converted with an explicit CType.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace CrmSynchAddIn.com.ralvonex.outlooksync2
    
    ''' <summary>
    ''' The binding attribute names the SOAP binding and XML namespace that every operation's
    ''' SoapDocumentMethod attribute repeats. DebuggerStepThrough makes the debugger step over these
    ''' members, so breakpoints belong in caller code. Inheriting SoapHttpClientProtocol supplies
    ''' Invoke, BeginInvoke, EndInvoke, InvokeAsync and CancelAsync, which do the HTTP transport and
    ''' XML serialization for every method below.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CrmSyncServiceSoap", [Namespace]:="http://tempuri.org/CRMtool/CrmSyncService")>  _
    Public Class CrmSyncService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion delegate for LoginAsync. It stays Nothing until the first LoginAsync call,
        ''' then is reused for all later calls. The nine fields that follow apply the same rule to
        ''' their own operations.
        ''' </summary>
        Private LoginOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ListCompaniesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private IsAuthenticatedOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LogoutOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ListContactsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SubmitUpdateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SubmitContactsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ListEventsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SubmitEventOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SubmitEventsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has chosen UseDefaultCredentials, or when the constructor starts
        ''' with a non-local endpoint. While it is False, the Url setter may clear default
        ''' credentials when the endpoint moves from a local address to a remote one.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' This goes through the shadowing Url setter. The base Url is still Nothing here, so
            ' IsLocalFileSystemWebService returns False for it and the setter leaves the
            ' credentials alone.
            Me.Url = "http://outlooksync2.example/Default.asmx"
            ' The default endpoint is plain http on port 80, which is below 1024, so the local
            ' test returns False and the Else branch runs. A local endpoint such as localhost on
            ' port 8080 would turn default credentials on instead.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Marks the credentials as not chosen by the caller. A later switch to a remote
                ' Url can then turn them off again.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A remote starting endpoint counts as an explicit choice, so the Url setter never
                ' changes UseDefaultCredentials for this instance unless the flag logic is
                ' changed.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows rather than Overrides, so this logic runs only when the property is reached
        ''' through a CrmSyncService reference. Code that sets Url through a SoapHttpClientProtocol
        ''' or WebClientProtocol variable skips the credential check.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold. The current endpoint is local, the caller never
                ' set the credentials, and the new endpoint is not local. For example, moving from
                ' localhost:8080 to a remote host with the flag False turns default credentials
                ' off, while moving from one local port to another leaves them unchanged.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes MyBase.UseDefaultCredentials rather than Me.UseDefaultCredentials.
                    ' Going through the shadowing setter would set the explicit flag and stop this
                    ' automatic reset from ever running again.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The base Url is assigned only after the check, because the check must compare
                ' the old endpoint against the new value.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadowed so that every assignment made through this class also records that the caller
        ''' made an explicit choice.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Once this is True, the Url setter no longer touches default credentials,
                ' whatever endpoints follow.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event LoginCompleted As LoginCompletedEventHandler
        
        '''<remarks/>
        Public Event ListCompaniesCompleted As ListCompaniesCompletedEventHandler
        
        '''<remarks/>
        Public Event IsAuthenticatedCompleted As IsAuthenticatedCompletedEventHandler
        
        '''<remarks/>
        Public Event LogoutCompleted As LogoutCompletedEventHandler
        
        '''<remarks/>
        Public Event ListContactsCompleted As ListContactsCompletedEventHandler
        
        '''<remarks/>
        Public Event SubmitUpdateCompleted As SubmitUpdateCompletedEventHandler
        
        '''<remarks/>
        Public Event SubmitContactsCompleted As SubmitContactsCompletedEventHandler
        
        '''<remarks/>
        Public Event ListEventsCompleted As ListEventsCompletedEventHandler
        
        '''<remarks/>
        Public Event SubmitEventCompleted As SubmitEventCompletedEventHandler
        
        '''<remarks/>
        Public Event SubmitEventsCompleted As SubmitEventsCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CRMtool/CrmSyncService/Login", RequestNamespace:="http://tempuri.org/CRMtool/CrmSyncService", ResponseNamespace:="http://tempuri.org/CRMtool/CrmSyncService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Login(ByVal UserName As String, ByVal Password As String, ByVal ClientVersion As String) As Boolean
            ' Invoke serializes the arguments in array order as the wrapped request elements. It
            ' throws on a SOAP fault or transport error. The response elements come back in an
            ' object array whose element 0 holds the operation's return value.
            Dim results() As Object = Me.Invoke("Login", New Object() {UserName, Password, ClientVersion})
            ' The deserialized value is already a Boolean, so CType only unboxes it.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginLogin(ByVal UserName As String, ByVal Password As String, ByVal ClientVersion As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the request without blocking. The returned IAsyncResult must be passed to
            ' EndLogin, which is where the result or any error is delivered.
            Return Me.BeginInvoke("Login", New Object() {UserName, Password, ClientVersion}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndLogin(ByVal asyncResult As System.IAsyncResult) As Boolean
            ' EndInvoke waits if the call has not finished yet, and rethrows any fault or
            ' transport error from the request here rather than in BeginLogin.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub LoginAsync(ByVal UserName As String, ByVal Password As String, ByVal ClientVersion As String)
            ' Passes Nothing as userState. The call then cannot be matched to a specific
            ' CancelAsync token, and any handler receives Nothing as its UserState.
            Me.LoginAsync(UserName, Password, ClientVersion, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub LoginAsync(ByVal UserName As String, ByVal Password As String, ByVal ClientVersion As String, ByVal userState As Object)
            ' The delegate is created once and reused, so repeated LoginAsync calls do not
            ' allocate a new delegate each time.
            If (Me.LoginOperationCompleted Is Nothing) Then
                Me.LoginOperationCompleted = AddressOf Me.OnLoginOperationCompleted
            End If
            ' InvokeAsync returns at once. When the response arrives, the base class calls
            ' OnLoginOperationCompleted through the asynchronous operation it captured when the
            ' call began. The userState value travels with the call and is also the key that
            ' CancelAsync matches.
            Me.InvokeAsync("Login", New Object() {UserName, Password, ClientVersion}, Me.LoginOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for LoginAsync. It receives the InvokeCompletedEventArgs built by the
        ''' base class and turns it into the LoginCompleted event.
        ''' </summary>
        Private Sub OnLoginOperationCompleted(ByVal arg As Object)
            ' LoginCompletedEvent is the backing delegate field that Visual Basic declares for the
            ' event. It is Nothing when no handler is attached, and in that case the result is
            ' discarded without raising anything.
            If (Not (Me.LoginCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The raw result array is passed along unconverted, together with the error, the
                ' cancellation flag and the userState, so handlers can see the outcome of a failed
                ' or cancelled call.
                RaiseEvent LoginCompleted(Me, New LoginCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CRMtool/CrmSyncService/ListCompanies", RequestNamespace:="http://tempuri.org/CRMtool/CrmSyncService", ResponseNamespace:="http://tempuri.org/CRMtool/CrmSyncService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ListCompanies() As <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> Company()
            ' New Object(-1) {} is an empty array, because ListCompanies takes no request
            ' parameters.
            Dim results() As Object = Me.Invoke("ListCompanies", New Object(-1) {})
            ' The first response element is cast to a Company array. The XmlArrayItem attribute on
            ' the return type sets how the array items are read from the response XML.
            Return CType(results(0),Company())
        End Function
        
        '''<remarks/>
        Public Function BeginListCompanies(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Same empty argument array as the blocking call. The IAsyncResult must be completed
            ' with EndListCompanies.
            Return Me.BeginInvoke("ListCompanies", New Object(-1) {}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndListCompanies(ByVal asyncResult As System.IAsyncResult) As Company()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Company())
        End Function
        
        '''<remarks/>
        Public Overloads Sub ListCompaniesAsync()
            ' Shorthand overload that uses Nothing as the userState.
            Me.ListCompaniesAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ListCompaniesAsync(ByVal userState As Object)
            If (Me.ListCompaniesOperationCompleted Is Nothing) Then
                Me.ListCompaniesOperationCompleted = AddressOf Me.OnListCompaniesOperationCompleted
            End If
            ' Same completion pattern as LoginAsync. The handler below raises
            ' ListCompaniesCompleted only if someone is subscribed.
            Me.InvokeAsync("ListCompanies", New Object(-1) {}, Me.ListCompaniesOperationCompleted, userState)
        End Sub
        
        Private Sub OnListCompaniesOperationCompleted(ByVal arg As Object)
            If (Not (Me.ListCompaniesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The Company array is not cast here. The raw Results array goes to
                ' ListCompaniesCompletedEventArgs together with the error, the cancellation flag
                ' and the userState.
                RaiseEvent ListCompaniesCompleted(Me, New ListCompaniesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CRMtool/CrmSyncService/IsAuthenticated", RequestNamespace:="http://tempuri.org/CRMtool/CrmSyncService", ResponseNamespace:="http://tempuri.org/CRMtool/CrmSyncService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function IsAuthenticated() As Boolean
            ' Sends no arguments. The Boolean answer comes from the server for this connection,
            ' and this class keeps no session state of its own.
            Dim results() As Object = Me.Invoke("IsAuthenticated", New Object(-1) {})
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginIsAuthenticated(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The begin half of the IsAuthenticated pair. Completing it requires
            ' EndIsAuthenticated with this IAsyncResult.
            Return Me.BeginInvoke("IsAuthenticated", New Object(-1) {}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndIsAuthenticated(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub IsAuthenticatedAsync()
            Me.IsAuthenticatedAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub IsAuthenticatedAsync(ByVal userState As Object)
            If (Me.IsAuthenticatedOperationCompleted Is Nothing) Then
                Me.IsAuthenticatedOperationCompleted = AddressOf Me.OnIsAuthenticatedOperationCompleted
            End If
            ' Uses the lazily cached IsAuthenticatedOperationCompleted delegate, so the completion
            ' event fires the same way as for the other operations.
            Me.InvokeAsync("IsAuthenticated", New Object(-1) {}, Me.IsAuthenticatedOperationCompleted, userState)
        End Sub
        
        Private Sub OnIsAuthenticatedOperationCompleted(ByVal arg As Object)
            If (Not (Me.IsAuthenticatedCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent IsAuthenticatedCompleted(Me, New IsAuthenticatedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CRMtool/CrmSyncService/Logout", RequestNamespace:="http://tempuri.org/CRMtool/CrmSyncService", ResponseNamespace:="http://tempuri.org/CRMtool/CrmSyncService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub Logout()
            ' Logout returns no value, so the result array from Invoke is ignored. A fault or
            ' transport error still throws here.
            Me.Invoke("Logout", New Object(-1) {})
        End Sub
        
        '''<remarks/>
        Public Function BeginLogout(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Logout", New Object(-1) {}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Sub EndLogout(ByVal asyncResult As System.IAsyncResult)
            ' The result array is also discarded here. EndInvoke is still required, to complete
            ' the call and to surface any error.
            Me.EndInvoke(asyncResult)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub LogoutAsync()
            Me.LogoutAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub LogoutAsync(ByVal userState As Object)
            If (Me.LogoutOperationCompleted Is Nothing) Then
                Me.LogoutOperationCompleted = AddressOf Me.OnLogoutOperationCompleted
            End If
            ' Same lazy delegate pattern. Completion raises LogoutCompleted, whose arguments carry
            ' no result.
            Me.InvokeAsync("Logout", New Object(-1) {}, Me.LogoutOperationCompleted, userState)
        End Sub
        
        Private Sub OnLogoutOperationCompleted(ByVal arg As Object)
            If (Not (Me.LogoutCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Because there is no return value, the plain AsyncCompletedEventArgs is used
                ' instead of a custom args type. Handlers can check only Error, Cancelled and
                ' UserState.
                RaiseEvent LogoutCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CRMtool/CrmSyncService/ListContacts", RequestNamespace:="http://tempuri.org/CRMtool/CrmSyncService", ResponseNamespace:="http://tempuri.org/CRMtool/CrmSyncService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ListContacts(ByVal LastUpdated As Date, ByVal CurrentDate As Date, ByVal CurrentList As String) As <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> Contact()
            ' Both Date values are serialized as XML dateTime values, so the Kind of each Date
            ' affects what time the server receives. The three arguments must stay in this order
            ' to match the request elements.
            Dim results() As Object = Me.Invoke("ListContacts", New Object() {LastUpdated, CurrentDate, CurrentList})
            ' The response is cast to a Contact array. Element 0 of the results holds the whole
            ' list.
            Return CType(results(0),Contact())
        End Function
        
        '''<remarks/>
        Public Function BeginListContacts(ByVal LastUpdated As Date, ByVal CurrentDate As Date, ByVal CurrentList As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The same three arguments in the same order, completed later by EndListContacts.
            Return Me.BeginInvoke("ListContacts", New Object() {LastUpdated, CurrentDate, CurrentList}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndListContacts(ByVal asyncResult As System.IAsyncResult) As Contact()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Contact())
        End Function
        
        '''<remarks/>
        Public Overloads Sub ListContactsAsync(ByVal LastUpdated As Date, ByVal CurrentDate As Date, ByVal CurrentList As String)
            ' Shorthand overload that forwards with a Nothing userState.
            Me.ListContactsAsync(LastUpdated, CurrentDate, CurrentList, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ListContactsAsync(ByVal LastUpdated As Date, ByVal CurrentDate As Date, ByVal CurrentList As String, ByVal userState As Object)
            If (Me.ListContactsOperationCompleted Is Nothing) Then
                Me.ListContactsOperationCompleted = AddressOf Me.OnListContactsOperationCompleted
            End If
            ' Starts the ListContacts request and returns at once. The contacts reach subscribers
            ' through ListContactsCompleted instead of being returned here.
            Me.InvokeAsync("ListContacts", New Object() {LastUpdated, CurrentDate, CurrentList}, Me.ListContactsOperationCompleted, userState)
        End Sub
        
        Private Sub OnListContactsOperationCompleted(ByVal arg As Object)
            If (Not (Me.ListContactsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ListContactsCompleted(Me, New ListContactsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CRMtool/CrmSyncService/SubmitUpdate", RequestNamespace:="http://tempuri.org/CRMtool/CrmSyncService", ResponseNamespace:="http://tempuri.org/CRMtool/CrmSyncService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SubmitUpdate(ByVal thisContact As Contact, ByVal CurrentDate As Date) As Contact
            ' The returned Contact is a new object read from the response. It is not the
            ' thisContact instance that was passed in, so callers that want the server's version
            ' must use the return value.
            Dim results() As Object = Me.Invoke("SubmitUpdate", New Object() {thisContact, CurrentDate})
            Return CType(results(0),Contact)
        End Function
        
        '''<remarks/>
        Public Function BeginSubmitUpdate(ByVal thisContact As Contact, ByVal CurrentDate As Date, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts SubmitUpdate without blocking. The Contact from the server is read later by
            ' EndSubmitUpdate.
            Return Me.BeginInvoke("SubmitUpdate", New Object() {thisContact, CurrentDate}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndSubmitUpdate(ByVal asyncResult As System.IAsyncResult) As Contact
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Contact)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SubmitUpdateAsync(ByVal thisContact As Contact, ByVal CurrentDate As Date)
            Me.SubmitUpdateAsync(thisContact, CurrentDate, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SubmitUpdateAsync(ByVal thisContact As Contact, ByVal CurrentDate As Date, ByVal userState As Object)
            If (Me.SubmitUpdateOperationCompleted Is Nothing) Then
                Me.SubmitUpdateOperationCompleted = AddressOf Me.OnSubmitUpdateOperationCompleted
            End If
            ' The thisContact object is serialized when the request is sent. Changes made to it
            ' after this call may or may not reach the server, depending on when serialization
            ' happens.
            Me.InvokeAsync("SubmitUpdate", New Object() {thisContact, CurrentDate}, Me.SubmitUpdateOperationCompleted, userState)
        End Sub
        
        Private Sub OnSubmitUpdateOperationCompleted(ByVal arg As Object)
            If (Not (Me.SubmitUpdateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SubmitUpdateCompleted(Me, New SubmitUpdateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CRMtool/CrmSyncService/SubmitContacts", RequestNamespace:="http://tempuri.org/CRMtool/CrmSyncService", ResponseNamespace:="http://tempuri.org/CRMtool/CrmSyncService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SubmitContacts(<System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> ByVal Contacts() As Contact, ByVal CurrentDate As Date) As <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> Contact()
            ' Sends the whole Contacts array in one request together with CurrentDate. The
            ' XmlArrayItem attribute on the parameter sets how the array items are written into
            ' the request.
            Dim results() As Object = Me.Invoke("SubmitContacts", New Object() {Contacts, CurrentDate})
            ' The returned array is read from the response. It is a separate array from the
            ' Contacts argument.
            Return CType(results(0),Contact())
        End Function
        
        '''<remarks/>
        Public Function BeginSubmitContacts(ByVal Contacts() As Contact, ByVal CurrentDate As Date, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The batch form of the Begin pattern. Finish it with EndSubmitContacts.
            Return Me.BeginInvoke("SubmitContacts", New Object() {Contacts, CurrentDate}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndSubmitContacts(ByVal asyncResult As System.IAsyncResult) As Contact()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Contact())
        End Function
        
        '''<remarks/>
        Public Overloads Sub SubmitContactsAsync(ByVal Contacts() As Contact, ByVal CurrentDate As Date)
            Me.SubmitContactsAsync(Contacts, CurrentDate, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SubmitContactsAsync(ByVal Contacts() As Contact, ByVal CurrentDate As Date, ByVal userState As Object)
            If (Me.SubmitContactsOperationCompleted Is Nothing) Then
                Me.SubmitContactsOperationCompleted = AddressOf Me.OnSubmitContactsOperationCompleted
            End If
            ' Passes the array reference into the asynchronous request. The completion event later
            ' carries the server's returned array in its raw Results.
            Me.InvokeAsync("SubmitContacts", New Object() {Contacts, CurrentDate}, Me.SubmitContactsOperationCompleted, userState)
        End Sub
        
        Private Sub OnSubmitContactsOperationCompleted(ByVal arg As Object)
            If (Not (Me.SubmitContactsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SubmitContactsCompleted(Me, New SubmitContactsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CRMtool/CrmSyncService/ListEvents", RequestNamespace:="http://tempuri.org/CRMtool/CrmSyncService", ResponseNamespace:="http://tempuri.org/CRMtool/CrmSyncService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ListEvents(ByVal LastUpdated As Date, ByVal CurrentDate As Date) As <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> CallBackEvent()
            ' The same date pair as ListContacts, but without a list argument. The response is
            ' read as an array of CallBackEvent items.
            Dim results() As Object = Me.Invoke("ListEvents", New Object() {LastUpdated, CurrentDate})
            Return CType(results(0),CallBackEvent())
        End Function
        
        '''<remarks/>
        Public Function BeginListEvents(ByVal LastUpdated As Date, ByVal CurrentDate As Date, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts ListEvents without blocking. The CallBackEvent array is read by
            ' EndListEvents.
            Return Me.BeginInvoke("ListEvents", New Object() {LastUpdated, CurrentDate}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndListEvents(ByVal asyncResult As System.IAsyncResult) As CallBackEvent()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),CallBackEvent())
        End Function
        
        '''<remarks/>
        Public Overloads Sub ListEventsAsync(ByVal LastUpdated As Date, ByVal CurrentDate As Date)
            Me.ListEventsAsync(LastUpdated, CurrentDate, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ListEventsAsync(ByVal LastUpdated As Date, ByVal CurrentDate As Date, ByVal userState As Object)
            If (Me.ListEventsOperationCompleted Is Nothing) Then
                Me.ListEventsOperationCompleted = AddressOf Me.OnListEventsOperationCompleted
            End If
            ' Completion posts to OnListEventsOperationCompleted, which raises ListEventsCompleted
            ' with the raw results.
            Me.InvokeAsync("ListEvents", New Object() {LastUpdated, CurrentDate}, Me.ListEventsOperationCompleted, userState)
        End Sub
        
        Private Sub OnListEventsOperationCompleted(ByVal arg As Object)
            If (Not (Me.ListEventsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ListEventsCompleted(Me, New ListEventsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CRMtool/CrmSyncService/SubmitEvent", RequestNamespace:="http://tempuri.org/CRMtool/CrmSyncService", ResponseNamespace:="http://tempuri.org/CRMtool/CrmSyncService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SubmitEvent(ByVal thisEvent As CallBackEvent, ByVal CurrentDate As Date) As CallBackEvent
            ' Sends one CallBackEvent and returns the one the server sends back, which is a new
            ' object read from the response and not the argument.
            Dim results() As Object = Me.Invoke("SubmitEvent", New Object() {thisEvent, CurrentDate})
            Return CType(results(0),CallBackEvent)
        End Function
        
        '''<remarks/>
        Public Function BeginSubmitEvent(ByVal thisEvent As CallBackEvent, ByVal CurrentDate As Date, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts SubmitEvent without blocking. The returned CallBackEvent is read by
            ' EndSubmitEvent.
            Return Me.BeginInvoke("SubmitEvent", New Object() {thisEvent, CurrentDate}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndSubmitEvent(ByVal asyncResult As System.IAsyncResult) As CallBackEvent
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),CallBackEvent)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SubmitEventAsync(ByVal thisEvent As CallBackEvent, ByVal CurrentDate As Date)
            Me.SubmitEventAsync(thisEvent, CurrentDate, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SubmitEventAsync(ByVal thisEvent As CallBackEvent, ByVal CurrentDate As Date, ByVal userState As Object)
            If (Me.SubmitEventOperationCompleted Is Nothing) Then
                Me.SubmitEventOperationCompleted = AddressOf Me.OnSubmitEventOperationCompleted
            End If
            ' Same lazy delegate and userState pattern as the other XxxAsync methods. The result
            ' arrives through SubmitEventCompleted.
            Me.InvokeAsync("SubmitEvent", New Object() {thisEvent, CurrentDate}, Me.SubmitEventOperationCompleted, userState)
        End Sub
        
        Private Sub OnSubmitEventOperationCompleted(ByVal arg As Object)
            If (Not (Me.SubmitEventCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SubmitEventCompleted(Me, New SubmitEventCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CRMtool/CrmSyncService/SubmitEvents", RequestNamespace:="http://tempuri.org/CRMtool/CrmSyncService", ResponseNamespace:="http://tempuri.org/CRMtool/CrmSyncService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SubmitEvents(<System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> ByVal Events() As CallBackEvent, ByVal CurrentDate As Date) As <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> CallBackEvent()
            ' The batch counterpart of SubmitEvent. The Events array and CurrentDate are sent as
            ' one request, and a CallBackEvent array comes back.
            Dim results() As Object = Me.Invoke("SubmitEvents", New Object() {Events, CurrentDate})
            Return CType(results(0),CallBackEvent())
        End Function
        
        '''<remarks/>
        Public Function BeginSubmitEvents(ByVal Events() As CallBackEvent, ByVal CurrentDate As Date, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the SubmitEvents batch without blocking. The returned array is read by
            ' EndSubmitEvents.
            Return Me.BeginInvoke("SubmitEvents", New Object() {Events, CurrentDate}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndSubmitEvents(ByVal asyncResult As System.IAsyncResult) As CallBackEvent()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),CallBackEvent())
        End Function
        
        '''<remarks/>
        Public Overloads Sub SubmitEventsAsync(ByVal Events() As CallBackEvent, ByVal CurrentDate As Date)
            Me.SubmitEventsAsync(Events, CurrentDate, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SubmitEventsAsync(ByVal Events() As CallBackEvent, ByVal CurrentDate As Date, ByVal userState As Object)
            If (Me.SubmitEventsOperationCompleted Is Nothing) Then
                Me.SubmitEventsOperationCompleted = AddressOf Me.OnSubmitEventsOperationCompleted
            End If
            ' The last of the lazily wired async operations. Completion raises
            ' SubmitEventsCompleted only when a handler is attached.
            Me.InvokeAsync("SubmitEvents", New Object() {Events, CurrentDate}, Me.SubmitEventsOperationCompleted, userState)
        End Sub
        
        Private Sub OnSubmitEventsOperationCompleted(ByVal arg As Object)
            If (Not (Me.SubmitEventsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SubmitEventsCompleted(Me, New SubmitEventsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending XxxAsync call that was started with this userState. That call's
            ' Completed event is then raised with Cancelled set to True. Shadows means only calls
            ' through this type reach this method.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats an endpoint as local only when its host is literally localhost, in any letter
        ''' case, and its port is 1024 or higher. The constructor and the Url setter use this test
        ''' to decide on default credentials.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing, or the String.Empty instance compared by reference, returns False before
            ' any parsing.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The System.Uri constructor throws UriFormatException for a string that is not an
            ' absolute URI. That exception passes out through the Url setter or the constructor.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
