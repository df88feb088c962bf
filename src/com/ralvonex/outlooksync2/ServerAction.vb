Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace CrmSynchAddIn.com.ralvonex.outlooksync2
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3082"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://tempuri.org/CRMtool/CrmSyncService")>  _
Public Enum ServerAction
    
    '''<remarks/>
    None
    
    '''<remarks/>
    Insert
    
    '''<remarks/>
    List
    
    '''<remarks/>
    Overwrite
    
    '''<remarks/>
    Update
    
    '''<remarks/>
    Delete
End Enum

End Namespace
