' Reports the outcome of one server operation as a success flag, a text detail and the
' ServerAction applied, and it is embedded as Status in CallBackEvent and Contact. The three
' properties store and return values with no checks, so a False Success can come paired with any
' Action.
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
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3082"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://tempuri.org/CRMtool/CrmSyncService")>  _
Partial Public Class SynchStatus
    
    Private successField As Boolean
    
    Private detailField As String
    
    ''' <summary>
    ''' An unset enum field holds 0, which is None because None is declared first with no explicit
    ''' value, so an Action that was never assigned reads as None.
    ''' </summary>
    Private actionField As ServerAction
    
    '''<remarks/>
    Public Property Success() As Boolean
        Get
            Return Me.successField
        End Get
        Set
            Me.successField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Detail() As String
        Get
            Return Me.detailField
        End Get
        Set
            Me.detailField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Action() As ServerAction
        Get
            Return Me.actionField
        End Get
        Set
            Me.actionField = value
        End Set
    End Property
End Class

End Namespace
