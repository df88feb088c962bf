' Holds the add-in's shared state as module members visible across the namespace: the Outlook
' application and session, the credentials that frmLogin preloads and checks a typed user name
' against, synch option flags, and log paths and limits. The rest are fixed identifiers, chiefly
' MAPI property tags and type codes, property-set GUIDs, custom property numbers and assembly
' display names. Nothing here runs logic, so values change only when callers assign them.
Imports Microsoft.Office.Interop

Namespace CrmSynchAddIn
Module modGlobals
  'global variables
  Public gobjOlApp As Outlook.Application
  Public gobjOlSession As Outlook.NameSpace
  ''' <summary>
  ''' frmLogin shows this on load and asks before setting ChangeAcct when it is non-empty and
  ''' differs from the typed name, so with the empty default a first login is never prompted.
  ''' </summary>
  Public gstrUserName As String = ""
  Public gstrPassword As String = ""
  Public gblnLoginAuto As Boolean = True
  Public gstrProgID As String
  Public gclsBase As Object
  ''' <summary>
  ''' An upper bound of 15 gives each array 16 bytes.
  ''' </summary>
  Public gbytKey(15) As Byte
  Public gbytIV(15) As Byte

  Public gblnContactSynch As Boolean = False
  Public gblnContactCreate As Boolean = False
  Public gblnCalendarSynch As Boolean = False
  Public gblnCalendarRecur As Boolean = False
  Public gblnAutoSynch As Boolean = False
  Public gintAutoSynchInterval As Integer = 0
  Public gblnDisplayConfirmation As Boolean = False
  Public gblnNoCxnPrompt As Boolean = False
  ''' <summary>
  ''' Until assigned it holds Date.MinValue, which is earlier than any real time.
  ''' </summary>
  Public gdatNextSync As Date

  ''' <summary>
  ''' Until assigned it holds 0, which matches none of EventLogEntryType's named members.
  ''' </summary>
  Public glogLevel As EventLogEntryType
  Public gstrLogPath As String = ""
  Public gstrHistoryLogPath As String = ""
  Public gstrHelpPath As String = ""

  Public Enum SynchType
    Contacts
    Calendar
  End Enum

  ''' <summary>
  ''' 512 × 1024 bytes = 524,288.
  ''' </summary>
  Public Const LOG_MAX As Integer = 524288    'half MB
  ''' <summary>
  ''' Both log names start with a backslash, so they join a folder path that lacks a trailing
  ''' separator; a folder path ending in a backslash would give a doubled separator.
  ''' </summary>
  Public Const TRACE_LOG As String = "\CrmSynch.log"
  Public Const ACTION_LOG As String = "\CrmSynchHistory.log"

  'To access the custom data.
  Public Const CRM_USER_KEY_OLD As String = "Software\BraleRo\Outlook"
  Public Const CRM_USER_KEY As String = "Software\TorbeRex\Outlook"
  Public Const CRM_AUTH As String = "YOUR_CRM_AUTH_KEY"

  'names for the hidden message used to store the last synch folder/desktop version for the folder
  Public Const CRM_HIDDEN_Subject As String = "BraleRo.FolderSynch"
  ''' <summary>
  ''' The IPM.Note prefix makes this a custom variant of the standard message class, which Outlook
  ''' falls back to when no form handles the custom part.
  ''' </summary>
  Public Const CRM_HIDDEN_Msg_Class As String = "IPM.Note.BraleRo.FolderSynch"

  'define some mapi property tags for the outlook object model
  'If this changes, then most likely this will not be found.
  Public Const PropSetID1 As String = "{00020329-0000-0000-C000-000000000046}"
  Public Const PropSetID3 As String = "{00062004-0000-0000-C000-000000000046}"
  Public Const PropSetID4 As String = "{00062002-0000-0000-C000-000000000046}"
  ''' <summary>
  ''' This is the same GUID as PropSetID1 written as raw bytes. The first three fields are stored
  ''' low byte first, so 00020329 becomes 29030200 and the 0000 fields stay as they are, while
  ''' C000000000000046 is copied unchanged.
  ''' </summary>
  Public Const PropSetCat As String = "2903020000000000C000000000000046"
  'for addressing the custom namespace in CRM
  Public Const CRM_PropSetID As String = "{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}"

  'Custom property tags for storing synch info.
  Public Const CRM_Email As Integer = 1111
  Public Const CRM_Pwd As Integer = 1112
  Public Const CRM_NextSynch As Integer = 1113
  Public Const Crm_DeleteCache As Integer = 1120
  Public Const CRM_ContactID As String = "BraleRo.ContactID"
  Public Const CRM_CallBackID As String = "BraleRo.CallBackID"
  Public Const CRM_LastSynch As String = "BraleRo.LastSynchDate"
  Public Const CRM_LastModified As String = "BraleRo.LastModified"
  Public Const CRM_Init As String = "BraleRo.Init"

  'Custom property tags for storing configuration info
  Public Const CRM_AUTO_SYNCH As Integer = 1121
  ''' <summary>
  ''' Configuration numbers 1121 to 1126 follow the synch-info numbers 1111 to 1120 without overlap;
  ''' the string constants above are looked up by name rather than by number.
  ''' </summary>
  Public Const CRM_CONTACT_SYNCH As Integer = 1122
  Public Const CRM_CALENDAR_SYNCH As Integer = 1123
  Public Const CRM_SYNCH_INTERVAL As Integer = 1124
  Public Const CRM_CONTACT_CREATE As Integer = 1125
  Public Const CRM_CALENDAR_RECUR As Integer = 1126

  'define some Outlook property tags/identifiers
  Public Const PR_Contact_EmailAddress1 As Integer = &H8083
  ''' <summary>
  ''' These contact values are bare 16-bit IDs from &amp;H8000 up, in the named-property range, with
  ''' no type half, unlike the full PR_ tags further down.
  ''' </summary>
  Public Const PR_Contact_EmailDisplay1 As Integer = &H8084
  Public Const PR_Contact_EmailEntryID1 As Integer = &H8085
  Public Const PR_Contact_EmailAddress2 As Integer = &H8093
  Public Const PR_Contact_EmailDisplay2 As Integer = &H8094
  Public Const PR_Contact_EmailEntryID2 As Integer = &H8095
  Public Const PR_Contact_EmailAddress3 As Integer = &H80A3
  Public Const PR_Contact_EmailDisplay3 As Integer = &H80A4
  Public Const PR_Contact_EmailType1 As Integer = &H8082
  Public Const PR_Contact_EmailType2 As Integer = &H8092
  Public Const PR_Contact_UserField1 As Integer = &H804F
  Public Const PR_Contact_UserField2 As Integer = &H8050
  Public Const PR_Contact_UserField3 As Integer = &H8051
  Public Const PR_Contact_UserField4 As Integer = &H8052
  Public Const PR_Contact_Street As Integer = &H8045
  Public Const PR_Contact_City As Integer = &H8046
  Public Const PR_Contact_State As Integer = &H8047
  Public Const PR_Contact_Zip As Integer = &H8048
  Public Const PR_Contact_Country As Integer = &H8049
  Public Const PR_Contact_BusAddress As Integer = &H801B
  Public Const PR_Contact_Full_Name As Integer = &H8005
  Public Const PR_Contact_FileAs As Integer = &H8005
  Public Const PR_Contact_Categories As String = "Keywords"     'added 04-09-2001

  Public Const PR_Contact_WebPage As Integer = &H802B

  Public Const PR_Appt_Location As Integer = &H8208
  Public Const PR_Appt_Start As Integer = &H820D
  Public Const PR_Appt_End As Integer = &H820E
  Public Const PR_Appt_AllDayEvent As Integer = &H8215
  Public Const PR_Appt_Is_Recurring As Integer = &H8223     'AppointmentItem field


  ''' <summary>
  ''' Full tags pack a property ID in the upper 16 bits and a PT_ type in the lower 16; here that is
  ''' ID &amp;H6670 with &amp;H0102, which is PT_BINARY.
  ''' </summary>
  Public Const PR_LONGTERM_ENTRYID_FROM_TABLE As Integer = &H66700102
  Public Const PR_ENTRY_ID As Integer = &HFFF0102
  Public Const PR_CUSTOMER_ID As Integer = &H3A4A001E  'added 04-23-2001 "WAB_PR_BILLING_INFORMATION,0x3A4A0102"

  Public Const PR_ICON_INDEX As Integer = &H10800003  'prop.ID 0x1080,dec 4224, type 0x0003 "PR_ICON_INDEX,0x10800003,PT_LONG"

  Public Const PR_TRANSPORT_MESSAGE_HEADERS As Integer = &H7D001E    'CDO
  Public Const PR_MESSAGE_TO_ME As Integer = &H57000B
  Public Const PR_DISPLAY_TO As Integer = &HE04001E
  Public Const PR_DISPLAY_CC As Integer = &HE03001E
  Public Const PR_DISPLAY_BCC As Integer = &HE02001E
  Public Const PR_SUBJECT As Integer = &H37001E
  Public Const PR_MESSAGE_DELIVERY_TIME As Integer = &HE060040   '"PR_MESSAGE_DELIVERY_TIME,0x0E060040"
  Public Const PR_SENDER_NAME As Integer = &HC1A001E        '"PR_SENDER_NAME,0x0C1A001E"
  Public Const PR_CLIENT_SUBMIT_TIME As Integer = &H390040

  Public Const PR_EMAIL As Integer = &H39FE001E
  ''' <summary>
  ''' The type half &amp;H101E is PT_MV_STRING8, so this property holds several strings rather than
  ''' one.
  ''' </summary>
  Public Const PR_EMS_AB_PROXY_ADDRESSES As Integer = &H800F101E

  Public Const PR_COMPANY_NAME As Integer = &H3A16001E
  Public Const PR_DISPLAY_NAME_PREFIX As Integer = &H3A45001E
  Public Const PR_GIVEN_NAME As Integer = &H3A06001E
  Public Const PR_SURNAME As Integer = &H3A11001E
  Public Const PR_TITLE As Integer = &H3A17001E
  Public Const PR_OFFICE_TELEPHONE_NUMBER As Integer = &H3A08001E '"PR_OFFICE_TELEPHONE_NUMBER,0x3A08001E"
  Public Const PR_HOME_TELEPHONE_NUMBER As Integer = &H3A09001E '"PR_HOME_TELEPHONE_NUMBER,0x3A09001E"
  Public Const PR_CELLULAR_TELEPHONE_NUMBER As Integer = &H3A1C001E
  Public Const PR_BUSINESS_FAX_NUMBER As Integer = &H3A24001E

  ''' <summary>
  ''' This tag is written in decimal but has the same layout: 268435486 is &amp;H1000001E, which is
  ''' ID &amp;H1000 with type PT_STRING8.
  ''' </summary>
  Public Const PR_BODY As Integer = 268435486        'use for Email_Body
  Public Const PR_LAST_MODIFICATION_TIME As Integer = &H30080040
  Public Const PR_SENSITIVITY As Integer = &H360003
  Public Const PR_MESSAGE_CLASS As Integer = &H1A001E

  Public Const EmailEntrySMTP As String = "00000000812B1FA4BEA310199D6E00DD010F540200000110"
  ''' <summary>
  ''' Type codes fill the lower 16 bits of a full tag; PT_I2 and PT_SHORT name the same value,
  ''' &amp;H2.
  ''' </summary>
  Public Const PT_STRING8 As Integer = &H1E
  Public Const PT_I2 As Integer = &H2
  Public Const PT_BOOLEAN As Integer = &HB
  Public Const PT_SYSTIME As Integer = &H40
  Public Const PT_MV_STRING8 As Integer = &H101E
  Public Const PT_BINARY As Integer = &H102
  Public Const PT_SHORT As Integer = &H2
  Public Const PT_LONG As Integer = &H3
  Public Const PT_ERROR As Integer = &HA
  Public Const PT_DOUBLE As Integer = &H5

  ''' <summary>
  ''' Full assembly display names give simple name, version, culture and public key token, in the
  ''' form AssemblyName parses.
  ''' </summary>
  Public Const ASSY_EXTENS As String = "Extensibility, Version=7.0.3300.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a"

  Public Const ASSY_OFFICE As String = "Office, Version=7.0.3300.0, Culture=neutral, " & _
                                       "PublicKeyToken=b03f5f7f11d50a3a"

  Public Const ASSY_REDEM As String = "Interop.Redemption, Version=3.3.0.0, " & _
                                      "Culture=neutral, PublicKeyToken=null"

  Public Const ASSY_WEB As String = "System.Web, Version=1.0.5000.0, Culture=neutral, " & _
                                    "PublicKeyToken=b03f5f7f11d50a3a"

  Public Const ASSY_STDOLE As String = "stdole, Version=7.0.3300.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a"

End Module
End Namespace
