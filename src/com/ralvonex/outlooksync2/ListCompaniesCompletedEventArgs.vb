' Wraps the result of an asynchronous company list call for its completion event. It keeps the raw
' results array beside the error, cancellation flag and caller state held by the base class.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace CrmSynchAddIn.com.ralvonex.outlooksync2
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class ListCompaniesCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As Company()
        Get
            ' This throws before any cast if the call failed or was cancelled, so Result can be
            ' read only after a success. The first slot is then cast to a Company array, and a
            ' Nothing slot gives Nothing.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),Company())
        End Get
    End Property
End Class

End Namespace
