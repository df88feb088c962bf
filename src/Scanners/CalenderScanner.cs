/*
 * Collects calendar appointments from a Redemption folder as CallBackEvent records for
 * synchronisation, walking a restricted item set one item at a time. ScanItems filters to roughly
 * the next year, decides for each recurring series whether it is still relevant, and returns
 * events whose hashes differ from those stored on the appointment, or every event when no cutoff
 * is given. Each returned event's recurrence hash is written back to its appointment and saved.
 */
using System;
using System.Collections.Generic;
using Redemption;
using CrmSynchAddIn.com.ralvonex.outlook;
using CrmSynchAddIn.Utilities;
using System.Threading;

namespace CrmSynchAddIn.Scanners
{
    internal class CalenderScanner : FolderScanBase<CallBackEvent>
    {
        /// <summary>
        /// Row-based scanning is not available here, so calendars go through ScanItems.
        /// </summary>
        public override List<CallBackEvent> Scan(RDOFolder folder, DateTime cutoffDate)
        {
            throw new NotSupportedException();
        }

        public override List<CallBackEvent> ScanItems(RDOFolder folder, DateTime cutoffDate)
        {
            var events = new List<CallBackEvent>();

            var items = folder.Items;
            items.Sort("Start", false);

            DateTime start = DateTime.Now;
            DateTime end = start.AddDays(365);
            // Only normal-sensitivity items pass. The parentheses place the LastModificationTime
            // clause, appended below, inside the non-recurring branch, so recurring series always
            // pass the filter and are judged in the loop.
            string criteria = string.Format("Sensitivity = 0 AND (IsRecurring = 1 OR ([End] >= '{0}' AND [Start] < '{1}'", start.ToString("s"), end.ToString("s"));
            if (cutoffDate > DateTime.MinValue)
            {
                criteria += string.Format(" AND [LastModificationTime] >= '{0}'", cutoffDate.ToString("s"));
            }
            // Closes both groups opened in the criteria, after the optional cutoff clause.
            criteria += "))";

            var session = folder.Session;
            var results = items.Restrict(criteria);
            var item = results.GetFirst();
            int count = 0;
            while (item != null)
            {
                count++;
                RDOAppointmentItem appt = null;
                try
                {
                    appt = item as RDOAppointmentItem;
                    CallBackEvent cb = null;
                    if (appt != null)
                    {
                        Logger.GetInstance().Verbose("CalendarScanner.ScanItems", "evaluating {0}", appt.Subject);
                        if (!appt.IsRecurring)
                        {
                            cb = appt.ToEvent(false);
                        }
                        else
                        {
                            // A series is skipped when it starts after the one-year window or
                            // ended before now. It is also skipped when it was last modified
                            // before the cutoff and either has no end date or ends within a year
                            // of the cutoff. With cutoffDate at MinValue the modification tests
                            // are never true, so only the window checks apply.
                            var recurring = appt.GetRecurrencePattern();
                            bool skipRecurrence = false;
                            if (recurring.PatternStartDate > end)
                            {
                                skipRecurrence = true;
                            }
                            else if (recurring.NoEndDate)
                            {
                                if (appt.LastModificationTime < cutoffDate) skipRecurrence = true;
                            }
                            else
                            {
                                if (recurring.PatternEndDate < start)
                                {
                                    skipRecurrence = true;
                                }
                                else
                                {
                                    DateTime futureDate = cutoffDate.Date.AddYears(1);
                                    if (recurring.PatternEndDate <= futureDate && appt.LastModificationTime < cutoffDate) skipRecurrence = true;
                                }
                            }
                            if (!skipRecurrence)
                            {
                                cb = appt.ToEvent(false);
                            }
                        }

                        // A full scan (cutoff at MinValue) keeps every event. Otherwise an event
                        // is kept only if its sync or recurrence hash differs from the values
                        // stored on the appointment.
                        if (cb != null && (cutoffDate == DateTime.MinValue || (cb.SyncHash() != appt.StoredHash() || cb.RecurHash() != appt.RecurHash())))
                        {
                            Logger.GetInstance().Verbose("ScanItems", "adding {0}; LastUpdated: {1}, LastModifiedLM: {2}",
                                cb.EventName, cb.LastUpdated, appt.LastModifiedServer());
                            events.Add(cb);
                            // Saving the recurrence hash gives the next incremental scan a value
                            // to compare against.
                            appt.SetRecurHash(cb.RecurHash());
                            appt.Save();
                        }
                    }
                }
                catch (Exception e1)
                {
                    // A failure on one item is logged and the loop continues with the next item.
                    Logger.GetInstance().Error("CalendarScanner.ScanItems", "unable to cast item to event: {0}", e1.Message);
                }
                finally
                {
                    // On every 50th item the current wrappers are disposed, and two collections
                    // run around a finalizer wait. The one-millisecond sleep yields the thread on
                    // each item.
                    if (count % 50 == 0)
                    {
                        Utils.DisposeObject(item);
                        if (appt != null) Utils.DisposeObject(appt);
                        GC.Collect();
                        GC.WaitForPendingFinalizers();
                        GC.Collect();
                    }
                    Thread.Sleep(1);
                }
                item = results.GetNext();
            }

            Logger.GetInstance().Verbose("CalendarScanner.ScanItems", "returning {0} events using cutoffDate '{1}'", events.Count, cutoffDate);

            return events;
        }

        protected override int[] InitColumns()
        {
            throw new NotSupportedException();
        }

        protected override CallBackEvent LoadRecord(Object[] row)
        {
            throw new NotSupportedException();
        }
    }
}
