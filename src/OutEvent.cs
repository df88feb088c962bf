/*
 * Mirrors the Outlook default calendar into an in-memory DataTable and applies server sync results
 * to its appointments through Redemption RDO objects. The constructor opens the calendar folder
 * and calls LoadAppts, which reads the folder's MAPI table (columns chosen in GetMapiTable) into
 * an "Appts" table and records CallBackID values that appear on more than one appointment.
 * SynchEvent then handles one CallBackEvent at a time: it finds the local copy by CallBackID
 * through that table, then inserts, reconciles, deletes or fully rewrites the appointment, and
 * keeps the table's CallBackID and LastSynchDate columns in step. GetOLEvents scans the folder for
 * local changes, and CleanDupes and ClearAllCallBackIDs work from the cached table. The table is
 * loaded once per instance, so later lookups see only the rows loaded then plus the edits these
 * methods make.
 */
namespace CrmSynchAddIn
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using com.ralvonex.outlook;
    using Redemption;
    using Scanners;
    using Utilities;

    /// <summary>
    /// The Outlook CalendarItem interface.
    /// </summary>
    public class OutEvent
    {
        #region Fields

        /// <summary>
        /// Prefix joined to method names to form the source string passed to the logger.
        /// </summary>
        private const string Class = "OutEvent.";
        /// <summary>
        /// Property-set GUIDs passed to Folder.GetIDsFromNames in GetMapiTable to resolve
        /// named-property tags for the MAPI table columns.
        /// </summary>
        private const string PsPublicStrings = "{00020329-0000-0000-C000-000000000046}";
        private const string PsAppointment = "{00062002-0000-0000-C000-000000000046}";
        /// <summary>
        /// Prefix for the string-named properties written through the RDO Fields indexer. Its GUID
        /// matches PsPublicStrings and the names match those resolved in GetMapiTable, so values
        /// written here are the ones LoadAppts reads back into the table.
        /// </summary>
        private const string PropPrefix = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/";
        private const string PrCallBackId = PropPrefix + "CRMTools.CallBackID";
        private const string PrLastSynchDate = PropPrefix + "CRMTools.LastSynchDate";
        private const string PrLastModified = PropPrefix + "CRMTools.LastModified";
        private const string PrSynchHash = PropPrefix + "CRMTools.Hash";
        /// <summary>
        /// Property type codes. They are ORed into the resolved named-property tags in GetMapiTable
        /// and passed to Utils.GetRowValue in LoadAppts to pick how each cell is converted.
        /// </summary>
        private const int PtLong = 3;
        private const int PtBoolean = 11;
        private const int PtString8 = 30;
        private const int PtSystime = 64;
        /// <summary>
        /// Batch size for each GetRows call in LoadAppts. The loop keeps fetching until a batch
        /// comes back empty, so this caps batch size, not the number of rows loaded.
        /// </summary>
        private const int MaxApptRowCount = 500;
        private readonly Logger _logger;
        /// <summary>
        /// Full property tags (resolved ID plus type code) computed in GetMapiTable. They hold
        /// valid values only after that method has run.
        /// </summary>
        private int _prCrmLastSynchDate;
        private int _prCrmCallBackId;

        private int _prCrmLastModified;
        private int _prLocation;
        private int _prStart;
        private int _prEnd;
        private int _prAllDayEvent;
        private int _prIsRecurring;
        private bool _localCancel;
        /// <summary>
        /// Cache of the calendar built once by LoadAppts in the constructor. Every CallBackID and
        /// EntryID lookup in this class goes through it, and SynchEvent edits it as items change.
        /// </summary>
        private readonly DataTable _apptsTable;
        /// <summary>
        /// CallBackIDs found on more than one appointment during LoadAppts, each listed once.
        /// CleanDupes consumes it.
        /// </summary>
        private readonly List<int> _dupeList = new List<int>();

        #endregion

        #region Properties

        /// <summary>
        /// Default calendar folder, set in the constructor before LoadAppts runs. Its StoreID
        /// accompanies most GetMessageFromID calls.
        /// </summary>
        internal RDOFolder Folder { get; private set; }

        #endregion

        #region Methods

        /// <summary>
        /// Gets the appointment events.
        /// </summary>
        internal List<CallBackEvent> GetOLEvents(DateTime lastUpdate, bool init)
        {
            try
            {
                if (init)
                    _logger.Verbose(Class + "GetOLEvents", "getting Init collection");
                else
                    _logger.Verbose(Class + "GetOLEvents", "filtering on LastUpdate = {0}", lastUpdate);

                var outlookScanner = new CalenderScanner();
                // On init, DateTime.MinValue replaces lastUpdate, so the scanner gets the earliest
                // possible cutoff instead of the last sync time.
                return outlookScanner.ScanItems(Folder, init ? DateTime.MinValue : lastUpdate);
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "GetOLEvents", ex.ToString());
            }

            // Reached only after an exception. Callers therefore get null, not an empty list, and
            // must check for it.
            return null;
        }

        internal void ClearAllCallBackIDs()
        {
            try
            {
                DataView ds = _apptsTable.DefaultView;
                // Filtering the shared DefaultView replaces whatever filter and sort
                // GetEventByCallBackId left on it, so each user sets its own filter before reading
                // the view.
                ds.RowFilter = "[CallBackID] <> 0";
                
                if (ds.Count.Equals(0))
                    return;

                _logger.Info(Class + "ClearAllCallBackIDs", string.Format("clearing sync props from {0} appointments", ds.Count));

                RDOSession session = Utils.GetRdoSession();

                // Only items that still open by EntryID in the calendar's store are changed. Rows
                // with an empty EntryID or an unopenable item are skipped.
                for (int i = 0; i < ds.Count; i++)
                {
                    DataRowView dr = ds[i];
                    string entryId = Utils.CheckNullString(dr["EntryID"]);
                    if (string.IsNullOrEmpty(entryId))
                        continue;

                    var msg = session.GetMessageFromID(entryId, Folder.StoreID);
                    if (msg == null)
                        continue;

                    // Assigning null to the three CallBackID, LastSynchDate and LastModified
                    // fields. The cached table is not touched, so its CallBackID column keeps the
                    // old values until the table is reloaded.
                    msg.Fields[PrCallBackId] = null;
                    msg.Fields[PrLastSynchDate] = null;
                    msg.Fields[PrLastModified] = null;

                    msg.Save();

                    // True for i = 1, 11, 21 and so on. Only on those passes is the message
                    // disposed and a full collection forced, which releases COM references in
                    // batches rather than on every item.
                    if (i % 10 == 1)
                    {
                        Utils.DisposeObject(msg);
                        msg = null;
                        GC.Collect();
                        GC.WaitForPendingFinalizers();
                        GC.Collect();
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "ClearAllCallBackIDs", ex.ToString());
            }
        }

        /// <summary>
        /// Applies one server result to the calendar. It returns early for events with no action,
        /// failed actions, local data that is newer, or matching hashes. Otherwise it opens or
        /// creates the item and branches on the action: Delete removes the item, Insert and Update
        /// only reconcile the CallBackID, and List and Overwrite rewrite every field.
        /// </summary>
        internal void SynchEvent(CallBackEvent @event, int index)
        {
            RDOAppointmentItem appt = null;

            try
            {
                string eventName = @event.EventName.Trim();
                // Starts as the event's own SynchID and is replaced by the local item's SynchID
                // when a cached row matches the CallBackID.
                string entryId = @event.SynchID;

                // server really only responds on insert, update, delete, cancel so don't parse any others
                if (@event.Status.Action == ServerAction.None)
                {
                    _logger.Info(Class + "SynchEvent", "skipping '{0}'; server action = {1}", eventName, @event.Status.Action);
                    return;
                }

                if (!@event.Status.Success)
                {
                    _logger.Info(Class + "SynchEvent", "skipping '{0}'; server action failed: {1}", eventName, @event.Status.Detail);
                    return;
                }

                RDOSession session = Utils.GetRdoSession();
                // A CallBackID of 0 means the event has no server link. The lookup is skipped, and
                // the item is found by SynchID or created new.
                if (@event.CallBackID != 0)
                {
                    // Besides returning the newest matching item, this lookup deletes any older
                    // duplicates that share the CallBackID, from both Outlook and the table.
                    CallBackEvent weOutlook = GetEventByCallBackId(_apptsTable, @event.CallBackID.ToString(), session);
                    if (weOutlook != null)
                    {
                        entryId = weOutlook.SynchID;
                        // skip if outlook sent the last update
                        if ((weOutlook.LastSynchDate - @event.LastUpdated).TotalSeconds >= 0)
                        {
                            // freebie if this happens, protects from one-off errors
                            _logger.Info(Class + "SynchEvent", "skipping sync: Outlook LastSynchDate is the same or newer than WS change to '{0}'", eventName);
                            return;
                        }

                        if (@event.Status.Action != ServerAction.Delete)
                        {
                            // skip if nothing differs
                            if (!DiffEvent(@event, weOutlook) && (@event.DeleteDate.Year < 2000))
                            {
                                // freebie if this happens, protects from one-off errors
                                _logger.Info(Class + "SynchEvent", "skipping sync: Outlook and WS sync properties match for '{0}'", eventName);
                                // update the outlook record to match
                                SetLastUpdated(entryId, @event, session);
                                // The table row is updated as well, so later lookups in this run
                                // see the new LastSynchDate.
                                SetRecordLastSynchDate(_apptsTable, @event.CallBackID, @event.LastUpdated);
                                return;
                            }
                        }
                    }
                }

                if (!string.IsNullOrEmpty(entryId))
                {
                    _logger.Verbose(Class + "SynchEvent", "attempting to retrieve existing appointment by EntryID");

                    // The cast assumes the EntryID belongs to an appointment. If the cast fails,
                    // the outer catch logs the error and the event is dropped.
                    appt = (RDOAppointmentItem)session.GetMessageFromID(entryId, Folder.StoreID);
                }
                else
                {
                    _logger.Verbose(Class + "SynchEvent", "no match on CallBackID and no valid EntryID");
                }

                // if none exists, create a new one
                if (appt == null && (@event.Status.Action != ServerAction.Delete))
                {
                    if (!string.IsNullOrEmpty(entryId))
                        _logger.Warning(Class + "SynchEvent", "unable to retrieve existing appointment; handling like ServerAction.List");
                    else
                        _logger.Info(Class + "SynchEvent", "creating new appointment; treating as ServerAction.List");

                    RDOItems items = Folder.Items;
                    // The new item has no EntryID until it is saved. That is why the List branch
                    // below uses an empty EntryID to tell a new item from an existing one.
                    appt = (RDOAppointmentItem)items.Add("IPM.Appointment");
                    // since we had to create a new record...
                    @event.Status.Action = ServerAction.List;
                }

                // if there is still nothing to sync, kick it back
                if (appt == null)
                {
                    _logger.Error(Class + "SynchEvent", "failed to retrieve or create appointment for {0}; aborting", eventName);
                    return;
                }

                switch (@event.Status.Action)
                {
                    // The cached row is removed by EntryID before the item is deleted, while
                    // appt.EntryID can still be read.
                    case ServerAction.Delete:
                        _logger.Info(Class + "SynchEvent", "deleting {0} ({1})", appt.Subject, appt.Start);
                        DeleteRecordById(_apptsTable, appt.EntryID);
                        appt.Delete();
                        break;
                    case ServerAction.Insert:
                    case ServerAction.Update:
                        _logger.Info(Class + "SynchEvent", "verifying CallBackID ({0}) for '{1}'; server action = {2}", @event.CallBackID, eventName, @event.Status.Action);
                        // Insert and Update copy no event fields. If the item has no CallBackID
                        // (0), they write the ID, hash and LastSynchDate. If the stored ID
                        // differs, they write only the ID.
                        int propCallBackId = appt.CallBackId();
                        if (propCallBackId == 0)
                        {
                            _logger.Info(Class + "SynchEvent", "adding CallBackID property ({0}) to '{1}'; server action = {2}", @event.CallBackID, eventName, @event.Status.Action);
                            appt.SetCallbackId(@event.CallBackID);
                            appt.SetStoredHash(@event.SyncHash());
                            appt.SetLastUpdated(@event.LastSynchDate);
                            appt.Save();
                            UpdateRecordId(_apptsTable, appt.EntryID, @event.CallBackID);
                        }
                        else if (propCallBackId != @event.CallBackID)
                        {
                            _logger.Info(Class + "SynchEvent", "updating CallBackID ({0}) on '{1}'; server action = {2}", @event.CallBackID, eventName, @event.Status.Action);
                            appt.SetCallbackId(@event.CallBackID);
                            appt.Save();
                            UpdateRecordId(_apptsTable, appt.EntryID, @event.CallBackID);
                        }
                        break;
                    case ServerAction.List:
                    case ServerAction.Overwrite:
                        _logger.Info(Class + "SynchEvent", "full sync for '{0}'; server action = {1}", eventName, @event.Status.Action);
                        // fix for the recurring to non-recurring update
                        if (!@event.IsRecurring && appt.IsRecurring)
                            appt.ClearRecurrencePattern();

                        // Any DeleteDate later than DateTime.MinValue deletes the item in this
                        // branch. The cached row is not removed here.
                        if (@event.DeleteDate > DateTime.MinValue)
                        {
                            _logger.Verbose(Class + "SynchEvent", "deleting '{0}'", @event.EventName);
                            appt.Delete();
                        }
                        else if (!string.IsNullOrEmpty(appt.EntryID))
                        {   // use the faster RDO if record exists
                            SyncEventRDO(@event, appt);
                            Utils.DisposeObject(appt);
                            appt = null;
                        }
                        else
                        {   // otherwise add the prop
                            appt.Subject = @event.EventName;
                            appt.Location = @event.EventLocation;
                            appt.AllDayEvent = Convert.ToBoolean(@event.IsAllDay);
                            if (@event.IsAllDay == 0)
                            {
                                appt.Start = @event.CallBackStart;
                                appt.End = @event.CallBackEnd;
                            }
                            else
                            {
                                // All-day items run from midnight on the start date for
                                // AllDayDuration days. For example, a duration of 2 sets End to
                                // midnight two days after Start.
                                DateTime allDayStart = new DateTime(@event.AllDayStartYear, @event.AllDayStartMonth, @event.AllDayStartDay);
                                appt.Start = allDayStart;
                                appt.End = allDayStart.AddDays(@event.AllDayDuration);
                            }

                            if (!string.IsNullOrEmpty(@event.EventDescription))
                            {
                                appt.Body = @event.EventDescription;
                            }

                            // Turns off reminders for items whose start is earlier than the local
                            // time now.
                            if (appt.Start < DateTime.Now)
                            {
                                appt.ReminderSet = false;
                            }

                            if (@event.IsRecurring)
                            {
                                RDORecurrencePattern pattern = appt.GetRecurrencePattern();
                                TransferRecurrence(@event, ref pattern);
                            }

                            appt.SetCallbackId(@event.CallBackID);
                            appt.Save();
                            // A newly created item has no row in the cached table, so this lookup
                            // by its fresh EntryID matches nothing and the table gains no row.
                            UpdateRecordId(_apptsTable, appt.EntryID, @event.CallBackID);
                        }

                        break;
                }
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "SynchEvent", ex.ToString());
            }
            finally
            {
                // Runs on every exit once appt is assigned, including early returns and
                // exceptions. It releases the COM object and forces collection so Outlook lets go
                // of the item.
                if (appt != null)
                {
                    Utils.DisposeObject(appt);
                    GC.Collect();
                    GC.WaitForPendingFinalizers();
                    GC.Collect();
                }
            }
        }

        /// <summary>
        /// Passes each CallBackID recorded by the last LoadAppts to Utils.CleanDupesById, together
        /// with the table, the column name and the calendar store. The list is not cleared here, so
        /// a second call repeats the same IDs.
        /// </summary>
        internal void CleanDupes()
        {
            if (_dupeList.Count == 0)
            {
                _logger.Verbose(Class + "CleanDupes", "no dupes to clean");
                return;
            }
            _logger.Info(Class + "CleanDupes", "cleaning {0} duplicate sets", _dupeList.Count);
            foreach (var callbackid in _dupeList)
            {
                Utils.CleanDupesById(_apptsTable, "CallBackID", callbackid, Folder.StoreID);
            }
        }

        /// <summary>
        /// Synchs the event as RDOAppointmentItem.
        /// </summary>
        /// <param name="event">
        /// The event.
        /// </param>
        /// <param name="appt">
        /// The appt.
        /// </param>
        private void SyncEventRDO(CallBackEvent @event, RDOAppointmentItem appt)
        {
            try
            {
                // This guard logs under the bare method name, without the Class prefix.
                if (appt == null)
                {
                    _logger.Warning("SyncEventRDO", "failed to retrieve item to update {0}", @event.EventName);
                    return;
                }

                appt.Subject = @event.EventName;
                appt.Location = @event.EventLocation;
                appt.AllDayEvent = Convert.ToBoolean(@event.IsAllDay);

                if (@event.IsAllDay == 0)
                {
                    appt.Start = @event.CallBackStart;
                    appt.End = @event.CallBackEnd;
                }
                else
                {
                    DateTime allDayStart = new DateTime(@event.AllDayStartYear, @event.AllDayStartMonth, @event.AllDayStartDay);
                    appt.Start = allDayStart;
                    appt.End = allDayStart.AddDays(@event.AllDayDuration);
                }

                // An empty server description leaves the existing body unchanged instead of
                // clearing it.
                if (!string.IsNullOrEmpty(@event.EventDescription))
                {
                    appt.Body = @event.EventDescription;
                }

                if (appt.Start < DateTime.Now)
                {
                    appt.ReminderSet = false;
                }

                if (@event.IsRecurring)
                {
                    var pattern = appt.GetRecurrencePattern();
                    TransferRecurrenceRDO(@event, ref pattern);
                }

                // The named-property strings written here resolve to the same properties LoadAppts
                // reads. LastModified is stamped with the current UTC time, while LastSynchDate is
                // taken from the event.
                appt.Fields[PrCallBackId] = @event.CallBackID;
                appt.Fields[PrLastSynchDate] = @event.LastSynchDate;
                appt.Fields[PrSynchHash] = @event.SyncHash();
                appt.Fields[PrLastModified] = DateTime.UtcNow;

                // save it
                appt.Save();

                // Updates the existing row with the same EntryID. The new CallBackID then becomes
                // visible to later lookups in this run.
                UpdateRecordId(_apptsTable, appt.EntryID, @event.CallBackID);
            }
            catch (Exception ex)
            {
                _logger.Error("SyncEventRDO", ex.ToString());
            }
        }

        /// <summary>
        /// Copies the server's recurrence settings onto the pattern; it is used for newly created
        /// items in SynchEvent. Its body is the same as TransferRecurrenceRDO.
        /// </summary>
        private void TransferRecurrence(CallBackEvent @event, ref RDORecurrencePattern pattern)
        {
            try
            {
                //transfer listpattern to outlook pattern in reverse
                pattern.RecurrenceType = (rdoRecurrenceType)@event.RecurrenceType;
                // The server's integer is cast directly to rdoRecurrenceType. Each case sets only
                // the fields that type uses, and an unlisted value sets only the type.
                switch (pattern.RecurrenceType)
                {
                    case rdoRecurrenceType.olRecursDaily:
                        pattern.Interval = @event.Interval;
                        break;
                    case rdoRecurrenceType.olRecursWeekly:
                        pattern.Interval = @event.Interval;
                        pattern.DayOfWeekMask = @event.DayOfWeekMask;
                        break;
                    case rdoRecurrenceType.olRecursMonthly:
                        pattern.Interval = @event.Interval;
                        pattern.DayOfMonth = @event.DayOfMonth;
                        break;
                    case rdoRecurrenceType.olRecursMonthNth:
                        pattern.Interval = @event.Interval;
                        pattern.Instance = @event.Instance;
                        pattern.DayOfWeekMask = @event.DayOfWeekMask;
                        break;
                    case rdoRecurrenceType.olRecursYearly:
                        pattern.Interval = @event.Interval;
                        pattern.MonthOfYear = @event.MonthOfYear;
                        pattern.DayOfMonth = @event.DayOfMonth;
                        break;
                    case rdoRecurrenceType.olRecursYearNth:
                        pattern.Interval = @event.Interval;
                        pattern.Instance = @event.Instance;
                        pattern.DayOfWeekMask = @event.DayOfWeekMask;
                        pattern.MonthOfYear = @event.MonthOfYear;
                        break;
                }

                // The pattern start takes the time of day from CallBackStart only when its own
                // hour is 0. For example, a pattern start at midnight with CallBackStart at 14:30
                // becomes 14:30 on the same day. A CallBackStart of 00:30 is not copied, because
                // its hour is 0.
                DateTime startDate = @event.PatternStartDate;
                // transfer StartTime if zero
                if (startDate.Hour == 0 && @event.CallBackStart.Hour != 0)
                {
                    startDate = startDate.AddHours(@event.CallBackStart.Hour);
                    startDate = startDate.AddMinutes(@event.CallBackStart.Minute);
                }
                pattern.PatternStartDate = startDate;

                pattern.NoEndDate = @event.NoEndDate;

                if (!@event.NoEndDate)
                {
                    // A positive Occurrences count wins. PatternEndDate is used only when the
                    // count is 0 or less, and its time is filled from CallBackEnd in the same way
                    // as the start.
                    if (@event.Occurrences > 0)
                        pattern.Occurrences = @event.Occurrences;
                    else
                    {
                        DateTime endDate = @event.PatternEndDate;
                        // transfer EndTime if zero
                        if (endDate.Hour == 0 && @event.CallBackEnd.Hour != 0)
                        {
                            endDate = endDate.AddHours(@event.CallBackEnd.Hour);
                            endDate = endDate.AddMinutes(@event.CallBackEnd.Minute);
                        }

                        pattern.PatternEndDate = endDate;
                    }
                }
            }
            catch (Exception ex)
            {
                // The error is logged and not rethrown. The pattern may be left partly set, and
                // the caller still saves the item.
                _logger.Error("TranserRecurrence", "error for {0}: {1}", @event.EventName, ex);
            }
        }

        /// <summary>
        /// Same mapping as TransferRecurrence, called from SyncEventRDO for existing items.
        /// </summary>
        private void TransferRecurrenceRDO(CallBackEvent @event, ref RDORecurrencePattern pattern)
        {
            try
            {
                //transfer listpattern to outlook pattern in reverse
                pattern.RecurrenceType = (rdoRecurrenceType)@event.RecurrenceType;
                switch (pattern.RecurrenceType)
                {
                    case rdoRecurrenceType.olRecursDaily:
                        pattern.Interval = @event.Interval;
                        break;
                    case rdoRecurrenceType.olRecursWeekly:
                        pattern.Interval = @event.Interval;
                        pattern.DayOfWeekMask = @event.DayOfWeekMask;
                        break;
                    case rdoRecurrenceType.olRecursMonthly:
                        pattern.Interval = @event.Interval;
                        pattern.DayOfMonth = @event.DayOfMonth;
                        break;
                    case rdoRecurrenceType.olRecursMonthNth:
                        pattern.Interval = @event.Interval;
                        pattern.Instance = @event.Instance;
                        pattern.DayOfWeekMask = @event.DayOfWeekMask;
                        break;
                    case rdoRecurrenceType.olRecursYearly:
                        pattern.Interval = @event.Interval;
                        pattern.MonthOfYear = @event.MonthOfYear;
                        pattern.DayOfMonth = @event.DayOfMonth;
                        break;
                    case rdoRecurrenceType.olRecursYearNth:
                        pattern.Interval = @event.Interval;
                        pattern.Instance = @event.Instance;
                        pattern.DayOfWeekMask = @event.DayOfWeekMask;
                        pattern.MonthOfYear = @event.MonthOfYear;
                        break;
                }

                DateTime startDate = @event.PatternStartDate;
                // transfer StartTime if zero
                if (startDate.Hour == 0 && @event.CallBackStart.Hour != 0)
                {
                    startDate = startDate.AddHours(@event.CallBackStart.Hour);
                    startDate = startDate.AddMinutes(@event.CallBackStart.Minute);
                }
                pattern.PatternStartDate = startDate;

                pattern.NoEndDate = @event.NoEndDate;

                if (!@event.NoEndDate)
                {
                    if (@event.Occurrences > 0)
                        pattern.Occurrences = @event.Occurrences;
                    else
                    {
                        DateTime endDate = @event.PatternEndDate;
                        // transfer EndTime if zero
                        if (endDate.Hour == 0 && @event.CallBackEnd.Hour != 0)
                        {
                            endDate = endDate.AddHours(@event.CallBackEnd.Hour);
                            endDate = endDate.AddMinutes(@event.CallBackEnd.Minute);
                        }

                        pattern.PatternEndDate = endDate;
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error("TranserRecurrence", "error for {0}: {1}", @event.EventName, ex);
            }
        }

        /// <summary>
        /// Used on the no-difference path of SynchEvent. It stamps the server's LastUpdated and the
        /// current hash onto the Outlook item, so the next comparison sees them as equal.
        /// LastModified is left unchanged.
        /// </summary>
        private void SetLastUpdated(string entryId, CallBackEvent @event, RDOSession session)
        {
            try
            {
                // This lookup passes only the EntryID, unlike the other lookups, which also pass
                // Folder.StoreID.
                var msg = session.GetMessageFromID(entryId);
                if (msg == null) return;

                msg.Fields[PrLastSynchDate] = @event.LastUpdated;
                msg.Fields[PrSynchHash] = @event.SyncHash();
                msg.Fields[PrLastSynchDate] = @event.LastUpdated;
                msg.Save();
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "SetLastUpdated", "{0}", ex);
            }
        }

        /// <summary>
        /// Only the first row with the CallBackID is updated. AcceptChanges then commits every
        /// pending change in the table, including rows marked deleted.
        /// </summary>
        private void SetRecordLastSynchDate(DataTable tbl, int callBackId, DateTime lastUpdated)
        {
            try
            {
                DataRow[] rows = tbl.Select("[CallBackID]=" + callBackId);
                if (rows.Length == 0) return;
                rows[0]["LastSynchDate"] = lastUpdated;
                tbl.AcceptChanges();
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "SetRecordLastSynchDate", ex.ToString());
            }
        }

        /// <summary>
        /// Returns true when the hashes differ. On an exception it also returns true, so the caller
        /// syncs rather than skips.
        /// </summary>
        private bool DiffEvent(CallBackEvent wsEvent, CallBackEvent wsEventOL)
        {
            try
            {
                return (wsEvent.SyncHash() != wsEventOL.SyncHash());
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "DiffEvent", ex.ToString());
                return true;
            }
        }

        /// <summary>
        /// Builds the "Appts" table from the folder's MAPI table, one row per item whose message
        /// class starts with "IPM.Appointment". It returns an empty table if the MAPI table cannot
        /// be created or has no rows. An exception partway through keeps the rows read so far.
        /// </summary>
        private DataTable LoadAppts()
        {
            DataTable tbl = InitApptTable();
            // Cleared first, so _dupeList reflects only this load.
            _dupeList.Clear();

            // Holds each CallBackID the first time it is seen. A second sighting moves the ID into
            // _dupeList.
            var callBackIDS = new List<int>();

            // execute the MAPITable query
            MAPITable tblMapi = GetMapiTable();
            if (tblMapi == null)
            {
                _logger.Info(Class + "LoadAppts", "failed to get MAPITable");
                return tbl;
            }

            if (tblMapi.RowCount == 0)
            {
                _logger.Info(Class + "LoadAppts", "no items in this folder");
                return tbl;
            }

            try
            {
                // read the returned rows into the DataTable
                var tblRows = (Array)tblMapi.GetRows(MaxApptRowCount);
                do
                {
                    if (tblRows == null)
                        break;

                    for (int i = 0; i < tblRows.Length; i++)
                    {
                        var tblCols = (Array)tblRows.GetValue(i);
                        // A null row ends the current batch. The do-while then fetches the next
                        // one.
                        if (tblCols == null)
                            break;

                        // Column indexes here must match the proptag order in GetMapiTable: 15 is
                        // PR_MESSAGE_CLASS. The second argument is the property type.
                        string msgClass = Convert.ToString(Utils.GetRowValue(tblCols.GetValue(15), PtString8));
                        // StartsWith also accepts subclasses such as "IPM.Appointment.X". Other
                        // message classes in the folder get no row.
                        if (!msgClass.StartsWith("IPM.Appointment")) continue;

                        DataRow nextRow = tbl.NewRow();
                        // Prefers the long-term entry ID in column 0 and falls back to PR_ENTRYID
                        // in column 1 when column 0 gives an empty string.
                        string entryId = Utils.GetEntryIdFromRow(tblCols.GetValue(0));
                        if( string.IsNullOrEmpty(entryId) ) 
                            entryId = Utils.GetEntryIdFromRow(tblCols.GetValue(1));
                        
                        nextRow["EntryID"] = entryId;
                        nextRow["Subject"] = Utils.GetRowValue(tblCols.GetValue(2), PtString8);
                        nextRow["Location"] = Utils.GetRowValue(tblCols.GetValue(3), PtString8);
                        nextRow["Start"] = Utils.GetRowValue(tblCols.GetValue(4), PtSystime);
                        nextRow["End"] = Utils.GetRowValue(tblCols.GetValue(5), PtSystime);
                        nextRow["AllDay"] = Utils.GetRowValue(tblCols.GetValue(6), PtBoolean);
                        nextRow["Body"] = Utils.GetRowValue(tblCols.GetValue(7), PtString8);
                        nextRow["LastModified"] = Utils.GetRowValue(tblCols.GetValue(8), PtSystime);
                        nextRow["Sensitivity"] = Utils.GetRowValue(tblCols.GetValue(9), PtLong);

                        // Only positive IDs are tracked for duplicates. For example, IDs 5, 7, 5,
                        // 5 leave callBackIDS = {5, 7} and _dupeList = {5}.
                        var callbackid = Convert.ToInt32(Utils.GetRowValue(tblCols.GetValue(10), PtLong));
                        nextRow["CallBackID"] = callbackid;
                        if (callbackid > 0)
                        {
                            if (callBackIDS.Contains(callbackid))
                            {
                                if( !_dupeList.Contains(callbackid) ) 
                                    _dupeList.Add(callbackid);
                            }
                            else
                            {
                                callBackIDS.Add(callbackid);
                            }
                        }
                        
                        nextRow["LastSynchDate"] = Convert.ToDateTime(Utils.GetRowValue(tblCols.GetValue(11), PtSystime));
                        nextRow["To"] = Utils.GetRowValue(tblCols.GetValue(12), PtString8);
                        nextRow["CC"] = Utils.GetRowValue(tblCols.GetValue(13), PtString8);
                        nextRow["BCC"] = Utils.GetRowValue(tblCols.GetValue(14), PtString8);
                        nextRow["IsRecurring"] = Utils.GetRowValue(tblCols.GetValue(16), PtBoolean);
                        var remoteLastModified = Convert.ToDateTime(Utils.GetRowValue(tblCols.GetValue(17), PtSystime));
                        // When column 17 converts to DateTime.MinValue, the row's LastSynchDate is
                        // copied into ServerLastModified instead.
                        nextRow["ServerLastModified"] = remoteLastModified == DateTime.MinValue ? nextRow["LastSynchDate"] : remoteLastModified;

                        tbl.Rows.Add(nextRow);
                    }

                    tblRows = (Array)tblMapi.GetRows(MaxApptRowCount);
                } while ((tblRows != null) && (tblRows.Length > 0));

                _logger.Verbose(Class + "LoadAppts", "loaded {0} unfiltered records", tbl.Rows.Count);
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "LoadAppts", ex.ToString());
            }

            return tbl;
        }

        /// <summary>
        /// Resolves the named-property tags and sets 18 columns on the folder's item MAPI table.
        /// The array positions are the column indexes LoadAppts reads, so changing the order here
        /// means changing those indexes too. Returns null on any error.
        /// </summary>
        private MAPITable GetMapiTable()
        {
            int[] proptag = new int[18];
            MAPIFolder subFolder;

            RDOItems items;
            MAPITable itemTbl;

            try
            {
                // get a folder-specific MAPITable object
                subFolder = RedemptionLoader.new_MAPIFolder();
                subFolder.Item = Folder;

                // add CallBackID prop to cache retrieval
                _prCrmCallBackId 		= Folder.GetIDsFromNames(PsPublicStrings, "CRMTools.CallBackID") | PtLong;
                _prCrmLastSynchDate     = Folder.GetIDsFromNames(PsPublicStrings, "CRMTools.LastSynchDate") | PtSystime;
                _prCrmLastModified      = Folder.GetIDsFromNames(PsPublicStrings, "CRMTools.LastModified") | PtSystime;
                _prLocation 			= Folder.GetIDsFromNames(PsAppointment, Globals.PR_Appt_Location) | PtString8;
                _prStart 				= Folder.GetIDsFromNames(PsAppointment, Globals.PR_Appt_Start) | PtSystime;
                _prEnd 	= Folder.GetIDsFromNames(PsAppointment, Globals.PR_Appt_End) | PtSystime;
                _prAllDayEvent 			= Folder.GetIDsFromNames(PsAppointment, Globals.PR_Appt_AllDayEvent) | PtBoolean;
	            _prIsRecurring 			= Folder.GetIDsFromNames(PsAppointment, Globals.PR_Appt_Is_Recurring) | PtBoolean;

                items = Folder.Items;

                // create a MAPITable object for the current folder
                itemTbl = items.MAPITable;
                // Index 0 is the long-term entry ID and index 1 is PR_ENTRYID; LoadAppts uses the
                // second as a fallback.
                proptag[0]			    = Globals.PR_LONGTERM_ENTRYID_FROM_TABLE;
	            proptag[1]      		= Utils.PR_ENTRYID;
	            proptag[2]      		= Utils.PR_SUBJECT;
	            proptag[3]              = _prLocation;
	            proptag[4]      		= _prStart;
	            proptag[5]              = _prEnd;
	            proptag[6]              = _prAllDayEvent;
	            proptag[7]				= Utils.PR_BODY;
	            proptag[8]              = Utils.PR_LAST_MODIFICATION_TIME;
	            proptag[9]				= Utils.PR_SENSITIVITY;
	            proptag[10]             = _prCrmCallBackId;
	            proptag[11]             = _prCrmLastSynchDate;
	            proptag[12]             = Globals.PR_DISPLAY_TO;
	            proptag[13]             = Globals.PR_DISPLAY_CC;
	            proptag[14]             = Globals.PR_DISPLAY_BCC;
	            proptag[15]				= Utils.PR_MESSAGE_CLASS;
	            proptag[16]             = _prIsRecurring;
	            proptag[17]             = _prCrmLastModified;
                
                itemTbl.Columns = proptag;
                return itemTbl;

            }
            catch (Exception ex)
            {
                _logger.Error(Class + "GetMapiTable", ex.ToString());
            }
            return null;
        }

        /// <summary>
        /// Defines the cached table's schema. Every other method addresses columns by these names,
        /// so renaming one means updating all the filters and indexers that use it.
        /// </summary>
        private static System.Data.DataTable InitApptTable()
        {
            var tbl = new System.Data.DataTable {TableName = "Appts"};
            tbl.Columns.Add("EntryID", typeof (string));
            tbl.Columns.Add("Subject", typeof (string));
            tbl.Columns.Add("Location", typeof (string));
            tbl.Columns.Add("Start", typeof (DateTime));
            tbl.Columns.Add("End", typeof (DateTime));
            tbl.Columns.Add("AllDay", typeof (bool));
            tbl.Columns.Add("Body", typeof (string));
            tbl.Columns.Add("LastModified", typeof (DateTime));
            tbl.Columns.Add("Sensitivity", typeof (int));
            tbl.Columns.Add("CallBackID", typeof (int));
            tbl.Columns.Add("LastSynchDate", typeof (DateTime));
            tbl.Columns.Add("To", typeof (string));
            tbl.Columns.Add("CC", typeof (string));
            tbl.Columns.Add("BCC", typeof (string));
            tbl.Columns.Add("IsRecurring", typeof (bool));
            tbl.Columns.Add("ServerLastModified", typeof (DateTime));
            return tbl;
        }

        /// <summary>
        /// Finds the cached rows for a CallBackID on the shared DefaultView, keeps the one with the
        /// latest LastModified and deletes the rest from Outlook and from the view. It then
        /// rebuilds the event from the live item. Returns null when no row matches, when the kept
        /// item cannot be loaded, or on error.
        /// </summary>
        private CallBackEvent GetEventByCallBackId(DataTable apptTable, string callBackId, RDOSession session)
        {
            try
            {
                string filter = string.Format("[CallBackID]={0}", callBackId);
                
                DataView ds = apptTable.DefaultView;
                ds.RowFilter = filter;
                // With a descending sort, ds[0] is the newest copy. That row is kept and every
                // lower-ranked copy is treated as a duplicate.
                ds.Sort = "LastModified DESC"; // take most recent if dupes

                if (ds.Count == 0)
                {
                    _logger.Verbose(Class + "GetEventByCallBackID", "found 0 records where {1}", ds.Count, filter);
                    return null;
                }

                _logger.Verbose(Class + "GetEventByCallBackID", "found record with CallBackID " + callBackId);
                DataRowView drv = ds[0];

                // delete any possible duplicates
                if (ds.Count > 1)
                {
                    // Runs backwards down to index 1 because each Delete drops the row from the
                    // view and shifts the rows after it. Going backwards keeps the remaining
                    // indexes valid and never touches ds[0].
                    for (int i = ds.Count - 1; i > 0; i--)
                    {
                        Logger.GetInstance().Info(Class + "GetEventByCallBackID", "deleting {0} duplicate copies of record with CallBackID {1}", ds.Count - 1, callBackId);
                        string entryId = Convert.ToString(ds[i]["EntryID"]);

                        if (!string.IsNullOrEmpty(entryId))
                        {
                            var appt = (RDOAppointmentItem)session.GetMessageFromID(entryId, Folder.StoreID);
                            if (appt != null)
                            {
                                Logger.GetInstance().Info(Class + "GetEventByCallBackID", "deleting duplicate event {0} ({1})", appt.Subject, appt.Start);
                                appt.Delete();
                                Utils.DisposeObject(appt);
                            }
                        }

                        // also remove the duplicate from the table
                        ds[i].Delete();
                    } // for
                }

                // drv was taken before the deletions, so it still points at the newest row.
                return LoadEventFromDrv(drv);
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "GetEventByCallBackID", ex.ToString());
                return null;
            }
        }

        /// <summary>
        /// Sets CallBackID on the first row whose EntryID matches. A missing row is silently
        /// ignored.
        /// </summary>
        private void UpdateRecordId(DataTable tbl, string entryId, int serverId)
        {
            try
            {
                DataRow[] rows = tbl.Select("[EntryID]='" + entryId + "'");
                if (rows.Length == 0) return;

                rows[0]["CallBackID"] = serverId;
                tbl.AcceptChanges();
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "UpdateRecordID", ex.ToString());
            }
        }

        /// <summary>
        /// Removes the first row with the given EntryID and commits, so the row is gone from every
        /// later Select and view.
        /// </summary>
        private void DeleteRecordById(DataTable tbl, string entryId)
        {
            try
            {
                DataRow[] rows = tbl.Select("[EntryID]='" + entryId + "'");
                if (rows.Length == 0) return;

                tbl.Rows.Remove(rows[0]);
                tbl.AcceptChanges();
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "DeleteRecordById", ex.ToString());
            }
        }

        /// <summary>
        /// Creates a CallBackEvent from a DataRowView.
        /// </summary>
        /// <param name="row">
        /// The row to create an event from.
        /// </param>
        /// <returns>
        /// A CallBackEvent object.
        /// </returns>
        private CallBackEvent LoadEventFromDrv(DataRowView row)
        {
            // Reopens the item by its EntryID in the calendar's store and converts it with
            // ToEvent. Returns null for an empty EntryID, an item that cannot be opened, or an
            // error.
            try
            {
                string entryId = Utils.CheckNullString(row["EntryID"]);
                if (string.IsNullOrEmpty(entryId)) 
                    return null;

                var session = Utils.GetRdoSession();
                var appt = (RDOAppointmentItem)session.GetMessageFromID(entryId, Folder.StoreID);
                if (appt == null) return null;
                var @event = appt.ToEvent(false);
                Utils.DisposeObject(appt);
                return @event;
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "LoadEventFromDRV", ex.ToString());
                return null;
            }
        }
        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="OutEvent"/> class.
        /// </summary>
        public OutEvent()
        {
            _logger = Logger.GetInstance();
            RDOSession session = Utils.GetRdoSession();
            // Folder must be set before LoadAppts, because GetMapiTable reads its items and
            // resolves names against it.
            Folder = session.GetDefaultFolder(rdoDefaultFolders.olFolderCalendar);
            _logger = Logger.GetInstance();
            // The table is loaded once here. Appointments added or changed in Outlook afterwards
            // are not seen until a new instance is created.
            _apptsTable = LoadAppts();
        }
    }
}
