using System;
using System.Data;
using System.Diagnostics;
using System.Drawing;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using CrmSynchAddIn.Enums;
using CrmSynchAddIn.Forms;
using Microsoft.Office.Interop.Outlook;
using Redemption;
using Ionic.Zip;
using Ionic.Zlib;
using System.Security.Cryptography;
using System.Net.Mail;
using Exception = System.Exception;
using Version = System.Version;
using System.Xml;
using System.Linq;
using System.Security.Principal;


namespace CrmSynchAddIn.Utilities
{
    static class Utils
    {

        private const string Class = "Utils.";

        /// <summary>
        /// Property types ORed with named-property ids and passed to GetRowValue.
        /// </summary>
        public static class PT_TYPELIST
        {
            public const int PT_LONG = 0x0003;
            public const int PT_SYSTIME = 0x0040;
            public const int PT_TSTRING = 0x001E;
        }

        // Columns of the contacts MAPITable (OutContact.GetMapiTable)
        public const int PR_ENTRYID = Globals.PR_ENTRY_ID;
        public const int PR_DISPLAY_NAME_PREFIX = Globals.PR_DISPLAY_NAME_PREFIX;
        public const int PR_GIVEN_NAME = Globals.PR_GIVEN_NAME;
        public const int PR_SURNAME = Globals.PR_SURNAME;
        public const int PR_BUSINESS_TELEPHONE_NUMBER = Globals.PR_OFFICE_TELEPHONE_NUMBER;
        public const int PR_HOME_TELEPHONE_NUMBER = Globals.PR_HOME_TELEPHONE_NUMBER;
        public const int PR_MOBILE_TELEPHONE_NUMBER = Globals.PR_CELLULAR_TELEPHONE_NUMBER;
        public const int PR_BUSINESS_FAX_NUMBER = Globals.PR_BUSINESS_FAX_NUMBER;
        public const int PR_COMPANY_NAME = Globals.PR_COMPANY_NAME;
        public const int PR_BODY = Globals.PR_BODY;
        public const int PR_LAST_MODIFICATION_TIME = Globals.PR_LAST_MODIFICATION_TIME;
        public const int PR_SENSITIVITY = Globals.PR_SENSITIVITY;
        public const int PR_SUBJECT = Globals.PR_SUBJECT;
        public const int PR_MESSAGE_CLASS = Globals.PR_MESSAGE_CLASS;

        // DASL names of the CRM named properties on a contact
        public const string CrmContactIdFreeMapiProp = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.ContactID";
        public const string CrmLastSyncDateMapiProp = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.LastSynchDate";
        public const string CrmLastModifiedMapiProp = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.LastModified";

        /// <summary>
        /// Gets and formats info about Outlook
        /// used for verbose logging
        /// </summary>
        /// <returns></returns>
        public static string GetOutlookInfo()
        {
            var data = new StringBuilder();
            data.AppendFormat("Operating System: {0} {1} {2}", Environment.OSVersion, Is64BitOS() ? "x64" : "", Environment.NewLine);
            data.AppendFormat("Outlook Version: {0} {1} {2}", Globals.Connect.OutlookApplication.Version, (IntPtr.Size == 8 ? "x64" : ""), Environment.NewLine);
            data.AppendFormat("Connection Mode: {0}{1}", GetConnectionMode(), Environment.NewLine);
            data.AppendFormat("Connected COM Add-ins:{1}{0}{1}", GetAddIns(), Environment.NewLine);
            return data.ToString();
        }

        /// <summary>
        /// Gets the outlook connection mode
        /// </summary>
        /// <returns></returns>
        private static string GetConnectionMode()
        {
            return Globals.Connect.RDOSession.ExchangeConnectionMode.ToString();
        }

        /// <summary>
        /// Gets a list of current COMAdd-ins (that are actually connected)
        /// </summary>
        /// <returns></returns>
        private static string GetAddIns()
        {
            var data = new StringBuilder();
            foreach (Microsoft.Office.Core.COMAddIn addIn in Globals.Connect.OutlookApplication.COMAddIns)
            {
                if (addIn.Connect){
                    data.Append("\t" + addIn.Description + Environment.NewLine);
                }
            }
            return data.ToString();
        }

        /// <summary>
        /// Gets the hex string of a binary EntryId
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static string GetEntryIdFromRow(object value)
        {
            if (!(value is object[])) return string.Empty;
            return BinaryToHexString(value);
        }

        /// <summary>
        /// Converts a binary prop to hex string 
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static string BinaryToHexString(object value)
        {
            if (!(value is object[])) return string.Empty;

            var result = new StringBuilder();
            var entryId = (object[])value;

            if (entryId.Length == 0 || !(entryId[0] is byte)) return string.Empty;

            foreach (var hex in entryId)
            {
                result.AppendFormat("{0:X2}", Convert.ToByte(hex));
            }
            return result.ToString();
        }

        /// <summary>
        /// Converts a binary prop to byte[]
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static byte[] GetBinaryProp(object value)
        {
            if (!(value is object[])) return null;

            var sourceArray = (object[])value;
            var destArray = new byte[sourceArray.Length];

            for (int i = 0; i < sourceArray.Length; i++)
            {
                destArray[i] = Convert.ToByte(sourceArray[i]);
            }
            return destArray;
        }

        /// <summary>
        /// Formats a OneOff recipient string with EntryId PR_RECIPIENT_ENTRYID (0x0FFF0102)
        /// Used to convert DisplayName and SMTPAddress info of a contact into an EntryId object[]
        /// for storing in an RDOContact GenericDualPhone field
        /// </summary>
        public static string CreateResolvedEmailSMTP(string strDisplayName, string strSMTP)
        {
            string header         = "00000000812B1FA4BEA310199D6E00DD010F540200000110"; /* Constant Header - Flags */
            string displayNameHex = ToBinaryString(strDisplayName);                     /* Convert Display Name to Binary */
            string addressTypeHex = ToBinaryString("SMTP");                             /* Constant which Identifies the Value as an SMTP Address */
            string smtpAddressHex = ToBinaryString(strSMTP);                            /* Convert SMTP Email Address to Binary */
            return String.Format("{0}{1}00{2}00{3}00", header, displayNameHex, addressTypeHex, smtpAddressHex);
        }

        /// <summary>
        /// Converts the string an ascii (unicode) binary string of bytes in base 16
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        private static string ToBinaryString(string input)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < input.Length; i++)
            {
                var asciiByte = Convert.ToString(Convert.ToInt32(input[i]), 16);
                if (asciiByte.Length < 2)
                {
                    asciiByte = "0" + asciiByte;
                }
                sb.Append(asciiByte);
            }
            return sb.ToString().ToUpper();
        }

        /// <summary>
        /// Filters the rows returned by IMAPITable::QueryRows to only include certain data types
        /// </summary>
        /// <param name="rowValue"></param>
        /// <param name="propTag"></param>
        /// <returns></returns>
        public static object GetRowValue(object rowValue, int propTag)
        {
            switch (propTag & 0xFFFF)
            {

                case (int)PropTagType.PT_UNICODE:
                case (int)PropTagType.PT_STRING8:
                    return (rowValue is string ? Convert.ToString(rowValue).Trim() : "");
                case (int)PropTagType.PT_I2:
                case (int)PropTagType.PT_LONG:
                    var i2 = rowValue is Int16 ? Convert.ToInt16(rowValue) : rowValue is Int32 ? Convert.ToInt32(rowValue) : 0;
                    return i2 == 0x8004010F ? 0 : i2;
                case (int)PropTagType.PT_I8:
                    var i8 = rowValue is Int32 ? Convert.ToInt32(rowValue) : rowValue is Int64 ? Convert.ToInt64(rowValue) : 0;
                    return i8 == 0x8004010F ? 0 : i8;
                case (int)PropTagType.PT_DOUBLE:
                    return rowValue is double ? Convert.ToDouble(rowValue) : rowValue is float ? Convert.ToSingle(rowValue) : 0;
                case (int)PropTagType.PT_SYSTIME:
                    // this if statement is for dates that couldn't be converted on local server/client
                    if (rowValue is DateTime)
                    {
                        return Convert.ToDateTime(rowValue).Year > 4500 ? DateTime.MinValue : Convert.ToDateTime(rowValue);
                    }
                    return DateTime.MinValue;
                case (int)PropTagType.PT_ERROR:
                case (int)PropTagType.PT_BINARY:
                    return rowValue is object[] ? ArrayToString(rowValue) : "";
                case (int)PropTagType.PT_BOOLEAN:
                    return rowValue is bool && Convert.ToBoolean(rowValue);

            }
            return null;
        }

        /// <summary>
        /// Converts a byte array to a human readable string
        /// </summary>
        /// <param name="byteArray"></param>
        /// <returns></returns>
        private static string ArrayToString(object byteArray)
        {
            if (!(byteArray is object[])) return string.Empty;

            var result = new StringBuilder();
            var array = (object[])byteArray;

            foreach (var hex in array)
            {
                result.Append(Convert.ToByte(hex).ToString("X2"));
            }
            return result.ToString();
        }

        /// <summary>
        /// Sets the IMailItem.Sensitivity property
        /// ie: Private
        /// </summary>
        /// <param name="value"></param>
        /// <param name="entryId"></param>
        public static void SetSensitivity(int value, string entryId)
        {
            RDOMail rdoItem;
            try
            {
                rdoItem = Globals.Connect.RDOSession.GetMessageFromID(entryId);

            }
            catch
            {
                rdoItem = null;
            }

            if (rdoItem == null) return;
            if (rdoItem.Sensitivity == value) return;
            rdoItem.Sensitivity = value;
            rdoItem.Save();
        }

        /// <summary>
        /// Strips \n \r from body
        /// </summary>
        /// <param name="body"></param>
        /// <returns></returns>
        public static string CleanBody(string body)
        {
            return string.IsNullOrEmpty(body) ? string.Empty : body.Replace("\n", "").Replace("\r", "");
        }

        /// <summary>
        /// Removes non-numeric chars from string
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        public static string CleanPhone(string text)
        {
            if (string.IsNullOrEmpty(text)) return "";

            var sb = new StringBuilder();
            foreach (var c in text)
            {
                if (!char.IsDigit(c)) continue;
                sb.Append(c);
            }
            return sb.ToString();
        }

        internal static void DisposeObject(object obj)
        {
            if (obj != null && Marshal.IsComObject(obj))
                Marshal.FinalReleaseComObject(obj);
        }

        /// <summary>
        /// Shorthand MessageBox alert
        /// </summary>
        /// <param name="prompt"></param>
        /// <param name="icon"></param>
        public static void ShowAlert(string prompt, MessageBoxIcon icon)
        {
            System.Windows.Forms.MessageBox.Show(prompt, Properties.Resources.app_name, MessageBoxButtons.OK, icon);
        }

        /// <summary>
        /// Shorthand MessageBox alert with the exclamation icon
        /// </summary>
        /// <param name="prompt"></param>
        public static void ShowAlert(string prompt)
        {
            ShowAlert(prompt, MessageBoxIcon.Exclamation);
        }

        /// <summary>
        /// Tries to return 'input' as a string or
        /// empty string on fail
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        public static string CheckNullString(object input)
        {
            return input is string ? Convert.ToString(input) : string.Empty;
        }
        /// <summary>
        /// Determines the OS architecture
        /// (There are some issues when calling OSVersion and using a
        /// process flagged as x86 on an x64 client - thus the previous
        /// x86 load issue)
        /// </summary>
        /// <returns></returns>
        public static bool Is64BitOS()
        {
            string hardwareArch = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE");
            return (!string.IsNullOrEmpty(hardwareArch) && string.Compare(hardwareArch, 0, "x86", 0, 3, true) != 0);
        }

        /// <summary>
        /// Get a Redemption RDO Session COM object,
        /// and Logon it
        /// </summary>
        /// <returns></returns>
        public static RDOSession GetRdoSession()
        {
            var session = RedemptionLoader.new_RDOSession();
            session.MAPIOBJECT = Globals.Connect.OutlookSession.MAPIOBJECT;
            return session;
        }

        /// <summary>
        /// Remove duplicated copies of records that may have been created during a
        /// database failure/wipe
        /// Expects a contact/activity table with [LastModified], [EntryId], and [CallBackId] columns
        /// Deletes corresponding activity/contact item duplicates from Outlook store also
        /// </summary>
        public static void CleanDupesById(DataTable tbl, string fieldName, int id, string storeId)
        {
            var filter = string.Format("[{0}]={1}", fieldName, id);
            var dt = tbl.DefaultView;
            dt.RowFilter = filter;
            dt.Sort = "LastModified DESC";
            if (dt.Count <= 1) return;

            Logger.GetInstance().Info(Class + "CleanDupesById", "deleting {0} duplicate copies of record with {1} {2}",
                                      dt.Count - 1, fieldName, id);
            
            var rdoSession = GetRdoSession();

            for (int i = dt.Count - 1; i > 0; i--)
            {
                var entryid = Convert.ToString(dt[i]["EntryID"]);
                
                // delete 'orphaned' item from Outlook folder, if it exists
                if (!string.IsNullOrEmpty(entryid))
                {
                    // Redemption raises an error for an item that is already gone from the store:
                    // there is nothing left to delete, and the remaining rows are still cleaned.
                    try
                    {
                        switch (fieldName)
                        {
                            case "CallBackID":
                                var rdoapt = (RDOAppointmentItem) rdoSession.GetMessageFromID(entryid, storeId);
                                if (rdoapt != null)
                                {
                                    rdoapt.Delete();
                                    DisposeObject(rdoapt);
                                }
                                break;
                            case "ContactID":
                                var rdocontact = (RDOContactItem) rdoSession.GetMessageFromID(entryid, storeId);
                                if (rdocontact != null)
                                {
                                    rdocontact.Delete();
                                    DisposeObject(rdocontact);
                                }
                                break;
                        }
                    }
                    catch (COMException)
                    {
                    }
                }
                dt[i].Delete();
            }
            tbl.AcceptChanges();
        }

    
        /// <summary>
        /// Reads the latest version # from the remote AutoUpdate.xml
        /// </summary>
        /// <returns>True if update is available</returns>
        public static bool CheckForUpdates()
        {
            var doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.Load(Properties.Settings.Default.UpdateURL);
            if (string.IsNullOrEmpty(doc.OuterXml)) return false;

            var currentVersion = doc.SelectSingleNode("//currentVersion");
            if (currentVersion == null) return false;
            var version = currentVersion.InnerText;
            if (!UpdateAvailable(version)) return true;

            Logger.GetInstance().Verbose("CheckForUpdates", "found currentVersion ({0}) > local version ({1}), prompting to update",
                version, Assembly.GetExecutingAssembly().GetName().Version);
            
            var alert = "A new version of the CRM Sync tool is available.{0}Would you like to download it now?";
            var alertNode = doc.SelectSingleNode("//updateAlert");
            if (alertNode != null)
            {
                alert = alertNode.InnerText.Replace("%NewLine%","{0}");
            }
            if (MessageBox.Show(string.Format(alert, Environment.NewLine), Properties.Resources.app_name,
                MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) == DialogResult.No) return true;

            var url = "https://www.updates.example/Marketing_Collateral/CRM-Sync/CRMtool%20Sync%20for%20Outlook.exe";
            var node = doc.SelectSingleNode("//downloadURL");
            if (node != null)
            {
                Uri link;
                // Only an https address is opened, so the download cannot be swapped on the way.
                if (Uri.TryCreate(node.InnerText.Trim(), UriKind.Absolute, out link) &&
                    link.Scheme == Uri.UriSchemeHttps)
                {
                    url = link.AbsoluteUri;
                }
            }
            // Mono's shell execute does not hand a URL to the browser, so there xdg-open is started with it.
            ThreadPool.QueueUserWorkItem(state => Process.Start(Environment.OSVersion.Platform == PlatformID.Unix ? new ProcessStartInfo("xdg-open", url) : new ProcessStartInfo(url)));

            return true;
        }

        /// <summary>
        /// Return true if the currentVersion '1.0.5' is newer than our local version
        /// </summary>
        /// <param name="version"></param>
        /// <returns></returns>
        private static bool UpdateAvailable(string version)
        {
            var newVersion = version.Split(new[]{"."}, StringSplitOptions.None);
            var newMajor = Convert.ToInt32(newVersion[0]);
            var newMinor = Convert.ToInt32(newVersion[1]);
            var newBuild = Convert.ToInt32(newVersion[2]);
            var assemVersion = Assembly.GetExecutingAssembly().GetName().Version;

            if (assemVersion.Major>newMajor) return false;
            if (assemVersion.Major < newMajor) return true;
            if (assemVersion.Minor > newMinor) return false;
            if (assemVersion.Minor < newMinor) return true;
            if (assemVersion.Build < newBuild) return true;
            return false;
        }

        /// <summary>
        /// Takes App.Config scheduler.UserInterval value
        /// and converts it to an AutoSyncSettings.Selected 0-indexed value
        /// </summary>
        /// <param name="interval"></param>
        /// <returns></returns>
        public static int GetIndexFromAutoSyncInterval(int interval)
        {
            switch (interval)
            {
                case (int)Globals.Interval.Hourly:
                case (int)Globals.Interval.Daily:
                case (int)Globals.Interval.Weekly:
                case (int)Globals.Interval.Monthly:
                    return interval+3;
                case (int)Globals.Interval.FiveMin:
                    return 0;
                case (int)Globals.Interval.FifteenMin:
                    return 1;
                case (int)Globals.Interval.ThirtyMin:
                    return 2;
                default:
                    return 3;
            }
        }

        /// <summary>
        /// Takes a selected AutoSyncSettings dropdown item
        /// ie: '5 mins', 'hour', 'month'
        /// and converts it into an 'Interval' int (which can be saved in a config file)
        /// </summary>
        /// <param name="selectedItem"></param>
        /// <returns></returns>
        public static int GetAutoSyncInterval(object selectedItem)
        {
            switch (Convert.ToString(selectedItem))
            {
                case "5 mins":
                    return (int)Globals.Interval.FiveMin;
                case "15 mins":
                    return (int)Globals.Interval.FifteenMin;
                case "30 mins":
                    return (int)Globals.Interval.ThirtyMin;
                case "hour":
                    return (int)Globals.Interval.Hourly;
                case "day":
                    return (int)Globals.Interval.Daily;
                case "week":
                    return (int)Globals.Interval.Weekly;
                case "month":
                    return (int)Globals.Interval.Monthly;
                default:
                    return (int)Globals.Interval.Hourly;
            }
        }


    }
}
