// Stands in for Outlook's recurrence engine (the recurrence blob of a recurring appointment): the
// pattern, its exceptions and the expansion into occurrences, shared by Outlook's RecurrencePattern
// and Redemption's RDORecurrencePattern.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml;

namespace OfficeStandIn
{
    internal sealed class ExceptionData
    {
        public DateTime OriginalDate; // local start of the occurrence it replaces
        public bool Deleted;
        public DateTime Start;        // local
        public DateTime End;          // local
        /// <summary>
        /// Outlook exceptions can also change fields such as busy status, reminder and attachments.
        /// Here only the times, subject, location and body can differ from the master.
        /// </summary>
        public string Subject;        // null: as the master
        public string Location;
        public string Body;

        public ExceptionData Clone() { return (ExceptionData)MemberwiseClone(); }
    }

    internal sealed class RecurrenceData
    {
        public const int EndByDate = 0, EndAfterOccurrences = 1, NoEnd = 2;
        public static readonly DateTime NoEndDateValue = new DateTime(4500, 12, 31);

        public int Type = 1;          // 0 daily, 1 weekly, 2 monthly, 3 monthNth, 5 yearly, 6 yearNth
        public int Interval = 1;
        public int DayOfWeekMask;     // Sunday 1 ... Saturday 64
        public int DayOfMonth;
        public int MonthOfYear;
        public int Instance;          // 1-4, 5 = last
        public DateTime PatternStartDate; // local
        public DateTime PatternEndDate = NoEndDateValue;
        public int EndKind = NoEnd;
        public int Occurrences;
        public List<ExceptionData> Exceptions = new List<ExceptionData>();

        public RecurrenceData Clone()
        {
            var r = (RecurrenceData)MemberwiseClone();
            r.Exceptions = Exceptions.Select(e => e.Clone()).ToList();
            return r;
        }

        public List<ExceptionData> SortedExceptions()
        {
            return Exceptions.OrderBy(e => e.OriginalDate).ToList();
        }

        /// <summary>Original start times (local) of the occurrences, in order, up to and including the
        /// day of 'until'.</summary>
        public List<DateTime> Expand(TimeSpan timeOfDay, DateTime until)
        {
            var result = new List<DateTime>();
            DateTime start = PatternStartDate.Date;
            DateTime last = until.Date;
            if (EndKind == EndByDate && PatternEndDate.Date < last) last = PatternEndDate.Date;
            int interval = Interval < 1 ? 1 : Interval;
            int count = 0;
            int limit = EndKind == EndAfterOccurrences ? Occurrences : int.MaxValue;
            Func<DateTime, bool> add = d =>
            {
                if (d < start) return true;
                if (d > last || count >= limit) return false;
                result.Add(d + timeOfDay);
                count++;
                return true;
            };
            int mask = DayOfWeekMask != 0 ? DayOfWeekMask : 1 << (int)start.DayOfWeek;

            switch (Type)
            {
                case 0: // daily; with a weekday mask, every masked day
                    for (var d = start; d <= last && count < limit; d = d.AddDays(DayOfWeekMask != 0 ? 1 : interval))
                    {
                        if (DayOfWeekMask != 0 && (DayOfWeekMask & (1 << (int)d.DayOfWeek)) == 0) continue;
                        if (!add(d)) break;
                    }
                    break;
                case 1: // weekly
                    for (var week = start.AddDays(-(int)start.DayOfWeek); week <= last && count < limit; week = week.AddDays(7 * interval))
                    {
                        bool go = true;
                        for (int dow = 0; dow < 7 && go; dow++)
                            if ((mask & (1 << dow)) != 0) go = add(week.AddDays(dow));
                        if (!go) break;
                    }
                    break;
                case 2: // monthly on a day
                case 5: // yearly on a day
                    {
                        int dom = DayOfMonth != 0 ? DayOfMonth : start.Day;
                        int step = Type == 2 ? interval : 12 * (interval >= 12 && interval % 12 == 0 ? interval / 12 : interval);
                        var first = Type == 2 ? new DateTime(start.Year, start.Month, 1)
                                              : new DateTime(start.Year, MonthOfYear != 0 ? MonthOfYear : start.Month, 1);
                        for (var month = first; month <= last && count < limit; month = month.AddMonths(step))
                        {
                            var d = month.AddDays(Math.Min(dom, DateTime.DaysInMonth(month.Year, month.Month)) - 1);
                            if (!add(d)) break;
                        }
                    }
                    break;
                case 3: // monthly on the nth weekday
                case 6: // yearly on the nth weekday
                    {
                        int step = Type == 3 ? interval : 12 * (interval >= 12 && interval % 12 == 0 ? interval / 12 : interval);
                        var first = Type == 3 ? new DateTime(start.Year, start.Month, 1)
                                              : new DateTime(start.Year, MonthOfYear != 0 ? MonthOfYear : start.Month, 1);
                        for (var month = first; month <= last && count < limit; month = month.AddMonths(step))
                        {
                            var days = Enumerable.Range(0, DateTime.DaysInMonth(month.Year, month.Month))
                                .Select(i => month.AddDays(i)).Where(d => (mask & (1 << (int)d.DayOfWeek)) != 0).ToList();
                            if (days.Count == 0) continue;
                            int n = Instance < 1 ? 1 : Instance;
                            var day = n >= 5 || n > days.Count ? days[days.Count - 1] : days[n - 1];
                            if (!add(day)) break;
                        }
                    }
                    break;
                default:
                    throw Errors.Invalid("unsupported recurrence type " + Type);
            }
            return result;
        }

        /// <summary>The last occurrence date of a pattern that ends after a number of occurrences.</summary>
        public DateTime LastOccurrence(TimeSpan timeOfDay)
        {
            var dates = Expand(timeOfDay, PatternStartDate.AddYears(200));
            return dates.Count == 0 ? PatternStartDate.Date : dates[dates.Count - 1].Date;
        }

        // ------------------------------------------------------------------ XML (local times)

        public static RecurrenceData FromXml(XmlElement e)
        {
            // Outlook stores a series in a binary recurrence property. This stub reads and writes
            // it as XML attributes that hold local times instead.
            Func<string, string> a = n => e.HasAttribute(n) ? e.GetAttribute(n) : null;
            var r = new RecurrenceData
            {
                Type = StoreData.ParseInt(a("type") ?? "1"),
                Interval = StoreData.ParseInt(a("interval") ?? "1"),
                DayOfWeekMask = StoreData.ParseInt(a("dayOfWeekMask") ?? "0"),
                DayOfMonth = StoreData.ParseInt(a("dayOfMonth") ?? "0"),
                MonthOfYear = StoreData.ParseInt(a("monthOfYear") ?? "0"),
                Instance = StoreData.ParseInt(a("instance") ?? "0"),
                PatternStartDate = StoreData.ParseLocal(a("patternStartDate") ?? throw new FormatException("<recurrence> needs patternStartDate"))
            };
            if (r.Type == 1 && r.DayOfWeekMask == 0) r.DayOfWeekMask = 1 << (int)r.PatternStartDate.DayOfWeek;
            if (a("occurrences") != null)
            {
                r.EndKind = EndAfterOccurrences;
                r.Occurrences = StoreData.ParseInt(a("occurrences"));
            }
            else if (a("patternEndDate") != null)
            {
                r.EndKind = EndByDate;
                r.PatternEndDate = StoreData.ParseLocal(a("patternEndDate"));
            }
            foreach (XmlElement x in e.SelectNodes("exception"))
            {
                Func<string, string> b = n => x.HasAttribute(n) ? x.GetAttribute(n) : null;
                var ex = new ExceptionData
                {
                    OriginalDate = StoreData.ParseLocal(b("originalDate") ?? throw new FormatException("<exception> needs originalDate")),
                    Deleted = string.Equals(b("deleted"), "true", StringComparison.OrdinalIgnoreCase),
                    Subject = b("subject"),
                    Location = b("location"),
                    Body = b("body")
                };
                ex.Start = b("start") != null ? StoreData.ParseLocal(b("start")) : ex.OriginalDate;
                ex.End = b("end") != null ? StoreData.ParseLocal(b("end")) : ex.Start;
                r.Exceptions.Add(ex);
            }
            return r;
        }

        public void WriteXml(XmlWriter w)
        {
            Action<string, int> i = (n, v) => w.WriteAttributeString(n, v.ToString(CultureInfo.InvariantCulture));
            w.WriteStartElement("recurrence");
            i("type", Type);
            i("interval", Interval);
            if (DayOfWeekMask != 0) i("dayOfWeekMask", DayOfWeekMask);
            if (DayOfMonth != 0) i("dayOfMonth", DayOfMonth);
            if (MonthOfYear != 0) i("monthOfYear", MonthOfYear);
            if (Instance != 0) i("instance", Instance);
            w.WriteAttributeString("patternStartDate", StoreData.FormatDate(PatternStartDate, false));
            if (EndKind == EndAfterOccurrences) i("occurrences", Occurrences);
            else if (EndKind == EndByDate) w.WriteAttributeString("patternEndDate", StoreData.FormatDate(PatternEndDate, false));
            foreach (var ex in SortedExceptions())
            {
                w.WriteStartElement("exception");
                w.WriteAttributeString("originalDate", StoreData.FormatDate(ex.OriginalDate, false));
                if (ex.Deleted)
                {
                    w.WriteAttributeString("deleted", "true");
                }
                else
                {
                    w.WriteAttributeString("start", StoreData.FormatDate(ex.Start, false));
                    w.WriteAttributeString("end", StoreData.FormatDate(ex.End, false));
                    if (ex.Subject != null) w.WriteAttributeString("subject", ex.Subject);
                    if (ex.Location != null) w.WriteAttributeString("location", ex.Location);
                    if (ex.Body != null) w.WriteAttributeString("body", ex.Body);
                }
                w.WriteEndElement();
            }
            w.WriteEndElement();
        }
    }
}
