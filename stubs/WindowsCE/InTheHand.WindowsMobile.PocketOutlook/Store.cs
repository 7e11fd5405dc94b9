// Stand-in for the device's Pocket Outlook database: the appointments of InTheHand.WindowsMobile.PocketOutlook,
// kept in the file \Flashdisk\User\PocketOutlook.xml (the device's user folder). It is read at first use
// and written after each change; each change raises the collection's item event.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Xml.Linq;

namespace InTheHand.WindowsMobile.PocketOutlook
{
    internal static class Store
    {
        private const string FileName = @"\Flashdisk\User\PocketOutlook.xml";
        internal static readonly AppointmentCollection Items = new AppointmentCollection();
        private static List<Appointment> list;
        private static int lastId;

        internal static List<Appointment> Appointments
        {
            get
            {
                if (list == null) Load();
                return list;
            }
        }

        internal static Appointment Find(ItemId id)
        {
            foreach (Appointment a in Appointments)
                if (a.id.Equals(id)) return a;
            return null;
        }

        internal static void Update(Appointment a)
        {
            bool added = a.id == null || !Appointments.Contains(a);
            if (added)
            {
                a.id = new ItemId(++lastId);
                list.Add(a);
            }
            Save();
            // Only changes made through this Store in this process raise the item events here,
            // while the library takes them from device database notifications, which also report
            // changes made by other programs.
            if (added) Items.OnAdded(a.id); else Items.OnChanged(a.id);
        }

        internal static void Delete(Appointment a)
        {
            if (!Appointments.Remove(a)) throw new InvalidOperationException("The appointment is not in the store.");
            Save();
            Items.OnDeleted(a.id);
        }

        private static void Load()
        {
            list = new List<Appointment>();
            if (!File.Exists(FileName)) return;
            XElement root = XElement.Load(FileName);
            lastId = (int)root.Attribute("LastId");
            foreach (XElement e in root.Elements("Appointment"))
            {
                Appointment a = Appointment.FromXml(e);
                a.id = new ItemId((int)e.Attribute("Id"));
                list.Add(a);
            }
        }

        private static void Save()
        {
            XElement root = new XElement("PocketOutlook", new XAttribute("LastId", lastId));
            foreach (Appointment a in list)
            {
                XElement e = a.ToXml();
                e.Add(new XAttribute("Id", a.id.Value));
                root.Add(e);
            }
            Directory.CreateDirectory(Path.GetDirectoryName(FileName));
            // The whole list is written out again after every single Update or Delete, while the
            // library saves only the item concerned to the device database.
            root.Save(FileName);
        }

        internal static string Text(DateTime d) { return d.ToString("s", CultureInfo.InvariantCulture); }
        internal static DateTime Date(XAttribute a) { return DateTime.Parse(a.Value, CultureInfo.InvariantCulture); }
    }

    public partial class Appointment
    {
        internal XElement ToXml()
        {
            XElement e = new XElement("Appointment",
                new XAttribute("Subject", Subject), new XAttribute("Location", Location), new XAttribute("Body", Body),
                new XAttribute("Categories", Categories), new XAttribute("Start", Store.Text(Start)), new XAttribute("End", Store.Text(End)),
                new XAttribute("AllDayEvent", AllDayEvent), new XAttribute("BusyStatus", BusyStatus), new XAttribute("Sensitivity", Sensitivity),
                new XAttribute("MeetingStatus", MeetingStatus), new XAttribute("ReminderSet", ReminderSet),
                new XAttribute("ReminderMinutesBeforeStart", ReminderMinutesBeforeStart), new XAttribute("ReminderLed", ReminderLed),
                new XAttribute("ReminderDialog", ReminderDialog), new XAttribute("ReminderRepeat", ReminderRepeat),
                new XAttribute("ReminderSound", ReminderSound), new XAttribute("ReminderVibrate", ReminderVibrate),
                new XAttribute("BodyInk", Convert.ToBase64String(BodyInk)));
            if (Pattern != null && Pattern.Active) e.Add(Pattern.ToXml());
            return e;
        }

        internal static Appointment FromXml(XElement e)
        {
            Appointment a = new Appointment();
            a.Subject = (string)e.Attribute("Subject");
            a.Location = (string)e.Attribute("Location");
            a.Body = (string)e.Attribute("Body");
            a.Categories = (string)e.Attribute("Categories");
            a.Start = Store.Date(e.Attribute("Start"));
            a.End = Store.Date(e.Attribute("End"));
            a.AllDayEvent = (bool)e.Attribute("AllDayEvent");
            a.BusyStatus = (BusyStatus)Enum.Parse(typeof(BusyStatus), (string)e.Attribute("BusyStatus"));
            a.Sensitivity = (Sensitivity)Enum.Parse(typeof(Sensitivity), (string)e.Attribute("Sensitivity"));
            a.MeetingStatus = (MeetingStatus)Enum.Parse(typeof(MeetingStatus), (string)e.Attribute("MeetingStatus"));
            a.ReminderSet = (bool)e.Attribute("ReminderSet");
            a.ReminderMinutesBeforeStart = (int)e.Attribute("ReminderMinutesBeforeStart");
            a.ReminderLed = (bool)e.Attribute("ReminderLed");
            a.ReminderDialog = (bool)e.Attribute("ReminderDialog");
            a.ReminderRepeat = (bool)e.Attribute("ReminderRepeat");
            a.ReminderSound = (bool)e.Attribute("ReminderSound");
            a.ReminderVibrate = (bool)e.Attribute("ReminderVibrate");
            a.BodyInk = Convert.FromBase64String((string)e.Attribute("BodyInk"));
            XElement p = e.Element("Recurrence");
            if (p != null) a.RecurrencePattern.FromXml(p);
            return a;
        }
    }

    public partial class AppointmentRecurrence
    {
        internal XElement ToXml()
        {
            XElement e = new XElement("Recurrence",
                new XAttribute("Type", (int)RecurrenceType), new XAttribute("Interval", Interval), new XAttribute("DaysOfWeekMask", (int)DaysOfWeekMask),
                new XAttribute("DayOfMonth", DayOfMonth), new XAttribute("MonthOfYear", (int)MonthOfYear), new XAttribute("Instance", (int)Instance),
                new XAttribute("StartDate", Store.Text(startDate)), new XAttribute("StartTime", Store.Text(startTime)),
                new XAttribute("Duration", duration.Ticks), new XAttribute("End", end), new XAttribute("Count", count),
                new XAttribute("EndDate", Store.Text(endDate)));
            foreach (RecurrenceException x in exceptions.List)
            {
                XElement xe = new XElement("Exception", new XAttribute("OriginalDate", Store.Text(x.OriginalDate)), new XAttribute("Deleted", x.Deleted));
                if (!x.Deleted) xe.Add(x.Item.ToXml());
                e.Add(xe);
            }
            return e;
        }

        internal void FromXml(XElement e)
        {
            RecurrenceType = (RecurrenceType)(int)e.Attribute("Type");
            Interval = (int)e.Attribute("Interval");
            DaysOfWeekMask = (DaysOfWeek)(int)e.Attribute("DaysOfWeekMask");
            DayOfMonth = (int)e.Attribute("DayOfMonth");
            MonthOfYear = (Month)(int)e.Attribute("MonthOfYear");
            Instance = (WeekOfMonth)(int)e.Attribute("Instance");
            startDate = Store.Date(e.Attribute("StartDate"));
            startTime = Store.Date(e.Attribute("StartTime"));
            duration = new TimeSpan((long)e.Attribute("Duration"));
            end = (EndKind)Enum.Parse(typeof(EndKind), (string)e.Attribute("End"));
            count = (int)e.Attribute("Count");
            endDate = Store.Date(e.Attribute("EndDate"));
            foreach (XElement xe in e.Elements("Exception"))
            {
                DateTime original = Store.Date(xe.Attribute("OriginalDate"));
                Appointment item = Occurrence(original);
                XElement ie = xe.Element("Appointment");
                if (ie != null)
                {
                    Appointment saved = Appointment.FromXml(ie);
                    item.CopyFrom(saved);
                    item.Start = saved.Start;
                    item.End = saved.End;
                }
                SetException(original, item, (bool)xe.Attribute("Deleted"));
            }
        }
    }
}
