' Carries a company's numeric ID and name as a two-property XML-serializable record, returned as
' an array by the company list call. Both properties store and return values unchanged: ID reads 0
' and Name reads Nothing until set.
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
Partial Public Class Company
    
    ''' <summary>
    ''' The ID is 0 until assigned, which can't be told apart from a real ID of 0; a Nothing name is
    ''' left out of the XML.
    ''' </summary>
    Private idField As Integer
    
    Private nameField As String
    
    '''<remarks/>
    Public Property ID() As Integer
        Get
            Return Me.idField
        End Get
        Set
            Me.idField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Name() As String
        Get
            Return Me.nameField
        End Get
        Set
            Me.nameField = value
        End Set
    End Property
End Class

End Namespace
