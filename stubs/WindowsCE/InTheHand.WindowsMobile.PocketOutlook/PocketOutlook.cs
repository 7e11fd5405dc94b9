// Stand-in for the device library InTheHand.WindowsMobile.PocketOutlook (the Pocket Outlook appointment
// store): OutlookSession, its appointment collection with the item events, Appointment, ItemId and the
// enums, with the members the calendar (008) calls. The store is kept in a file under the device's user
// folder (Store.cs); recurrences are computed in Recurrence.cs.
using System;
using System.Collections;
using System.Collections.Generic;

namespace InTheHand.WindowsMobile.PocketOutlook
{
    public enum BusyStatus { Free = 0, Tentative = 1, Busy = 2, OutOfOffice = 3 }

    public enum Sensitivity { Normal = 0, Private = 2 }

    public enum MeetingStatus { Meeting = 1 }

    /// <summary>The store's identity of an item: ordered, and equal for the same item.</summary>
    public sealed class ItemId : IComparable
    {
        internal readonly int Value;

        internal ItemId(int value) { Value = value; }

        public int CompareTo(object obj)
        {
            ItemId other = obj as ItemId;
            return other == null ? 1 : Value.CompareTo(other.Value);
        }

        public override bool Equals(object obj)
        {
            ItemId other = obj as ItemId;
            return other != null && other.Value == Value;
        }

        public override int GetHashCode() { return Value; }

        public override string ToString() { return Value.ToString(); }
    }

    public class PimItemEventArgs : EventArgs
    {
        private readonly ItemId itemId;
        public PimItemEventArgs(ItemId itemId) { this.itemId = itemId; }
        public ItemId ItemId { get { return itemId; } }
    }

    public delegate void PimItemEventHandler(object sender, PimItemEventArgs e);

    public abstract class PimItem
    {
        internal ItemId id;

        /// <summary>Nothing until the item is first saved with Update.</summary>
        public ItemId ItemId { get { return GetId(); } }

        internal virtual ItemId GetId() { return id; }

        /// <summary>The stored item with this id, or Nothing when the store has none.</summary>
        public static PimItem FromItemId(ItemId itemId) { return Store.Find(itemId); }
    }

    public class OutlookSession
    {
        private readonly AppointmentFolder appointments = new AppointmentFolder();
        public AppointmentFolder Appointments { get { return appointments; } }
    }

    public class AppointmentFolder
    {
        public AppointmentCollection Items { get { return Store.Items; } }
    }

    /// <summary>The stored appointments. Saving, deleting and clearing raise the item events.</summary>
    public class AppointmentCollection : IEnumerable
    {
        public event PimItemEventHandler ItemAdded;
        public event PimItemEventHandler ItemChanged;
        public event PimItemEventHandler ItemDeleted;

        internal AppointmentCollection() { }

        public int Count { get { return Store.Appointments.Count; } }

        /// <summary>A new appointment; it joins the store when its Update is called.</summary>
        public Appointment AddNew() { return new Appointment(); }

        public void Clear()
        {
            foreach (Appointment a in Store.Appointments.ToArray()) a.Delete();
        }

        public IEnumerator GetEnumerator() { return Store.Appointments.ToArray().GetEnumerator(); }

        internal void OnAdded(ItemId id) { if (ItemAdded != null) ItemAdded(this, new PimItemEventArgs(id)); }
        internal void OnChanged(ItemId id) { if (ItemChanged != null) ItemChanged(this, new PimItemEventArgs(id)); }
        internal void OnDeleted(ItemId id) { if (ItemDeleted != null) ItemDeleted(this, new PimItemEventArgs(id)); }
    }

    public class RecipientCollection
    {
        private readonly List<string> list = new List<string>();
        public int Count { get { return list.Count; } }
        public void Remove(int index) { list.RemoveAt(index); }
    }

    /// <summary>
    /// An appointment, or one occurrence of a series (from GetOccurrence): saving or deleting an
    /// occurrence makes it an exception of its series and saves the series.
    /// </summary>
    public partial class Appointment : PimItem
    {
        internal Appointment Series;
        internal DateTime OriginalDate;
        internal AppointmentRecurrence Pattern;
        private byte[] bodyInk = new byte[0];
        private readonly RecipientCollection recipients = new RecipientCollection();

        public Appointment()
        {
            Subject = ""; Location = ""; Body = ""; Categories = "";
            Start = DateTime.Today; End = DateTime.Today;
        }

        public string Subject { get; set; }
        public string Location { get; set; }
        public string Body { get; set; }
        public string Categories { get; set; }
        public DateTime Start { get; set; }
        public DateTime End { get; set; }
        public bool AllDayEvent { get; set; }
        public BusyStatus BusyStatus { get; set; }
        public Sensitivity Sensitivity { get; set; }
        public MeetingStatus MeetingStatus { get; set; }
        public bool ReminderSet { get; set; }
        public int ReminderMinutesBeforeStart { get; set; }
        public bool ReminderLed { get; set; }
        public bool ReminderDialog { get; set; }
        public bool ReminderRepeat { get; set; }
        public bool ReminderSound { get; set; }
        public bool ReminderVibrate { get; set; }
        public RecipientCollection Recipients { get { return recipients; } }

        public byte[] BodyInk
        {
            get { return bodyInk; }
            set { bodyInk = value ?? new byte[0]; }
        }

        public TimeSpan Duration
        {
            get { return End - Start; }
            set { End = Start + value; }
        }

        /// <summary>An occurrence has the id of its series.</summary>
        internal override ItemId GetId() { return Series != null ? Series.id : id; }

        public bool IsRecurring { get { return Series != null || (Pattern != null && Pattern.Active); } }

        /// <summary>The pattern; setting one of its fields makes the appointment recurring.</summary>
        public AppointmentRecurrence RecurrencePattern
        {
            get
            {
                if (Series != null) return Series.RecurrencePattern;
                if (Pattern == null) Pattern = new AppointmentRecurrence(this);
                return Pattern;
            }
        }

        public void Update()
        {
            if (Series != null)
            {
                Series.RecurrencePattern.SetException(OriginalDate, this, false);
                Series.Update();
            }
            else Store.Update(this);
        }

        public void Delete()
        {
            if (Series != null)
            {
                Series.RecurrencePattern.SetException(OriginalDate, this, true);
                Series.Update();
            }
            else Store.Delete(this);
        }

        /// <summary>The texts and settings an occurrence takes over from its series.</summary>
        internal void CopyFrom(Appointment a)
        {
            Subject = a.Subject; Location = a.Location; Body = a.Body; Categories = a.Categories;
            BodyInk = a.BodyInk; AllDayEvent = a.AllDayEvent; BusyStatus = a.BusyStatus; Sensitivity = a.Sensitivity;
            ReminderSet = a.ReminderSet; ReminderMinutesBeforeStart = a.ReminderMinutesBeforeStart;
        }
    }
}
