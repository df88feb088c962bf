/*
 * Turns Outlook calendar items into CallBackEvent records and reads and writes the named item
 * properties that link an item to its server record. The items can come through the Outlook object
 * model or through Redemption RDO objects. ToEvent copies the basic fields. For recurring items it
 * calls LoadRecurrence, which copies the pattern and, unless noMap is set, builds an occurrence
 * map and an exception map covering about one year from today. The maps are built with
 * FindFirstDate, GetNextDate, FindExceptionIndex, GetExceptions and GetOccurrences. SyncHash and
 * RecurHash reduce an event to Base64 SHA-256 digests, and the StoredHash, SetStoredHash,
 * RecurHash and SetRecurHash item accessors persist such strings. Most property accessors come in
 * Outlook and RDO pairs, and COM objects fetched along the way are released through
 * Utils.DisposeObject.
 */
using CrmSynchAddIn.com.ralvonex.outlook;
using Microsoft.Office.Interop.Outlook;
using Redemption;
using Appointment = Microsoft.Office.Interop.Outlook.AppointmentItem;
using Exception = System.Exception;
using Exceptions = Microsoft.Office.Interop.Outlook.Exceptions;
using Attribute = System.Attribute;
using String = System.String;
using Convert = System.Convert;
using Math = System.Math;
using Byte = System.Byte;
using System.Security.Cryptography;
using Object = System.Object;
using DateTime = System.DateTime;
using DateTimeKind = System.DateTimeKind;
using Type = System.Type;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Attachment = Microsoft.Office.Interop.Outlook.Attachment;

namespace CrmSynchAddIn.Utilities
{
    /// <summary>
    /// All named properties below share one long namespace prefix, and values on an item are found
    /// by the full string. Renaming any part of a key therefore leaves values already written under
    /// the old key unread.
    /// </summary>
    internal static class ExtensionMethods
    {
        /// <summary>
        /// Builds one string from the event fields that shape its calendar entry and hashes it, so
        /// a change in any of those fields changes the digest. All-day events contribute day,
        /// month, year and duration in place of start and end, so moving only the clock time of an
        /// all-day event leaves the hash unchanged. Bools append as True or False and DateTimes use
        /// the current culture's default format, so the same event can hash differently under
        /// another culture.
        /// </summary>
        public static string SyncHash(this CallBackEvent @event)
        {
            StringBuilder buf = new StringBuilder();
            buf.Append(@event.EventName);
            buf.Append(@event.EventLocation);
            buf.Append(@event.IsAllDay);
            if(@event.IsAllDay == 0)
            {
                buf.Append(@event.CallBackStart);
                buf.Append(@event.CallBackEnd);
            }
            else
            {
                buf.Append(@event.AllDayStartDay);
                buf.Append(@event.AllDayStartMonth);
                buf.Append(@event.AllDayStartYear);
                buf.Append(@event.AllDayDuration);
            }
            // The description enters the hash only after Utils.CleanBody, so differences removed
            // by that call do not change the digest.
            buf.Append(Utils.CleanBody(@event.EventDescription));
            buf.Append(@event.IsRecurring);
            if (@event.IsRecurring)
            {
                buf.Append(@event.RecurrenceType);
                // Each listed recurrence type adds only the fields that define it. A type not
                // listed adds just its type number, and MonthOfYear is never included in the hash.
                switch (@event.RecurrenceType)
                {
                    case (int)OlRecurrenceType.olRecursDaily: // daily
                        buf.Append(@event.Interval);
                        break;
                    case (int)OlRecurrenceType.olRecursWeekly: // weekly
                        buf.Append(@event.Interval);
                        buf.Append(@event.DayOfWeekMask);
                        break;
                    case (int)OlRecurrenceType.olRecursMonthly: // monthly
                        buf.Append(@event.DayOfMonth);
                        buf.Append(@event.Interval);
                        break;
                    case (int)OlRecurrenceType.olRecursMonthNth: // nth weekday of every X months
                        buf.Append(@event.Instance);
                        buf.Append(@event.DayOfWeekMask);
                        break;
                    case (int)OlRecurrenceType.olRecursYearly: // yearly
                        buf.Append(@event.Interval);
                        buf.Append(@event.DayOfMonth);
                        break;
                }
                buf.Append(@event.PatternStartDate);
                buf.Append(@event.NoEndDate);
                // Occurrences and PatternEndDate only count for patterns that have an end, so an
                // open-ended series hashes the same whatever those two fields hold.
                if(!@event.NoEndDate)
                {
                    buf.Append(@event.Occurrences);
                    buf.Append(@event.PatternEndDate);
                }
            }
            return ComputeHash(buf.ToString());
            
        }

        /// <summary>
        /// Digest of the occurrence map followed by the exception map, so it changes when either
        /// map changes. LoadRecurrence fills both maps only when noMap is false.
        /// </summary>
        public static string RecurHash(this CallBackEvent @event)
        {
            return ComputeHash(@event.OccurrenceMap + @event.ExceptionMap); 
        }

        public static void FromEvent(this CallBackEvent @event, ref Appointment appt)
        {
        }

        /// <summary>
        /// Returns null for private items, and for recurring items that have no server id and
        /// produce two empty maps; otherwise it returns a filled event. Start and End keep their
        /// clock values but are marked Local, while LastUpdated is converted to UTC. CallBackID and
        /// LastSynchDate come from the item's stored named properties and are 0 and MinValue when
        /// absent.
        /// </summary>
        public static CallBackEvent ToEvent(this Appointment appt, bool noMap = false)
        {
            if (appt.Sensitivity == OlSensitivity.olPrivate) return null;

            CallBackEvent cb = new CallBackEvent()
            {
                SynchID = appt.EntryID,
                EventName = appt.Subject,
                EventDescription = appt.Body,
                EventLocation = appt.Location,
                CallBackStart = DateTime.SpecifyKind(appt.Start, DateTimeKind.Local),
                CallBackEnd = DateTime.SpecifyKind(appt.End, DateTimeKind.Local),
                LastUpdated = appt.LastModificationTime.ToUniversalTime(),
                CallBackID = appt.CallBackId(),
                LastSynchDate = appt.LastUpdated()
            };

            // The duration is a whole number of days, truncated by the int cast: an all-day item
            // running from midnight to midnight two days later gives 2.
            if (appt.AllDayEvent)
            {
                cb.IsAllDay = 1;
                cb.AllDayStartDay = appt.Start.Day;
                cb.AllDayStartMonth = appt.Start.Month;
                cb.AllDayStartYear = appt.Start.Year;
                cb.AllDayDuration = (int)(appt.End - appt.Start).TotalDays;
            }

            // The three recipient strings are merged into one semicolon-separated list, with names
            // in "Last, First" form turned into "First Last".
            cb.AttendeeList = GetAttendeeList(appt.ToRecips(), appt.CcRecips(), appt.BccRecips());
            cb.IsRecurring  = appt.IsRecurring;
            
            // we can't assign maps until we know everything is coming over
            if (cb.IsRecurring)
            {
                // A recurring item with CallBackID 0 and two empty maps is treated as having
                // nothing to send and yields null. With noMap set the maps are not consulted, so
                // the event is returned.
                cb.LoadRecurrence(appt, noMap);

                // don't send up bogus events
                if (cb.CallBackID == 0 && !noMap && cb.OccurrenceMap.Length + cb.ExceptionMap.Length == 0)
                    return null;
                
            }
            return cb;
        }

        /// <summary>
        /// Same conversion as the Outlook overload but read from an RDO item; an item whose
        /// Sensitivity equals 1 is not converted, and null is returned.
        /// </summary>
        public static CallBackEvent ToEvent(this RDOAppointmentItem appt, bool noMap = false)
        {
            if (appt.Sensitivity == 1) return null;

            CallBackEvent cb = new CallBackEvent()
            {
                SynchID = appt.EntryID,
                EventName = appt.Subject,
                EventDescription = appt.Body,
                EventLocation = appt.Location,
                CallBackStart = DateTime.SpecifyKind(appt.Start, DateTimeKind.Local),
                CallBackEnd = DateTime.SpecifyKind(appt.End, DateTimeKind.Local),
                LastUpdated = appt.LastModificationTime.ToUniversalTime(),
                CallBackID = appt.CallBackId(),
                LastSynchDate = appt.LastUpdated()
            };

            if (appt.AllDayEvent)
            {
                // Start is read once for its three date parts, while the duration below reads
                // Start and End again from the item.
                DateTime start = appt.Start;
                cb.IsAllDay = 1;
                cb.AllDayStartDay = start.Day;
                cb.AllDayStartMonth = start.Month;
                cb.AllDayStartYear = start.Year;
                cb.AllDayDuration = (int)(appt.End - appt.Start).TotalDays;
            }

            cb.AttendeeList = GetAttendeeList(appt.ToRecips(), appt.CcRecips(), appt.BccRecips());
            cb.IsRecurring = appt.IsRecurring;

            // we can't assign maps until we know everything is coming over
            if (cb.IsRecurring)
            {
                cb.LoadRecurrence(appt, noMap);

                // don't send up bogus events
                if (cb.CallBackID == 0 && !noMap && cb.OccurrenceMap.Length + cb.ExceptionMap.Length == 0)
                    return null;
            }
            return cb;
        }


        /// <summary>
        /// Reads the stored server id through the PropertyAccessor. Any failure, whether the read
        /// fails or the value does not convert to Int32, yields 0. ToEvent tests for that value
        /// before dropping recurring items with empty maps.
        /// </summary>
        public static int CallBackId(this Appointment appt)
        {
            PropertyAccessor pa = appt.PropertyAccessor;

            try
            {
                return Convert.ToInt32(pa.GetProperty("http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.CallBackID"));
            }
            catch
            {
                return 0;
            }
        }

        /// <summary>
        /// A missing field gives 0. Unlike the Outlook overload, a value that Convert.ToInt32
        /// rejects throws to the caller.
        /// </summary>
        public static int CallBackId(this RDOAppointmentItem item)
        {
            Object val = item.Fields["http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.CallBackID"];
            return val != null ? Convert.ToInt32(val) : 0;
        }

        /// <summary>
        /// Writes the id and stamps LastModified with the current UTC time in a single
        /// SetProperties call. Nothing here calls Save on the item.
        /// </summary>
        public static void SetCallbackId(this Appointment appt, int id)
        {
            var pa = appt.PropertyAccessor;
            pa.SetProperties(
                new[]
                    {
                        "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.CallBackID",
                        "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.LastModified"
                    },
                new Object[] { id, DateTime.UtcNow });
        }

        /// <summary>
        /// Same two values written one at a time through the RDO Fields collection; nothing here
        /// saves the item.
        /// </summary>
        public static void SetCallbackId(this RDOAppointmentItem appt, int id)
        {
            appt.Fields["http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.CallBackID"] = id;
            appt.Fields["http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.LastModified"] = DateTime.UtcNow;
        }

        /// <summary>
        /// Reads the last-synch timestamp. A failed read or a year above 4500 both give
        /// DateTime.MinValue, so callers see one value for both cases.
        /// </summary>
        public static DateTime LastUpdated(this Appointment appt)
        {
            PropertyAccessor pa = appt.PropertyAccessor;
            try
            {
                DateTime val = Convert.ToDateTime(pa.GetProperty("http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.LastSynchDate"));
                return val.Year > 4500 ? DateTime.MinValue : val;
            }
            catch
            {
                return DateTime.MinValue;
            }
        }

        /// <summary>
        /// Same year mapping as the Outlook overload. A null field gives MinValue, while a value
        /// Convert.ToDateTime rejects throws to the caller.
        /// </summary>
        public static DateTime LastUpdated(this RDOAppointmentItem appt)
        {
            Object ob = appt.Fields["http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.LastSynchDate"];
            DateTime val = ob != null ? Convert.ToDateTime(ob) : DateTime.MinValue;
            return val.Year > 4500 ? DateTime.MinValue : val;
        }

        /// <summary>
        /// Stores the given time as the last-synch timestamp and stamps LastModified with the
        /// current UTC time, both in one SetProperties call.
        /// </summary>
        public static void SetLastUpdated(this Appointment appt, DateTime lastUpdated)
        {
            var pa = appt.PropertyAccessor;
            pa.SetProperties(
                new[]
                    {
                        "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.LastSynchDate",
                        "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.LastModified"
                    },
                new Object[] {lastUpdated, DateTime.UtcNow});
        }

        public static void SetLastUpdated(this RDOAppointmentItem appt, DateTime lastUpdated)
        {
            appt.Fields["http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.LastSynchDate"] = lastUpdated;
            appt.Fields["http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.LastModified"] = DateTime.UtcNow;
        }

        /// <summary>
        /// Returns the digest written by SetStoredHash, or an empty string when the read fails. An
        /// empty result can never equal a SyncHash value, which is always 44 Base64 characters.
        /// </summary>
        public static String StoredHash(this Appointment appt)
        {
            PropertyAccessor pa = appt.PropertyAccessor;
            try
            {
                return Convert.ToString(pa.GetProperty("http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.Hash"));
            }
            catch
            {
                return String.Empty;
            }
        }

        /// <summary>
        /// A missing field gives an empty string, the same result as a failed read in the Outlook
        /// overload.
        /// </summary>
        public static String StoredHash(this RDOAppointmentItem appt)
        {
            Object r = appt.Fields["http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.Hash"];
            return r != null ? Convert.ToString(r) : String.Empty;
        }

        /// <summary>
        /// Only the hash is written here; unlike SetCallbackId and SetLastUpdated, LastModified is
        /// not stamped.
        /// </summary>
        public static void SetStoredHash(this Appointment appt, String hash)
        {
            PropertyAccessor pa = appt.PropertyAccessor;
            pa.SetProperty("http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.Hash", hash);
        }

        public static void SetStoredHash(this RDOAppointmentItem appt, String hash)
        {
            appt.Fields["http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.Hash"] = hash;
        }

        /// <summary>
        /// Only reads what SetRecurHash stored on the item, empty if nothing was stored. It
        /// computes nothing, unlike the CallBackEvent method of the same name.
        /// </summary>
        public static String RecurHash(this RDOAppointmentItem appt)
        {
            Object val = appt.Fields["http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.RecurHash"];
            return val != null ? Convert.ToString(val) : String.Empty;
        }

        public static void SetRecurHash(this RDOAppointmentItem appt, String hash)
        {
            appt.Fields["http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.RecurHash"] = hash;
        }

        /// <summary>
        /// Reads the LastModified stamp that the setters in this class write with DateTime.UtcNow.
        /// A failed read or a year above 4500 gives MinValue.
        /// </summary>
        public static DateTime LastModifiedServer(this Appointment appt)
        {
            PropertyAccessor pa = appt.PropertyAccessor;
            try
            {
                DateTime val = Convert.ToDateTime(pa.GetProperty("http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.LastModified"));
                return val.Year > 4500 ? DateTime.MinValue : val;
            }
            catch
            {
                return DateTime.MinValue;
            }
        }
       
        /// <summary>
        /// Returns the stored LastModified value without the year check that LastUpdatedLM applies
        /// to the same field; a null field gives MinValue.
        /// </summary>
        public static DateTime LastModifiedServer(this RDOAppointmentItem appt)
        {
            Object ob = appt.Fields["http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.LastModified"];
            return (ob != null) ? Convert.ToDateTime(ob) : DateTime.MinValue;
        }

        /// <summary>
        /// Reads the same LastModified field as LastModifiedServer and maps years above 4500 to
        /// MinValue.
        /// </summary>
        public static DateTime LastUpdatedLM(this RDOAppointmentItem appt)
        {
            Object ob = appt.Fields["http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.LastModified"];
            DateTime val = ob != null ? Convert.ToDateTime(ob) : DateTime.MinValue;
            return val.Year > 4500 ? DateTime.MinValue : val;
        }
        
        /// <summary>
        /// Reads the recipient string stored under this MAPI property tag. A failed read gives an
        /// empty string, and GetAttendeeList later removes the empty slot it leaves.
        /// </summary>
        public static String ToRecips(this Appointment appt)
        {
            PropertyAccessor pa = appt.PropertyAccessor;
            try
            {
                return Convert.ToString(pa.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x0E04001F"));
            }
            catch
            {
                return string.Empty;
            }
        }
        
        public static String ToRecips(this RDOAppointmentItem appt)
        {
            Object r = appt.Fields["http://schemas.microsoft.com/mapi/proptag/0x0E04001F"];
            return r != null ? Convert.ToString(r) : String.Empty;
        }
        

        /// <summary>
        /// Same read as ToRecips for the next recipient tag, with an empty string on failure.
        /// </summary>
        public static String CcRecips(this Appointment appt)
        {
            var pa = appt.PropertyAccessor;
            try
            {
                return Convert.ToString(pa.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x0E03001F"));
            }
            catch
            {
                return string.Empty;
            }
        }
        

        public static String CcRecips(this RDOAppointmentItem appt)
        {
            Object r = appt.Fields["http://schemas.microsoft.com/mapi/proptag/0x0E03001F"];
            return r != null ? Convert.ToString(r) : String.Empty;
        }
        

        /// <summary>
        /// Same read for the third recipient tag; these three strings are the only recipient input
        /// GetAttendeeList receives.
        /// </summary>
        public static String BccRecips(this Appointment appt)
        {
            var pa = appt.PropertyAccessor;
            try
            {
                return Convert.ToString(pa.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x0E02001F"));
            }
            catch
            {
                return string.Empty;
            }
        }
        

        public static String BccRecips(this RDOAppointmentItem appt)
        {
            Object r = appt.Fields["http://schemas.microsoft.com/mapi/proptag/0x0E02001F"];
            return r != null ? Convert.ToString(r) : String.Empty;
        }

        /// <summary>
        /// Works only on a recurrence master; for any other item it logs a warning and leaves the
        /// event untouched. The exception map is searched over today through one year ahead. The
        /// occurrence map starts at the later of today and the pattern start, at the series clock
        /// time. Occurrences is not set by this overload. An error is logged and leaves the later
        /// fields unset, and every COM object taken is released in finally.
        /// </summary>
        public static void LoadRecurrence(this CallBackEvent @event, Appointment appt, bool noMap)
        {
            if (appt == null || appt.RecurrenceState != OlRecurrenceState.olApptMaster)
            {
                Logger.GetInstance().Warning("LoadRecurrence", 
                    "failed to retrieve recurrence master for " + @event.EventName);
                return;
            }

            // All four references start null, so finally releases only the objects actually
            // obtained before any failure.
            RecurrencePattern pattern = null;
            Exceptions exceptions = null;
            RDOAppointmentItem rdoAppt = null;
            RDORecurrencePattern rdoPattern = null;
            try
            {
                pattern = appt.GetRecurrencePattern();
                exceptions = pattern.Exceptions;

                // The window starts at today's midnight and ends at midnight one year later.
                DateTime firstDate = DateTime.Today;
                DateTime lastDate = firstDate.AddYears(1);

                // Computed before firstDate is moved to the series clock time, so exceptions are
                // searched from today's midnight.
                string exMap = noMap ? "" : GetExceptions(exceptions, appt.Subject, firstDate, lastDate);

                // The RDO pattern is used only for its StartTime. Its hour and minute are added to
                // the first day so that the daily lookups in GetOccurrences ask for the series
                // time.
                Redemption.RDOSession rdoSession = Utils.GetRdoSession();
                rdoAppt = (RDOAppointmentItem)rdoSession.GetRDOObjectFromOutlookObject(appt);
                rdoPattern = rdoAppt.GetRecurrencePattern();

                DateTime occurTime = rdoPattern.StartTime;

                // If the series began before today, the window starts today at the series time. A
                // series starting next week at 14:30 makes the window start that day at 14:30.
                if(pattern.PatternStartDate < firstDate)
                {
                    firstDate = firstDate.AddHours(occurTime.Hour).AddMinutes(occurTime.Minute);
                }
                else
                {
                    firstDate = pattern.PatternStartDate.AddHours(occurTime.Hour).AddMinutes(occurTime.Minute);
                }

                // An end date earlier than the one-year limit shortens the window; open-ended
                // series keep the full year.
                if (!pattern.NoEndDate && pattern.PatternEndDate < lastDate)
                {
                    lastDate = pattern.PatternEndDate;
                }

                string occurMap = noMap ? "" : GetOccurrences(pattern, firstDate, lastDate);

                @event.RecurrenceType = (int)pattern.RecurrenceType;
                @event.Instance = pattern.Instance;
                @event.Interval = pattern.Interval;
                @event.DayOfMonth = pattern.DayOfMonth;
                @event.DayOfWeekMask = (int)pattern.DayOfWeekMask;
                @event.MonthOfYear = pattern.MonthOfYear;

                @event.PatternStartDate = DateTime.SpecifyKind(pattern.PatternStartDate, DateTimeKind.Local);
                @event.PatternEndDate = DateTime.SpecifyKind(pattern.PatternEndDate, DateTimeKind.Local);
                @event.NoEndDate = pattern.NoEndDate;

                // With noMap the pattern fields are set, but both maps keep whatever the event
                // already held.
                if (noMap) return;
                
                @event.ExceptionMap = exMap;
                @event.OccurrenceMap = occurMap;
            }
            catch (Exception ex)
            {
                Logger.GetInstance().Error("LoadRecurrence", "exception for {0}: {1}", @event.EventName, ex);
            }
            finally
            {
                if (pattern != null) Utils.DisposeObject(pattern);
                if (exceptions != null) Utils.DisposeObject(exceptions);
                if (rdoAppt != null ) Utils.DisposeObject(rdoAppt);
                if (rdoPattern != null) Utils.DisposeObject(rdoPattern);
            }
        }

        /// <summary>
        /// Same job as the Outlook overload, done entirely through Redemption. The window starts at
        /// the first generated date on or after today (FindFirstDate). It runs one year, or to the
        /// pattern end if that comes sooner, and is then extended to 23:59 of its last day. Both
        /// maps are built over that one window. Errors are logged, and the pattern and its
        /// exceptions are released in finally.
        /// </summary>
        public static void LoadRecurrence(this CallBackEvent @event, RDOAppointmentItem appt, bool noMap)
        {
            if (appt == null || appt.RecurrenceState != rdoRecurrenceState.rdoApptMaster)
            {
                Logger.GetInstance().Warning("LoadRecurrence",
                        "failed to retrieve recurrence master for " + @event.EventName);
                return;
            }

            RDORecurrencePattern rdoPattern = null;
            RDOExceptions rdoExceptions = null;
            try
            {
                rdoPattern = appt.GetRecurrencePattern();
                rdoExceptions = rdoPattern.Exceptions;

                DateTime firstDate = FindFirstDate(rdoPattern);
                DateTime lastDate = firstDate.AddYears(1);

                if (!rdoPattern.NoEndDate && rdoPattern.PatternEndDate < lastDate)
                {
                    lastDate = rdoPattern.PatternEndDate;
                }

                @event.RecurrenceType = (int)rdoPattern.RecurrenceType;
                @event.Instance = rdoPattern.Instance;
                @event.Interval = rdoPattern.Interval;
                @event.DayOfMonth = rdoPattern.DayOfMonth;
                @event.DayOfWeekMask = rdoPattern.DayOfWeekMask;
                @event.MonthOfYear = rdoPattern.MonthOfYear;

                @event.PatternStartDate = DateTime.SpecifyKind(rdoPattern.PatternStartDate, DateTimeKind.Local);
                @event.PatternEndDate = DateTime.SpecifyKind(rdoPattern.PatternEndDate, DateTimeKind.Local);
                @event.NoEndDate = rdoPattern.NoEndDate;
                // Occurrences is copied only for patterns that end after a count. Otherwise the
                // event keeps its previous value, which SyncHash still includes whenever NoEndDate
                // is false.
                if (rdoPattern.PatternEndKind == rdoRecurrenceEndKind.rdoOccurrences)
                    @event.Occurrences = rdoPattern.Occurrences;

                // since we only want to look 1 year in the future
                // the time element will force us to examine 378 possible dates. By
                // forcing it to the end of the day, we reduce that to 366
                // (also, days are our granularity here)
                lastDate = lastDate.Date.AddHours(23).AddMinutes(59);

                // we only want to send up the quantities we need to be able to reconstruct what we see in outlook.
                if (noMap) return;

                // Both maps use the adjusted window here, unlike the Outlook overload, where the
                // exception map uses today's midnight.
                string exceptMap = GetExceptions(rdoExceptions, appt.Subject, firstDate, lastDate);
                string occurMap = GetOccurrences(rdoPattern, firstDate, lastDate);

                @event.ExceptionMap = exceptMap;
                @event.OccurrenceMap = occurMap;
            }
            catch (Exception ex)
            {
                Logger.GetInstance().Error("LoadRecurrence", "exception for {0}: {1}", @event.EventName, ex);
            }
            finally
            {
                if (rdoPattern != null) Utils.DisposeObject(rdoPattern);
                if (rdoExceptions != null) Utils.DisposeObject(rdoExceptions);
            }
        }

        /// <summary>
        /// Returns the pattern start if it falls today or later. Otherwise it steps through
        /// GetNextDate from the start until reaching a date on or after today, keeping the start's
        /// clock time. Example: a daily series with no weekday mask and Interval 3 that began 10
        /// days ago steps to 7, 4 and 1 days ago, then 2 days ahead, which is returned. The cost is
        /// one step per generated date since the series began.
        /// </summary>
        private static DateTime FindFirstDate(RDORecurrencePattern pattern)
        { 
            DateTime firstDate = pattern.PatternStartDate;
            if (firstDate.Date >= DateTime.Today.Date) return firstDate;

            DateTime lastDate = GetNextDate(pattern, firstDate);
            while (lastDate.Date < DateTime.Today.Date)
            {
                lastDate = GetNextDate(pattern, lastDate);
            }
            return lastDate;
        }

        /// <summary>
        /// Starting at the position from FindExceptionIndex, each non-deleted exception adds one
        /// entry of five fields separated by "|". The fields are the original date and the new
        /// start in UTC ("s" format plus a literal ".000Z"), then duration, subject and location.
        /// Entries are joined with "[]". A position of 0 or -1 gives an empty map. An error is
        /// logged, and whatever was gathered up to it is returned.
        /// </summary>
        private static String GetExceptions(Exceptions exceptions, String subject, DateTime firstDate, DateTime lastDate)
        {
            Microsoft.Office.Interop.Outlook.Exception ex = null;
            Appointment appt = null;

            StringBuilder exceptMap = new StringBuilder();
            try
            {
                if (exceptions == null || exceptions.Count.Equals(0))
                {
                    return "";
                }

                var index = FindExceptionIndex(exceptions, subject, firstDate, lastDate);

                switch (index)
                {
                    case -1:
                        return "";
                    case 0:
                        return "";

                    default:
                        bool hasData = false;
                        for (var i = index; i <= exceptions.Count; i++)
                        {
                            // The previous pass's exception and appointment are released before
                            // the next fetch, so at most one of each is held at a time.
                            if (ex != null)
                            {
                                Utils.DisposeObject(ex);
                                ex = null;
                            }
                            
                            if (appt != null)
                            {
                                Utils.DisposeObject(appt);
                                appt = null;
                            }

                            // A position whose fetch fails is skipped rather than ending the scan.
                            try
                            {
                                ex = exceptions[i];
                            }
                            catch
                            {
                                ex = null;
                            }

                            if (ex == null) continue;

                            if (ex.Deleted) continue;
                            
                            appt = ex.AppointmentItem;
                            
                            // Exceptions are examined in collection order, and the first one
                            // starting past lastDate ends the scan; later ones are not examined.
                            if (appt.Start > lastDate) break;

                            DateTime originalDate = ex.OriginalDate.ToUniversalTime();

                            if (hasData) exceptMap.Append("[]");
                            exceptMap.Append(originalDate.ToString("s") + ".000Z|"  +
                                             appt.Start.ToUniversalTime().ToString("s") + ".000Z|"     +
                                             appt.Duration      +      "|" +   appt.Subject           +   "|" +
                                             appt.Location);
                            hasData = true;
                        }
                        break;
                }
            }
            catch (Exception ex2)
            {
                Logger.GetInstance().Error("GetExceptions", "exception for {0}:{1}", subject, ex2);
            }
            finally
            {
                if (ex != null)
                {
                    Utils.DisposeObject(ex);
                }
                if (appt != null)
                {
                    Utils.DisposeObject(appt);
                }
            }
            return exceptMap.ToString();
        }
        /// <summary>
        /// RDO form of the exception map with a shorter entry: only the exception's start and end
        /// in UTC, separated by "|". Its entries therefore differ in shape from those of the
        /// Outlook overload. Entries are collected in a list and joined with "[]", and an error is
        /// logged and returns the entries gathered so far.
        /// </summary>
        private static String GetExceptions(RDOExceptions exceptions, String subject, DateTime firstDate, DateTime lastDate)
        {
            RDOException ex = null;
            RDOAppointmentItem appt = null;
            List<string> exceptMaps = new List<string>();

            try
            {
                if (exceptions == null || exceptions.Count == 0)
                {
                    return "";
                }

                var index = FindExceptionIndex(exceptions, subject, firstDate, lastDate);

                switch (index)
                {
                    case -1:
                        return "";
                    case 0:
                        return "";

                    default:
                        for (var i = index; i <= exceptions.Count; i++)
                        {
                            if (ex != null)
                            {
                                Utils.DisposeObject(ex);
                                ex = null;
                            }

                            try
                            {
                                ex = exceptions.Item(i);
                            }
                            catch
                            {
                                ex = null;
                            }
                            if (ex == null) continue;

                            if (ex.Deleted) continue;

                            DateTime start = ex.StartDateTime;
                            if (start > lastDate) break;

                            DateTime end = ex.EndDateTime;

                            exceptMaps.Add(start.ToUniversalTime().ToString("s") + ".000Z|" +
                                             end.ToUniversalTime().ToString("s") + ".000Z");
                        }
                        break;
                }
            }
            catch (Exception ex2)
            {
                Logger.GetInstance().Error("GetExceptions", "exception for {0}:{1}", subject, ex2);
            }
            finally
            {
                if (ex != null)
                {
                    Utils.DisposeObject(ex);
                }
            }
            return exceptMaps.Count > 0 ? string.Join("[]", exceptMaps.ToArray()) : string.Empty;
        }

        /// <summary>
        /// Finds the 1-based position from which GetExceptions scans. It returns 0 for an empty
        /// collection or any error. It returns -1 when the first exception lies entirely after
        /// lastDate, or when the last one has an OriginalDate before firstDate and is deleted or
        /// ends before firstDate. Otherwise it returns the result of a binary search on
        /// OriginalDate.
        /// </summary>
        private static Int32 FindExceptionIndex(Exceptions exceptions, String subject, DateTime firstDate, DateTime lastDate)
        {
            if (exceptions == null || exceptions.Count.Equals(0))
            {
                return 0;
            }
            Microsoft.Office.Interop.Outlook.Exception ex = null;
            int left = 1;
            int right = exceptions.Count;
            try
            {
                ex = exceptions[1];

                // our first step is to see if all the exceptions are behind us or all in front of us
                // in both those cases we should just return -1
                if (ex.OriginalDate > lastDate)
                {
                    Appointment appt = ex.AppointmentItem;
                    if (appt.Start > lastDate)
                    {
                        return -1;
                    }
                }

                ex = exceptions[right];
                if (ex.OriginalDate < firstDate)
                {
                    if (ex.Deleted) return -1;
                    Appointment appt = ex.AppointmentItem;
                    if (appt.End < firstDate)
                    {
                        return -1;
                    }
                }

                // Example with five exceptions, the first three before firstDate: mid 3 moves left
                // to 4, mid 4 moves right to 3, and the loop ends at left 4, so 3 is returned.
                // With only the first two before firstDate it ends at left 2 and returns 1. A
                // failed fetch ends the search with the current left.
                while (left < right)
                {
                    var mid = left + (right - left) / 2;
                    try
                    {
                        ex = exceptions[mid];
                    }
                    catch
                    {
                        ex = null;
                    }
                    if (ex == null) break;
                    if (ex.OriginalDate < firstDate)
                        left = mid + 1;
                    else
                        right = mid - 1;
                }

                // A left of 1 stays 1 because positions start at 1; any other left steps back one
                // place, so the scan begins just before the first later exception.
                return left.Equals(1) ? 1 : left - 1;
            }
            catch (Exception ex2)
            {
                Logger.GetInstance().Error("FindExceptionIndex", "exception for {0}: {1}", subject, ex2.Message);
            }
            finally
            {
                Utils.DisposeObject(ex);
            }
            return 0;
        }
        /// <summary>
        /// Same search over RDO exceptions, using StartDateTime and EndDateTime in place of the
        /// appointment's Start and End, with positions counted from 1 as in the Outlook overload.
        /// </summary>
        private static Int32 FindExceptionIndex(RDOExceptions exceptions, String subject, DateTime firstDate, DateTime lastDate)
        {
            if (exceptions == null || exceptions.Count == 0)
            {
                return 0;
            }
            RDOException ex = null;
            int left = 1;
            int right = exceptions.Count;
            try
            {
                ex = exceptions.Item(1);

                // our first step is to see if all the exceptions are behind us or all in front of us
                // in both those cases we should just return -1
                if (ex.OriginalDate > lastDate)
                {
                    if (ex.StartDateTime > lastDate)
                    {
                        return -1;
                    }
                }

                ex = exceptions.Item(right);
                if (ex.OriginalDate < firstDate)
                {
                    if (ex.Deleted) return -1;
                    if (ex.EndDateTime < firstDate)
                    {
                        return -1;
                    }
                }

                while (left < right)
                {
                    var mid = left + (right - left) / 2;
                    try
                    {
                        ex = exceptions.Item(mid);
                    }
                    catch
                    {
                        ex = null;
                    }
                    if (ex == null) break;
                    if (ex.OriginalDate < firstDate)
                        left = mid + 1;
                    else
                        right = mid - 1;
                }

                return left.Equals(1) ? 1 : left - 1;
            }
            catch (Exception ex2)
            {
                Logger.GetInstance().Error("FindExceptionIndex", "exception for {0}: {1}", subject, ex2.Message);
            }
            finally
            {
                Utils.DisposeObject(ex);
            }
            return 0;
        }

        /// <summary>
        /// Tries each day from firstDate's day onward, at firstDate's clock time. Days where the
        /// pattern yields a plain occurrence are added, and exceptions and failed lookups are left
        /// out. iterationCount is the day span rounded by Convert.ToInt32, and the loop runs once
        /// more than that. Example: firstDate today at 09:00 and lastDate midnight 365 days ahead
        /// gives 366 tries, the last at 09:00 on lastDate's day.
        /// </summary>
        private static String GetOccurrences(RecurrencePattern pattern, DateTime firstDate, DateTime lastDate)
        {
            Appointment occurrence = null;
            
            StringBuilder occurMap = new StringBuilder();

            try
            {
                // lastDate - firstDate.Date == 378 at most, if we start at
                // or after today's date.   formatted in days, that's == 366
                // by setting the last date to The end of the day, we forcibly
                // reduce the occurrences to 366... i.e. it's a +1 year for 
                // every lastDate.date.
                int iterationCount = Convert.ToInt32((lastDate - firstDate.Date ).TotalDays);

                bool hasData = false;
                for (var i = 0; i <= iterationCount; i++)
                {
                    DateTime pDate = firstDate.AddDays(i);
                    
                    try
                    {
                        occurrence = pattern.GetOccurrence(pDate);
                    }
                    catch
                    {
                        occurrence = null;
                    }
                    
                    // Each occurrence is released as soon as its state has been checked, so only
                    // one is held at a time.
                    if (occurrence != null) 
                    {
                        if(occurrence.RecurrenceState == OlRecurrenceState.olApptOccurrence)
                        {
                            if (hasData) occurMap.Append("[]");
                            occurMap.Append(occurrence.Start.ToUniversalTime().ToString("s") + ".000Z");
                            hasData = true;
                        }
                        Utils.DisposeObject(occurrence);
                        occurrence = null;
                    }
                }                
            }
            catch (Exception ex)
            {
                Logger.GetInstance().Error("GetOccurrences", ex.ToString());
            }
            finally 
            {
                if (occurrence != null) Utils.DisposeObject(occurrence);
            }
            return occurMap.ToString();
        }
        /// <summary>
        /// Tries only the dates GetNextDate produces from firstDate through lastDate, rather than
        /// every day, and joins the non-empty results with "[]". A date exactly equal to
        /// PatternStartDate is skipped. The loop also ends when iter is not after
        /// DateTime.MinValue.
        /// </summary>
        private static String GetOccurrences(RDORecurrencePattern pattern, DateTime firstDate, DateTime lastDate)
        {
            List<string> occurMaps = new List<string>();

            for (DateTime iter = firstDate; iter > DateTime.MinValue && iter <= lastDate; iter = GetNextDate(pattern, iter))
            {
                if (iter == pattern.PatternStartDate) continue;

                string occurrenceValue = GetOccurrence(pattern, iter);
                if (!string.IsNullOrEmpty(occurrenceValue)) occurMaps.Add(occurrenceValue);
            }

            
            return occurMaps.Count > 0 ?
                            string.Join("[]", occurMaps.ToArray()) :
                            string.Empty;
        }
        /// <summary>
        /// Returns the occurrence's start in UTC in the map format. It returns an empty string when
        /// there is no occurrence on that date, when the lookup throws, or when the item found is
        /// non-recurring, a master or an exception. Exceptions are left to the exception map.
        /// </summary>
        private static String GetOccurrence(RDORecurrencePattern pattern, DateTime date)
        {
            RDOAppointmentItem occurrence = null;

            try
            {
                occurrence = (pattern.GetOccurence(date) as RDOAppointmentItem);
				if (occurrence == null) return string.Empty;

                switch (occurrence.RecurrenceState)
                {
                    case rdoRecurrenceState.rdoApptNotRecurring:
                    case rdoRecurrenceState.rdoApptMaster:
                    case rdoRecurrenceState.rdoApptException:
                        return string.Empty;

                    default:
                        break;
                }

                return occurrence.Start.ToUniversalTime().ToString("s") + ".000Z";
            }
            catch 
            {
                // After an error the reference is cleared, so finally releases nothing.
                occurrence = null;
                return string.Empty;
            }
            finally
            {
                if (occurrence != null) Utils.DisposeObject(occurrence);
            }
        }

        /// <summary>
        /// Computes the next candidate date after lastDate for an RDO pattern, keeping the clock
        /// time except in the nth-weekday case, where seconds become 0. Unknown recurrence types,
        /// and nth-weekday patterns with an Instance outside 1 to 5, advance one day.
        /// </summary>
        private static DateTime GetNextDate(RDORecurrencePattern pattern, DateTime lastDate)
        {
            var oldDOW = lastDate.DayOfWeek;
            int increment;
            switch (pattern.RecurrenceType)
            {
                // Daily with no weekday mask steps by Interval days. With a mask it moves to the
                // next masked weekday through GetNextDayIncrement and ignores Interval.
                case rdoRecurrenceType.rdoRecursDaily:
                    if (pattern.DayOfWeekMask == 0)
                    {
                        return lastDate.AddDays(pattern.Interval);
                    }

                    return lastDate.AddDays(GetNextDayIncrement(pattern.DayOfWeekMask, (int)oldDOW));

                // Example: mask 34 (Monday and Friday), Interval 2, from a Tuesday gives increment
                // 3, which is Friday. The full 7*Interval jump is taken only when the increment is
                // 7, which happens only from a Sunday with no Monday to Saturday flags.
                case rdoRecurrenceType.rdoRecursWeekly:
                    if (pattern.DayOfWeekMask == 0)
                    {
                        return lastDate.AddDays(7 * pattern.Interval);
                    }

                    increment = GetNextDayIncrement(pattern.DayOfWeekMask, (int)oldDOW);
                    return increment < 7 ? lastDate.AddDays(increment) : lastDate.AddDays(7 * pattern.Interval);

                // DateTime.AddMonths clamps to the last day of a shorter month, and later steps
                // continue from the clamped day, so a series on the 31st stays on the 30th after a
                // 30-day month.
                case rdoRecurrenceType.rdoRecursMonthly:
                    return lastDate.AddMonths(pattern.Interval);

                case rdoRecurrenceType.rdoRecursMonthNth:
                    // The target month lies Interval months after lastDate; fDate is its first day
                    // at lastDate's hour and minute.
                    var tDate = lastDate.AddMonths(pattern.Interval);
                    var fDate = new DateTime(tDate.Year, tDate.Month, 1, tDate.Hour, tDate.Minute, 0);

                    switch (pattern.Instance)
                    {
                        case 1:
                        case 2:
                        case 3:
                        case 4:
                            // The first day of the month on a masked weekday, for example the
                            // Monday after a month starting on Wednesday. The nth instance is then
                            // 7*(n-1) days after that.
                            increment = 0;
                            while (increment < 6 && (pattern.DayOfWeekMask & (1 << (int)fDate.AddDays(increment).DayOfWeek)) == 0) increment++;
                            // Example: Instance 2, mask 2 (Monday), month starting on a Wednesday.
                            // The increment reaches 5 (Monday the 6th), and adding 7 gives the
                            // 13th. The loop stops at 6, so a mask with no weekday flags gives the
                            // 7th plus 7*(n-1).
                            return fDate.AddDays(increment).AddDays(7 * (pattern.Instance - 1));

                        case 5:
                            // Instance 5 means "last". It counts from the last day of the month
                            // and steps back to a masked weekday in that month.
                            var nDate = fDate.AddMonths(1).AddDays(-1);
                            increment = 0;
                            while (increment > -6 && (pattern.DayOfWeekMask & (1 << (int)nDate.AddDays(increment).DayOfWeek)) == 0) increment--;
                            // Example: mask 32 (Friday) in a month ending on a Sunday steps back
                            // to -2 and returns the last Friday, two days before the month ends.
                            return nDate.AddDays(increment);
                    }
                    break;

                case rdoRecurrenceType.rdoRecursYearly:
                    // DateTime.AddYears turns a February 29 into February 28 in a non-leap year,
                    // and later steps continue from the 28th.
                    return lastDate.AddYears(pattern.Interval);

            }
            return lastDate.AddDays(1);
        }

        /// <summary>
        /// Returns the days from dayOfWeek (0 is Sunday, as in System.DayOfWeek) to the next later
        /// weekday in the same week whose flag is set, testing Monday to Saturday in order. If none
        /// is later, it returns 7 - dayOfWeek, which lands on the following Sunday; the Sunday flag
        /// 1 is never tested. Example: mask 34 from Friday (5) finds nothing later and returns 2.
        /// </summary>
        private static Int32 GetNextDayIncrement(Int32 mask, Int32 dayOfWeek)
        {
            //              1        2         4          8         16       32        64 
            //       { Sunday, Monday, Tuesday, Wednesday, Thursday, Friday, Saturday } 
            // the mask is a combination of these flags.
            // a mask of 34 would mean that it recurs on Monday & Friday, for example.

            if ((mask & 2) > 0 && dayOfWeek < 1) return 1;                   // monday
            if ((mask & 4) > 0 && dayOfWeek < 2) return 2 - dayOfWeek;       // tuesday
            if ((mask & 8) > 0 && dayOfWeek < 3) return 3 - dayOfWeek;       // Wednesday
            if ((mask & 16) > 0 && dayOfWeek < 4) return 4 - dayOfWeek;      // Thursday
            if ((mask & 32) > 0 && dayOfWeek < 5) return 5 - dayOfWeek;      // Friday
            if ((mask & 64) > 0 && dayOfWeek < 6) return 6 - dayOfWeek;      // Saturday
            return 7 - dayOfWeek;
        }

        /// <summary>
        /// Example: To "B, A", Cc empty and Bcc "C" give "A B;;C", which becomes "A B;C". When all
        /// three are empty, ";;" becomes ";" and StripDelim reduces it to an empty string.
        /// </summary>
        private static String GetAttendeeList(String to, String cc, String bcc)
        {

            String at = CanonizeRecips(to) + ";" + CanonizeRecips(cc) + ";" + CanonizeRecips(bcc);
            return StripDelim(at.Replace(";;", ";"), ";");
        }

        /// <summary>
        /// Returns the input unchanged when it is null, empty or free of the delimiter; otherwise
        /// it drops delimiters from both ends. Each pass removes one character, so this matches the
        /// delimiter only for one-character delimiters such as the ";" used here.
        /// </summary>
        private static String StripDelim(String input, String delim)
        {
            if (String.IsNullOrEmpty(input)) return input;
            if (input.IndexOf(delim, 0, StringComparison.OrdinalIgnoreCase) + 1 == 0) return input;

            string xform = input;
            while(xform.StartsWith(delim)) 
            {
                xform = xform.Substring(1);
            }

	        while(xform.EndsWith(delim))
            {
                xform = xform.Substring(0, xform.Length - 1);
            }

            return xform;
        }
        
        /// <summary>
        /// Each ";" part that holds commas is split on every comma, and its trimmed pieces are
        /// joined in reverse order with single spaces, so "A, B, C" gives "C B A". Parts without a
        /// comma, and inputs without any comma, pass through unchanged, surrounding spaces
        /// included. A null input throws inside the try and is logged, giving an empty string.
        /// </summary>
        private static String CanonizeRecips(String input)
        {
            // here, we reverse the name "Last, First" to "First Last"
            String ret;

            try
            {
                if (input.IndexOf(",", StringComparison.Ordinal) + 1 > 0)
                {
                    var parts = input.Split(';');

                    for (var i = 0; i < parts.Length; i++)
                    {
                        if (parts[i].IndexOf(",", StringComparison.Ordinal) <= -1) continue;
                        var str = parts[i].Split(',');
                        var imploded = "";
                        for (var ii = str.Length - 1; ii >= 0; ii--)
                        {
                            imploded += str[ii].Trim() + new string(' ', 1);
                        }
                        parts[i] = imploded.Trim(' ');
                    }

                    ret = string.Join(";", parts);
                }
                else
                {
                    ret = input;
                }
            }
            catch (Exception ex)
            {
                Logger.GetInstance().Error("CanonizeRecips", ex.ToString());
                ret = "";
            }

            return ret;
        }

        /// <summary>
        /// The UTF-8 bytes of the input are hashed with SHA-256 and returned as Base64; the 32-byte
        /// digest always encodes to 44 characters ending in one "=".
        /// </summary>
        private static string ComputeHash(string input)
        {
            byte[] messageBytes = Encoding.UTF8.GetBytes(input);
            SHA256Managed sha256 = new SHA256Managed();

            return Convert.ToBase64String(sha256.ComputeHash(messageBytes));
        }

        /// <summary>
        /// Reads the stored contact id, giving 0 when the value is null. The cast is an unbox
        /// rather than a conversion, so a stored value that is not a boxed int throws and also ends
        /// as 0.
        /// </summary>
        public static int ContactID(this ContactItem contact)
        {
            var pa = contact.PropertyAccessor;
            try
            {
                var val = pa.GetProperty("http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.ContactID");
                return val != null ? (int) val : 0;
            }
            catch
            {
                return 0;
            }
        }

        /// <summary>
        /// Same unboxing cast but without a catch, so a value that is not an int throws to the
        /// caller.
        /// </summary>
        public static int ContactID(this RDOContactItem contact)
        {
            Object cid = contact.Fields["http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.ContactID"];
            return cid != null ? (int)cid : 0;
        }

        /// <summary>
        /// Copies the server contact's id and LastUpdated onto the item, stamps LastModified with
        /// the current UTC time, and saves. It is the only setter in this class that calls Save
        /// itself.
        /// </summary>
        public static void SetContactID(this RDOContactItem contact, Contact wsContact)
        {
            contact.Fields["http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.ContactID"] = wsContact.ContactID;
            contact.Fields["http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.LastSynchDate"] = wsContact.LastUpdated;
            contact.Fields["http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.LastModified"] = DateTime.UtcNow;
            contact.Save();
        }
    }
}
