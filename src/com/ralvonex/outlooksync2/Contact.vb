' Holds one contact record as a property bag that the XML serializer maps to elements in the
' service's namespace, and it serves as the item type for the contact list, submit and update
' results. Each property reads or writes its own private backing field with no validation,
' trimming or formatting, so values pass through exactly as given. Every field is a string except
' the Integer ContactID, the two Date stamps and the SynchStatus Status, which keep their type
' defaults until set.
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
Partial Public Class Contact
    
    ''' <summary>
    ''' The ID is 0 until assigned, and nothing here marks an unassigned record apart from one whose
    ''' ID really is 0.
    ''' </summary>
    Private contactIDField As Integer
    
    Private prefixField As String
    
    Private firstNameField As String
    
    Private lastNameField As String
    
    ''' <summary>
    ''' The three address lines, city, state, zip and country are all plain text. Postal codes with
    ''' letters or leading zeros therefore survive unchanged, since no numeric conversion happens.
    ''' </summary>
    Private address1Field As String
    
    Private address2Field As String
    
    Private address3Field As String
    
    Private cityField As String
    
    Private stateField As String
    
    Private zipField As String
    
    Private countryField As String
    
    Private titleField As String
    
    ''' <summary>
    ''' Phone and fax numbers are raw strings with no normalising, so two spellings of the same
    ''' number compare as different values.
    ''' </summary>
    Private phone1Field As String
    
    Private phone2Field As String
    
    Private cellPhoneField As String
    
    Private faxField As String
    
    Private emailField As String
    
    Private contactNoteField As String
    
    ''' <summary>
    ''' Company here is only a name string, not a reference to the Company class, so this object
    ''' holds no ID link to a Company record.
    ''' </summary>
    Private companyField As String
    
    Private webAddressField As String
    
    ''' <summary>
    ''' Both stamps are Date values, so unset ones read as DateTime.MinValue and are still written
    ''' out by the serializer.
    ''' </summary>
    Private lastUpdatedField As Date
    
    Private lastSynchDateField As Date
    
    Private synchIDField As String
    
    ''' <summary>
    ''' Status is Nothing until assigned, so reading Status.Success without a check throws
    ''' NullReferenceException.
    ''' </summary>
    Private statusField As SynchStatus
    
    '''<remarks/>
    Public Property ContactID() As Integer
        Get
            Return Me.contactIDField
        End Get
        Set
            Me.contactIDField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Prefix() As String
        Get
            Return Me.prefixField
        End Get
        Set
            Me.prefixField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property FirstName() As String
        Get
            Return Me.firstNameField
        End Get
        Set
            Me.firstNameField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property LastName() As String
        Get
            Return Me.lastNameField
        End Get
        Set
            Me.lastNameField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Address1() As String
        Get
            Return Me.address1Field
        End Get
        Set
            Me.address1Field = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Address2() As String
        Get
            Return Me.address2Field
        End Get
        Set
            Me.address2Field = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Address3() As String
        Get
            Return Me.address3Field
        End Get
        Set
            Me.address3Field = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property City() As String
        Get
            Return Me.cityField
        End Get
        Set
            Me.cityField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property State() As String
        Get
            Return Me.stateField
        End Get
        Set
            Me.stateField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Zip() As String
        Get
            Return Me.zipField
        End Get
        Set
            Me.zipField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Country() As String
        Get
            Return Me.countryField
        End Get
        Set
            Me.countryField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Title() As String
        Get
            Return Me.titleField
        End Get
        Set
            Me.titleField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Phone1() As String
        Get
            Return Me.phone1Field
        End Get
        Set
            Me.phone1Field = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Phone2() As String
        Get
            Return Me.phone2Field
        End Get
        Set
            Me.phone2Field = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property CellPhone() As String
        Get
            Return Me.cellPhoneField
        End Get
        Set
            Me.cellPhoneField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Fax() As String
        Get
            Return Me.faxField
        End Get
        Set
            Me.faxField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Email() As String
        Get
            Return Me.emailField
        End Get
        Set
            Me.emailField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ContactNote() As String
        Get
            Return Me.contactNoteField
        End Get
        Set
            Me.contactNoteField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Company() As String
        Get
            Return Me.companyField
        End Get
        Set
            Me.companyField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property WebAddress() As String
        Get
            Return Me.webAddressField
        End Get
        Set
            Me.webAddressField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property LastUpdated() As Date
        Get
            Return Me.lastUpdatedField
        End Get
        Set
            Me.lastUpdatedField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property LastSynchDate() As Date
        Get
            Return Me.lastSynchDateField
        End Get
        Set
            Me.lastSynchDateField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property SynchID() As String
        Get
            Return Me.synchIDField
        End Get
        Set
            Me.synchIDField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Status() As SynchStatus
        Get
            ' This returns the assigned instance itself, so editing it changes what every holder
            ' of this Contact sees.
            Return Me.statusField
        End Get
        Set
            Me.statusField = value
        End Set
    End Property
End Class

End Namespace
