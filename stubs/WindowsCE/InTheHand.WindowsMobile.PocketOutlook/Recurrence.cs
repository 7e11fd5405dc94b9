// Stand-in for the recurrence part of InTheHand.WindowsMobile.PocketOutlook: the pattern of a series,
// which computes its occurrences (every type, interval, weekday mask, day of month, Nth weekday with 5 as
// the last, month of year) counted from PatternStartDate; setting Occurrences gives PatternEndDate (the
// date of that occurrence) and setting PatternEndDate gives Occurrences. Exceptions are kept per original
// date.
using System;
using System.Collections;
using System.Collections.Generic;

namespace InTheHand.WindowsMobile.PocketOutlook
{
    // The device library spells some values in two ways; both names stand for the same value.
    public enum RecurrenceType { Daily = 0, Weekly = 1, Monthly = 2, MonthNth = 3, MonthlyNth = 3, Yearly = 5, YearNth = 6, YearlyNth = 6 }

    [Flags]
    public enum DaysOfWeek { Sunday = 1, Monday = 2, Tuesday = 4, Wednesday = 8, Thursday = 16, Friday = 32, Saturday = 64 }

    public enum WeekOfMonth { First = 1, Second = 2, Third = 3, Fourth = 4, Fifth = 5, Last = 5 }

    public enum Month { January = 1, February, March, April, May, June, July, August, September, October, November, December }

    public class Recurrence
    {
        private RecurrenceType type;
        private int interval = 1;
        private DaysOfWeek daysOfWeek;
        private int dayOfMonth = 1;
        private Month monthOfYear = Month.January;
        private WeekOfMonth instance = WeekOfMonth.First;

        internal virtual void Touch() { }

        public RecurrenceType RecurrenceType { get { return type; } set { Touch(); type = value; } }
        public int Interval { get { return interval; } set { Touch(); interval = value; } }
        public DaysOfWeek DaysOfWeekMask { get { return daysOfWeek; } set { Touch(); daysOfWeek = value; } }
        public int DayOfMonth { get { return dayOfMonth; } set { Touch(); dayOfMonth = value; } }
        public Month MonthOfYear { get { return monthOfYear; } set { Touch(); monthOfYear = value; } }
        public WeekOfMonth Instance { get { return instance; } set { Touch(); instance = value; } }
    }

    public partial class AppointmentRecurrence : Recurrence
    {
        private enum EndKind { None, Count, Date }

        private readonly Appointment owner;
        private readonly RecurrenceExceptionCollection exceptions = new RecurrenceExceptionCollection();
        internal bool Active;
        private DateTime startDate, startTime, endDate;
        private TimeSpan duration;
        private EndKind end;
        private int count;

        internal AppointmentRecurrence(Appointment owner) { this.owner = owner; }

        /// <summary>The first change makes the series; it starts on the appointment's start.</summary>
        internal override void Touch()
        {
            if (Active) return;
            Active = true;
            startDate = owner.Start.Date;
            startTime = owner.Start;
            duration = owner.End - owner.Start;
        }

        public DateTime PatternStartDate { get { return startDate; } set { Touch(); startDate = value.Date; } }
        public DateTime PatternStartTime { get { return startTime; } set { Touch(); startTime = value; } }
        public DateTime PatternEndTime { get { return startTime.Add(duration); } }
        public TimeSpan Duration { get { return duration; } set { Touch(); duration = value; } }
        public RecurrenceExceptionCollection Exceptions { get { return exceptions; } }

        public bool NoEndDate
        {
            get { return end == EndKind.None; }
            set
            {
                Touch();
                if (value) end = EndKind.None;
                else if (end == EndKind.None) { end = EndKind.Count; count = 1; }
            }
        }

        public int Occurrences
        {
            get
            {
                if (end == EndKind.Count) return count;
                if (end == EndKind.None) return 0;
                int n = 0;
                foreach (DateTime d in Dates())
                {
                    if (d > endDate) break;
                    n++;
                }
                return n;
            }
            set { Touch(); end = EndKind.Count; count = value; }
        }

        public DateTime PatternEndDate
        {
            get
            {
                if (end == EndKind.Date) return endDate;
                if (end == EndKind.None) return DateTime.MaxValue.Date;
                int n = 0;
                foreach (DateTime d in Dates())
                    if (++n >= count) return d;
                throw new InvalidOperationException("The pattern has fewer than " + count + " occurrences.");
            }
            set { Touch(); end = EndKind.Date; endDate = value.Date; }
        }

        /// <summary>Makes the appointment a single one again; its exceptions are dropped.</summary>
        public void Clear()
        {
            Active = false;
            end = EndKind.None;
            exceptions.List.Clear();
        }

        /// <summary>The occurrence that starts at this time (an exception) or on this day of the pattern.</summary>
        public Appointment GetOccurrence(DateTime date)
        {
            foreach (RecurrenceException e in exceptions.List)
                if (!e.Deleted && (e.AppointmentItem.Start == date || e.OriginalDate == date.Date)) return e.AppointmentItem;
            foreach (DateTime d in Dates())
            {
                if (d > date.Date) break;
                if (d == date.Date && exceptions.Find(d) == null) return Occurrence(d);
            }
            throw new ArgumentException("The series has no occurrence on " + date.ToString("yyyy-MM-dd") + ".");
        }

        internal Appointment Occurrence(DateTime originalDate)
        {
            Appointment a = new Appointment();
            a.CopyFrom(owner);
            a.Series = owner;
            a.OriginalDate = originalDate;
            a.Start = owner.AllDayEvent ? originalDate : originalDate.Add(startTime.TimeOfDay);
            a.End = a.Start.Add(owner.AllDayEvent ? owner.Duration : duration);
            return a;
        }

        internal void SetException(DateTime originalDate, Appointment item, bool deleted)
        {
            RecurrenceException e = exceptions.Find(originalDate);
            if (e == null)
            {
                e = new RecurrenceException(originalDate);
                int i = 0;
                while (i < exceptions.List.Count && exceptions.List[i].OriginalDate < originalDate) i++;
                exceptions.List.Insert(i, e);
            }
            e.Deleted = deleted;
            e.Item = item;
        }

        /// <summary>The pattern's days from PatternStartDate on, in order.</summary>
        internal IEnumerable<DateTime> Dates()
        {
            // This stub computes the occurrences itself, in memory, from the pattern's fields, and
            // stops before the year 9999; on the device, the Pocket Outlook store behind the
            // library works out the occurrences of a series.
            DateTime s = startDate;
            int n = Math.Max(1, Interval);
            switch (RecurrenceType)
            {
                case RecurrenceType.Daily:
                    for (DateTime d = s; d.Year < 9999; d = d.AddDays(n)) yield return d;
                    break;
                case RecurrenceType.Weekly:
                    for (DateTime w = s.AddDays(-(int)s.DayOfWeek); w.Year < 9999; w = w.AddDays(7 * n))
                        for (int i = 0; i < 7; i++)
                        {
                            DateTime d = w.AddDays(i);
                            if (d >= s && (DaysOfWeekMask & Day(d)) != 0) yield return d;
                        }
                    break;
                case RecurrenceType.Monthly:
                case RecurrenceType.MonthNth:
                    for (DateTime m = new DateTime(s.Year, s.Month, 1); m.Year < 9999; m = m.AddMonths(n))
                    {
                        DateTime d = RecurrenceType == RecurrenceType.Monthly ? DayIn(m) : NthIn(m);
                        if (d >= s) yield return d;
                    }
                    break;
                default:
                    for (DateTime m = new DateTime(s.Year, (int)MonthOfYear, 1); m.Year < 9999; m = m.AddYears(1))
                    {
                        DateTime d = RecurrenceType == RecurrenceType.Yearly ? DayIn(m) : NthIn(m);
                        if (d >= s) yield return d;
                    }
                    break;
            }
        }

        private static DaysOfWeek Day(DateTime d) { return (DaysOfWeek)(1 << (int)d.DayOfWeek); }

        /// <summary>DayOfMonth of the month; the month's last day where it is shorter.</summary>
        private DateTime DayIn(DateTime month)
        {
            int days = DateTime.DaysInMonth(month.Year, month.Month);
            return month.AddDays(Math.Max(1, Math.Min(DayOfMonth, days)) - 1);
        }

        /// <summary>The Instance-th day of the month whose weekday is in the mask; 5 is the last one.
        /// A month without it gives MinValue.</summary>
        private DateTime NthIn(DateTime month)
        {
            List<DateTime> days = new List<DateTime>();
            for (DateTime d = month; d.Month == month.Month; d = d.AddDays(1))
                if ((DaysOfWeekMask & Day(d)) != 0) days.Add(d);
            int i = Instance == WeekOfMonth.Last ? days.Count - 1 : (int)Instance - 1;
            return i >= 0 && i < days.Count ? days[i] : DateTime.MinValue;
        }
    }

    public class RecurrenceException
    {
        private readonly DateTime originalDate;
        internal Appointment Item;

        internal RecurrenceException(DateTime originalDate) { this.originalDate = originalDate; }

        /// <summary>The pattern day the occurrence had before it was changed or deleted.</summary>
        public DateTime OriginalDate { get { return originalDate; } }
        public bool Deleted { get; internal set; }
        public Appointment AppointmentItem { get { return Item; } }
    }

    /// <summary>A series' exceptions, ordered by original date.</summary>
    public class RecurrenceExceptionCollection : IEnumerable
    {
        internal readonly List<RecurrenceException> List = new List<RecurrenceException>();

        public int Count { get { return List.Count; } }
        public RecurrenceException this[int index] { get { return List[index]; } }
        public IEnumerator GetEnumerator() { return List.ToArray().GetEnumerator(); }

        internal RecurrenceException Find(DateTime originalDate)
        {
            foreach (RecurrenceException e in List)
                if (e.OriginalDate == originalDate.Date) return e;
            return null;
        }
    }
}
