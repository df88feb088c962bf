' Defines the data types sent to and from a web service, plus the event argument classes for its
' asynchronous calls. The plain classes keep their values in private backing fields behind public
' read-write properties, and XmlSerializer reads and writes the XML elements through those
' properties under the service's XML namespace. Each CompletedEventArgs class stores the object
' array handed to its Friend constructor. Its Result property first calls
' RaiseExceptionIfNecessary and then returns element 0, cast to the expected type. Operations that
' return nothing use delegates that take the base AsyncCompletedEventArgs instead.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace CrmSynchAddIn.com.ralvonex.outlooksync2

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace] :="http://outlooksync2.ralvonex.com/")>  _
    Partial Public Class OutlookContact

        ''' <summary>
        ''' The string fields start as Nothing and stay that way until set, so a contact built in
        ''' code or read from XML with a missing element can hand Nothing to callers. Check for it
        ''' before using the value.
        ''' </summary>
        Private firstnameField As String

        Private lastnameField As String

        Private emailField As String

        Private phoneField As String

        Private companyField As String

        Private syncKeyField As String

        ''' <summary>
        ''' Because this field is a Boolean, an element missing from the XML leaves it False rather
        ''' than Nothing.
        ''' </summary>
        Private sysLogEnabledField As Boolean

        Public Property firstname() As String
            Get
                Return Me.firstnameField
            End Get
            Set
                Me.firstnameField = value
            End Set
        End Property

        Public Property lastname() As String
            Get
                Return Me.lastnameField
            End Get
            Set
                Me.lastnameField = value
            End Set
        End Property

        Public Property email() As String
            Get
                Return Me.emailField
            End Get
            Set
                Me.emailField = value
            End Set
        End Property

        Public Property phone() As String
            Get
                Return Me.phoneField
            End Get
            Set
                Me.phoneField = value
            End Set
        End Property

        Public Property company() As String
            Get
                Return Me.companyField
            End Get
            Set
                Me.companyField = value
            End Set
        End Property

        Public Property syncKey() As String
            Get
                Return Me.syncKeyField
            End Get
            Set
                Me.syncKeyField = value
            End Set
        End Property

        Public Property sysLogEnabled() As Boolean
            Get
                Return Me.sysLogEnabledField
            End Get
            Set
                Me.sysLogEnabledField = value
            End Set
        End Property
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace] :="http://outlooksync2.ralvonex.com/")>  _
    Partial Public Class ArrayOfEmergencyNumbersString

        ''' <summary>
        ''' The array stays Nothing until it is assigned, so callers should check items for Nothing
        ''' before reading its Length or indexing into it.
        ''' </summary>
        Private itemsField() As String

        ''' <summary>
        ''' Each array entry is written as a child element named string. IsNullable lets a Nothing
        ''' entry be written as an element marked xsi:nil instead of being dropped, so every entry
        ''' keeps its position in the array.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("string", IsNullable:=true)>  _
        Public Property items() As String()
            Get
                Return Me.itemsField
            End Get
            Set
                Me.itemsField = value
            End Set
        End Property
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace] :="http://outlooksync2.ralvonex.com/")>  _
    Partial Public Class ArrayOfOutlookContact

        Private itemsField() As OutlookContact

        ''' <summary>
        ''' The same array mapping is used here, with each entry written as an OutlookContact
        ''' element. A Nothing entry becomes a nil element, so code that loops over items must allow
        ''' for Nothing contacts.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("OutlookContact", IsNullable:=true)>  _
        Public Property items() As OutlookContact()
            Get
                Return Me.itemsField
            End Get
            Set
                Me.itemsField = value
            End Set
        End Property
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace] :="http://outlooksync2.ralvonex.com/")>  _
    Partial Public Class LoginResponse

        Private sessionIdField As String

        ''' <summary>
        ''' This field holds the same kind of string list that ArrayOfEmergencyNumbersString wraps,
        ''' but here it sits directly inside the response.
        ''' </summary>
        Private emergencyNumbersField() As String

        ''' <summary>
        ''' The field defaults to False, so a response without this element reads as an unauthorized
        ''' user.
        ''' </summary>
        Private userAuthorizedField As Boolean

        Public Property sessionId() As String
            Get
                Return Me.sessionIdField
            End Get
            Set
                Me.sessionIdField = value
            End Set
        End Property

        ''' <summary>
        ''' This uses the same string item mapping as ArrayOfEmergencyNumbersString.items, so
        ''' Nothing entries survive as nil elements.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("string", IsNullable:=true)>  _
        Public Property emergencyNumbers() As String()
            Get
                Return Me.emergencyNumbersField
            End Get
            Set
                Me.emergencyNumbersField = value
            End Set
        End Property

        Public Property userAuthorized() As Boolean
            Get
                Return Me.userAuthorizedField
            End Get
            Set
                Me.userAuthorizedField = value
            End Set
        End Property
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace] :="http://outlooksync2.ralvonex.com/")>  _
    Partial Public Class AddLog

        ''' <summary>
        ''' Every field in this class is a string. Any field that is never set stays Nothing and is
        ''' left out of the serialized XML.
        ''' </summary>
        Private sessionIdField As String

        Private deviceField As String

        Private versionField As String

        Private emailField As String

        Private messageField As String

        Public Property sessionId() As String
            Get
                Return Me.sessionIdField
            End Get
            Set
                Me.sessionIdField = value
            End Set
        End Property

        Public Property device() As String
            Get
                Return Me.deviceField
            End Get
            Set
                Me.deviceField = value
            End Set
        End Property

        Public Property version() As String
            Get
                Return Me.versionField
            End Get
            Set
                Me.versionField = value
            End Set
        End Property

        Public Property email() As String
            Get
                Return Me.emailField
            End Get
            Set
                Me.emailField = value
            End Set
        End Property

        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Handlers with this signature receive a login1CompletedEventArgs, whose Result returns the
    ''' LoginResponse once the call has succeeded.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")>  _
    Public Delegate Sub login1CompletedEventHandler(ByVal sender As Object, ByVal e As login1CompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class login1CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' This array holds the objects passed in when the call completes, and only element 0 is
        ''' ever read.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' The constructor is Friend, so only code in this assembly creates these arguments. The
        ''' exception, cancelled flag and user state go to the base class, which exposes them as
        ''' Error, Cancelled and UserState.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As LoginResponse
            Get
                ' RaiseExceptionIfNecessary throws if the call was cancelled or ended in an error,
                ' so Result only returns a value after a successful call. Handlers should check
                ' Cancelled and Error before reading Result to avoid that throw.
                Me.RaiseExceptionIfNecessary
                ' If element 0 holds some other type, CType throws InvalidCastException; if it is
                ' Nothing, the property returns Nothing.
                Return CType(Me.results(0),LoginResponse)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The addlog operation returns no value, so its handlers take the base
    ''' AsyncCompletedEventArgs, which has no Result property.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")>  _
    Public Delegate Sub addlog1CompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")>  _
    Public Delegate Sub getContacts1CompletedEventHandler(ByVal sender As Object, ByVal e As getContacts1CompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class getContacts1CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' This constructor works the same way as the login1CompletedEventArgs constructor.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As ArrayOfOutlookContact
            Get
                ' An error or cancellation is turned into an exception here, before the contact
                ' array is read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),ArrayOfOutlookContact)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The deleteContacts operation also returns no value and uses the base
    ''' AsyncCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")>  _
    Public Delegate Sub deleteContacts1CompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")>  _
    Public Delegate Sub saveContacts1CompletedEventHandler(ByVal sender As Object, ByVal e As saveContacts1CompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class saveContacts1CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Saving contacts returns an ArrayOfOutlookContact, the same type that getContacts
        ''' returns, cast from element 0 after the same exception check.
        ''' </summary>
        Public ReadOnly Property Result() As ArrayOfOutlookContact
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),ArrayOfOutlookContact)
            End Get
        End Property
    End Class
End Namespace
