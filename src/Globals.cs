/*
 * Holds the add-in's process-wide state and fixed identifiers in one static class. The static
 * fields carry settings, credentials and runtime handles that start at their defaults and are read
 * and assigned through `Globals.` from any code. The constants give the MAPI property tags, DASL
 * names, named-property IDs and integer codes used to read and write Outlook items.
 */
using System;
using System.Threading;

namespace CrmSynchAddIn
{
    internal sealed class Globals
    {
   	/// <summary>
   	/// Evaluates to 1,048,576.
   	/// </summary>
   	public const int LOG_MAX = (1<<20);

        /// <summary>
        /// Remains null until some code assigns it, as does SyncContext.
        /// </summary>
        public static Connect Connect;
        public static SynchronizationContext SyncContext;
        public static string UserName = "";
        public static string Password = "";
        public static bool SyncContacts;
        public static bool CreateContacts;
        public static bool SyncCalendar;
        public static bool SyncRecurring;
        public static bool AutoSync;
        public static int AutoSyncInterval;
        public static bool DisplayConfirmation;
        /// <summary>
        /// Unlike the other flags, this starts true; the other bool fields start false,
        /// AutoSyncInterval starts at 0 and NextSyncDate starts at DateTime.MinValue.
        /// </summary>
        public static bool LoginAuto = true;
        public static System.Diagnostics.EventLogEntryType LogLevel;
        /// <summary>
        /// Key and IV are allocated at 16 bytes each, and neither field is readonly, so code can
        /// fill the arrays in place or swap in new ones.
        /// </summary>
        public static byte[] Key = new byte[16];
        public static byte[] IV = new byte[16];
        public static DateTime NextSyncDate;
        public static bool NoCxnPrompt;
        public static bool ExplorerRibbon;
        /// <summary>
        /// A bare file name with no directory, so the location it resolves to depends on the code
        /// that opens it.
        /// </summary>
        public const string TRACE_LOG = "CrmSynch.log";
        /// <summary>
        /// The doubled backslashes are C# escapes, so the stored value has single backslash
        /// separators.
        /// </summary>
        public const string CRM_USER_KEY    = "Software\\TorbeRex\\Outlook";
        public const string CRM_HIDDEN_SUBJECT    = "TorbeRexs.FolderSynch";
        /// <summary>
        /// Formed as "IPM.Note." followed by the exact text of CRM_HIDDEN_SUBJECT, so a change to
        /// one should be made to the other.
        /// </summary>
        public const string CRM_HIDDEN_MSG_CLASS = "IPM.Note.TorbeRexs.FolderSynch";
        
        public const string PropSetId1 = "{00020329-0000-0000-C000-000000000046}";

        /// <summary>
        /// Implicit values: Contacts is 0 and Calendar is 1.
        /// </summary>
        public enum SynchType { Contacts, Calendar };

        /// <summary>
        /// AutoSyncInterval values, as Utils.GetAutoSyncInterval gives them.
        /// </summary>
        public enum Interval { Hourly = 0, Daily = 1, Weekly = 2, Monthly = 3, FiveMin = 5, FifteenMin = 15, ThirtyMin = 30 };

        /// <summary>
        /// PR_SENSITIVITY values passed to Utils.SetSensitivity.
        /// </summary>
        public static class Sensitivity
        {
            /// <summary>
            /// Private is 2, and no constant here has the value 1.
            /// </summary>
            public const int Normal = 0;
            public const int Private = 2;
        }

        /// <summary>
        /// Thresholds the Logger compares LogLevel with.
        /// </summary>
        public static class eLogLevel
        {
            /// <summary>
            /// Const aliases of the framework enum members, so they compare directly with LogLevel.
            /// </summary>
            public const System.Diagnostics.EventLogEntryType Warning = System.Diagnostics.EventLogEntryType.Warning;
            public const System.Diagnostics.EventLogEntryType Info = System.Diagnostics.EventLogEntryType.Information;
        }

        // Property set IDs
        public const string PropSetId3    = "{00062004-0000-0000-C000-000000000046}";
        public const string PropSetId4    = "{00062002-0000-0000-C000-000000000046}";

        // Category set name for 3rd party Properties
        public const string PropSetCat = "2903020000000000C000000000000046";

        // Property set ID for the CRM namespace.
        public const string PropSetIdCrm = "{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}";

        /// <summary>
        /// Each string name is the common prefix plus a property name, and the names of the first
        /// five match CRM_CONTACT_ID through CRM_INIT exactly, so renaming one side without the
        /// other addresses a different property; Hash and RecurHash have no CRM_* counterpart.
        /// </summary>
        public const string DASL_CONTACT_ID = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/TorbeRexs.ContactID";
        public const string DASL_CALL_BACK_ID = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/TorbeRexs.CallBackID";
        public const string DASL_LAST_SYNC = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/TorbeRexs.LastSynchDate";
        public const string DASL_LAST_MODIFIED = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/TorbeRexs.LastModified";
        public const string DASL_INIT = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/TorbeRexs.Init";
        public const string DASL_SYNC_HASH = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/TorbeRexs.Hash";
        public const string DASL_RECUR_HASH = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/TorbeRexs.RecurHash";
        
        /// <summary>
        /// These tags share property IDs with PR_DISPLAY_TO, PR_DISPLAY_CC and PR_DISPLAY_BCC but
        /// end in 001F (Unicode string) rather than 001E (8-bit string).
        /// </summary>
        public const string DASL_DISPLAY_TO = "http://schemas.microsoft.com/mapi/proptag/0x0E04001F";
        public const string DASL_DISPLAY_CC = "http://schemas.microsoft.com/mapi/proptag/0x0E03001F";
        public const string DASL_DISPLAY_BCC = "http://schemas.microsoft.com/mapi/proptag/0x0E02001F";

        /// <summary>
        /// Codes 1111–1113, 1120 and 1121–1127 are all distinct.
        /// </summary>
        public const int CRM_EMAIL = 1111;
        public const int CRM_PWD   = 1112;
        public const int CRM_NEXT_SYNCH = 1113;
        public const int CRM_DELETE_CACHE = 1120;

        public const string CRM_CONTACT_ID = "TorbeRexs.ContactID";
        public const string CRM_CALL_BACK_ID = "TorbeRexs.CallBackID";
        public const string CRM_LAST_SYNCH = "TorbeRexs.LastSynchDate";
        public const string CRM_LAST_MODIFIED = "TorbeRexs.LastModified";
        public const string CRM_INIT = "TorbeRexs.Init";

        public const string CRM_LAST_UPDATE_CHECK = "TorbeRexs.LastUpdateCheck";

        public const int CRM_AUTO_SYNCH = 1121;
        public const int CRM_CONTACT_SYNCH = 1122;
        public const int CRM_CALENDAR_SYNCH = 1123;
        public const int CRM_SYNCH_INTERVAL = 1124;
        public const int CRM_CONTACT_CREATE = 1125;
        public const int CRM_CALENDAR_RECUR = 1126;
        /// <summary>
        /// Its value, 1127, differs from CRM_SYNCH_INTERVAL's 1124 despite the near-identical
        /// names, so pick the constant by value.
        /// </summary>
        public const int CRM_SYNC_INTERVAL = 1127;

        // MAPI constants
        public const int PR_Contact_EmailAddress1 = 0x8083;
        /// <summary>
        /// Values at 0x8000 and above are bare 16-bit named-property IDs with no type bits, unlike
        /// the full PR_* tags further down.
        /// </summary>
        public const int PR_Contact_EmailDisplay1 = 0x8084;
        public const int PR_Contact_EmailEntryID1 = 0x8085;

        public const int PR_Contact_EmailAddress2 = 0x8093;
        public const int PR_Contact_EmailDisplay2 = 0x8094;
        public const int PR_Contact_EmailEntryID2 = 0x8095;

        public const int PR_Contact_EmailAddress3 = 0x80A3;
        public const int PR_Contact_EmailDisplay3 = 0x80A4;

        public const int PR_Contact_EmailType1 = 0x8082;
        public const int PR_Contact_EmailType2 = 0x8092;

        public const int PR_Contact_UserField1 = 0x804F;
        public const int PR_Contact_UserField2 = 0x8050;
        public const int PR_Contact_UserField3 = 0x8051;
        public const int PR_Contact_UserField4 = 0x8052;

        public const int PR_Contact_Street = 0x8045;
        public const int PR_Contact_City = 0x8046;
        public const int PR_Contact_State = 0x8047;
        public const int PR_Contact_Zip = 0x8048;
        public const int PR_Contact_Country = 0x8049;
        public const int PR_Contact_BusAddress = 0x801B;
        public const int PR_Contact_Full_Name = 0x8005;
        /// <summary>
        /// Has the same value as PR_Contact_Full_Name, 0x8005, so the two cannot be told apart by
        /// value or both used as switch labels.
        /// </summary>
        public const int PR_Contact_FileAs = 0x8005;
        /// <summary>
        /// A string property name rather than a numeric ID like its neighbours.
        /// </summary>
        public const string PR_Contact_Categories = "Keywords";
        public const int PR_Contact_WebPage = 0x802B;

        public const int PR_Appt_Location = 0x8208;
        public const int PR_Appt_Start = 0x820d;
        public const int PR_Appt_End = 0x820e;
        public const int PR_Appt_AllDayEvent = 0x8215;
        public const int PR_Appt_Is_Recurring = 0x8223;

        public const int PR_LONGTERM_ENTRYID_FROM_TABLE = 0x66700102;
        /// <summary>
        /// Each full tag packs the property ID in the high 16 bits and the PT_* type in the low 16;
        /// for example, PR_SUBJECT 0x0037001E is ID 0x0037 with type 0x001E, PT_STRING8.
        /// </summary>
        public const int PR_ENTRY_ID = 0x0fff0102;
        public const int PR_CUSTOMER_ID = 0x3a4a001e;
        public const int PR_ICON_INDEX = 0x10800003;
        public const int PR_TRANSPORT_MESSAGE_HEADERS = 0x007D001E;      // Internet message headers
        public const int PR_MESSAGE_TO_ME = 0x0057000b;
        public const int PR_DISPLAY_TO = 0x0E04001E;
        public const int PR_DISPLAY_CC = 0x0E03001E;
        public const int PR_DISPLAY_BCC = 0x0E02001E;
        public const int PR_SUBJECT = 0x0037001E;
        public const int PR_MESSAGE_DELIVERY_TIME = 0x0E060040;
        public const int PR_SENDER_NAME = 0x0C1A001E;
        public const int PR_CLIENT_SUBMIT_TIME = 0x00390040;
        public const int PR_EMAIL = 0x39FE001E;
        /// <summary>
        /// Declared uint because 0x800F101E sets the top bit and exceeds int.MaxValue; its type
        /// part, 0x101E, equals PT_MV_STRING8.
        /// </summary>
        public const uint PR_EMS_AB_PROXY_ADDRESSES = 0x800F101E;
        public const string EmailEntrySMTP = "00000000812B1FA4BEA310199D6E00DD010F540200000110";
        public const int PR_COMPANY_NAME = 0x3A16001E;
        public const int PR_DISPLAY_NAME_PREFIX = 0x3A45001E;
        public const int PR_GIVEN_NAME = 0x3A06001E;
        public const int PR_SURNAME = 0x3A11001E;
        public const int PR_TITLE = 0x3A17001E;
        public const int PR_OFFICE_TELEPHONE_NUMBER = 0x3A08001E;
        public const int PR_HOME_TELEPHONE_NUMBER = 0x3A09001E;
        public const int PR_CELLULAR_TELEPHONE_NUMBER = 0x3A1C001E;
        public const int PR_BUSINESS_FAX_NUMBER = 0x3A24001E;

        public const int PR_BODY = 0x1000001e;
        public const int PR_LAST_MODIFICATION_TIME = 0x30080040;
        /// <summary>
        /// Type 0x0003 is PT_LONG, the integer form that the Sensitivity values take.
        /// </summary>
        public const int PR_SENSITIVITY = 0x00360003;
        public const int PR_MESSAGE_CLASS = 0x001A001E;

        // MAPI constants
        public const int PT_STRING8 = 0x001E;
        public const int PT_I2 = 0x0002;
        public const int PT_BOOLEAN = 0x000B;
        public const int PT_SYSTIME = 0x0040;
        public const int PT_MV_STRING8 = (0x101E);
        public const int PT_BINARY = 0x0102;
        /// <summary>
        /// Equal to PT_I2, 0x0002, so the two names are interchangeable.
        /// </summary>
        public const int PT_SHORT = 0x0002;
        public const int PT_LONG = 0x0003;
        public const int PT_ERROR = 0x000a;
        public const int PT_DOUBLE = 0x0005;
    }
}
