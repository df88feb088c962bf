' Holds one scheduled event record as a property bag that the XML serializer maps to elements in
' the service's namespace, and it is what the event submit calls return, singly or as an array.
' Each public property only reads or writes its own private backing field; nothing validates,
' converts or links one value to another, so any combination is stored exactly as given. Fields
' left unset keep their type defaults: 0 for Integer, False for Boolean, DateTime.MinValue for
' Date, and Nothing for String and for Status.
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
Partial Public Class CallBackEvent
    
    ''' <summary>
    ''' These private fields are the object's only state, and each is touched only by its matching
    ''' property. Because the class is marked Serializable, field names matter to binary formatting,
    ''' while the property names set the XML element names.
    ''' </summary>
    Private callBackIDField As Integer
    
    Private companyIDField As Integer
    
    Private rECDNOField As Integer
    
    Private eventNameField As String
    
    ''' <summary>
    ''' Date is a value type, so these start as DateTime.MinValue and are always written to XML,
    ''' even when never set. A reader can't tell an unset date from one that was really assigned
    ''' MinValue.
    ''' </summary>
    Private callBackStartField As Date
    
    Private callBackEndField As Date
    
    ''' <summary>
    ''' This flag is an Integer, not a Boolean like IsRecurring and NoEndDate below. The setter
    ''' accepts any Integer, so readers must decide how to treat values other than 0 and 1.
    ''' </summary>
    Private isAllDayField As Integer
    
    ''' <summary>
    ''' Year, month and day are three separate integers rather than one Date, and nothing checks
    ''' that they form a real day; for example, month 13 or day 0 is stored as is.
    ''' </summary>
    Private allDayStartYearField As Integer
    
    Private allDayStartMonthField As Integer
    
    Private allDayStartDayField As Integer
    
    Private allDayDurationField As Integer
    
    ''' <summary>
    ''' Strings left as Nothing are omitted from the XML output by the serializer, so the receiving
    ''' side sees the element as absent.
    ''' </summary>
    Private attendeeListField As String
    
    Private isDoneField As Integer
    
    Private eventLocationField As String
    
    Private eventDescriptionField As String
    
    Private liveStatusField As Integer
    
    Private deleteDateField As Date
    
    Private lastUpdatedField As Date
    
    Private synchIDField As String
    
    ''' <summary>
    ''' This is a reference to a separate SynchStatus object and is Nothing until assigned, so
    ''' reading Status.Success without a check throws NullReferenceException.
    ''' </summary>
    Private statusField As SynchStatus
    
    Private lastSynchDateField As Date
    
    Private isRecurringField As Boolean
    
    Private originalDateField As Date
    
    Private patternStartDateField As Date
    
    Private patternEndDateField As Date
    
    Private noEndDateField As Boolean
    
    Private intervalField As Integer
    
    Private instanceField As Integer
    
    Private dayOfMonthField As Integer
    
    ''' <summary>
    ''' The mask is kept as one Integer; no bit layout is defined or checked in this class, so
    ''' whatever value arrives is stored unchanged.
    ''' </summary>
    Private dayOfWeekMaskField As Integer
    
    Private monthOfYearField As Integer
    
    Private recurrenceTypeField As Integer
    
    ''' <summary>
    ''' Both maps are held as plain text; this class does no parsing or format check on them.
    ''' </summary>
    Private occurrenceMapField As String
    
    Private exceptionMapField As String
    
    '''<remarks/>
    Public Property CallBackID() As Integer
        Get
            Return Me.callBackIDField
        End Get
        Set
            ' Setters here assign directly, with no range check and no change notification, so no
            ' other field updates when one value changes.
            Me.callBackIDField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property CompanyID() As Integer
        Get
            Return Me.companyIDField
        End Get
        Set
            Me.companyIDField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property RECDNO() As Integer
        Get
            Return Me.rECDNOField
        End Get
        Set
            Me.rECDNOField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property EventName() As String
        Get
            Return Me.eventNameField
        End Get
        Set
            Me.eventNameField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property CallBackStart() As Date
        Get
            Return Me.callBackStartField
        End Get
        Set
            ' No order is enforced between CallBackStart and CallBackEnd, so an end earlier than
            ' the start is kept unchanged.
            Me.callBackStartField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property CallBackEnd() As Date
        Get
            Return Me.callBackEndField
        End Get
        Set
            Me.callBackEndField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property IsAllDay() As Integer
        Get
            Return Me.isAllDayField
        End Get
        Set
            Me.isAllDayField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property AllDayStartYear() As Integer
        Get
            Return Me.allDayStartYearField
        End Get
        Set
            Me.allDayStartYearField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property AllDayStartMonth() As Integer
        Get
            Return Me.allDayStartMonthField
        End Get
        Set
            Me.allDayStartMonthField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property AllDayStartDay() As Integer
        Get
            Return Me.allDayStartDayField
        End Get
        Set
            Me.allDayStartDayField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property AllDayDuration() As Integer
        Get
            Return Me.allDayDurationField
        End Get
        Set
            Me.allDayDurationField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property AttendeeList() As String
        Get
            Return Me.attendeeListField
        End Get
        Set
            Me.attendeeListField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property IsDone() As Integer
        Get
            Return Me.isDoneField
        End Get
        Set
            Me.isDoneField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property EventLocation() As String
        Get
            Return Me.eventLocationField
        End Get
        Set
            Me.eventLocationField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property EventDescription() As String
        Get
            Return Me.eventDescriptionField
        End Get
        Set
            Me.eventDescriptionField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property LiveStatus() As Integer
        Get
            Return Me.liveStatusField
        End Get
        Set
            Me.liveStatusField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property DeleteDate() As Date
        Get
            Return Me.deleteDateField
        End Get
        Set
            Me.deleteDateField = value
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
            ' This returns the same SynchStatus instance that was assigned, not a copy, so edits
            ' made through it are seen by every holder of this event.
            Return Me.statusField
        End Get
        Set
            Me.statusField = value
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
    Public Property IsRecurring() As Boolean
        Get
            Return Me.isRecurringField
        End Get
        Set
            ' This flag is a Boolean, so the XML carries true or false here, unlike the Integer
            ' flags IsAllDay and IsDone.
            Me.isRecurringField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property OriginalDate() As Date
        Get
            Return Me.originalDateField
        End Get
        Set
            Me.originalDateField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property PatternStartDate() As Date
        Get
            Return Me.patternStartDateField
        End Get
        Set
            Me.patternStartDateField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property PatternEndDate() As Date
        Get
            Return Me.patternEndDateField
        End Get
        Set
            Me.patternEndDateField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property NoEndDate() As Boolean
        Get
            Return Me.noEndDateField
        End Get
        Set
            Me.noEndDateField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Interval() As Integer
        Get
            Return Me.intervalField
        End Get
        Set
            Me.intervalField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Instance() As Integer
        Get
            Return Me.instanceField
        End Get
        Set
            Me.instanceField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property DayOfMonth() As Integer
        Get
            Return Me.dayOfMonthField
        End Get
        Set
            Me.dayOfMonthField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property DayOfWeekMask() As Integer
        Get
            Return Me.dayOfWeekMaskField
        End Get
        Set
            Me.dayOfWeekMaskField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property MonthOfYear() As Integer
        Get
            Return Me.monthOfYearField
        End Get
        Set
            Me.monthOfYearField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property RecurrenceType() As Integer
        Get
            Return Me.recurrenceTypeField
        End Get
        Set
            Me.recurrenceTypeField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property OccurrenceMap() As String
        Get
            Return Me.occurrenceMapField
        End Get
        Set
            Me.occurrenceMapField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ExceptionMap() As String
        Get
            Return Me.exceptionMapField
        End Get
        Set
            Me.exceptionMapField = value
        End Set
    End Property
End Class

End Namespace
