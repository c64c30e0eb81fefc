// Stand-in for Microsoft Outlook (ProgId "Outlook.Application"), which this machine lacks: not
// Outlook. The calendar is kept in calendar.xml in the folder that OUTLOOK_STANDIN_FOLDER names
// (else in the user's application data), so what one run saves the next run finds. The inbox and
// the contacts are empty. Each call that changes something prints one line.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Xml.Serialization;

namespace Microsoft.Office.Interop.Outlook
{
	public enum OlItemType { olMailItem = 0, olAppointmentItem = 1, olContactItem = 2 }
	public enum OlDefaultFolders { olFolderInbox = 6, olFolderCalendar = 9, olFolderContacts = 10 }
	public enum OlMeetingStatus { olNonMeeting = 0, olMeeting = 1, olMeetingReceived = 3 }
	public enum OlBusyStatus { olFree = 0, olTentative = 1, olBusy = 2, olOutOfOffice = 3 }
	public enum OlInspectorClose { olSave = 0, olDiscard = 1, olPromptForSave = 2 }
	public enum OlMeetingRecipientType { olOrganizer = 0, olRequired = 1, olOptional = 2 }
	public enum OlSensitivity { olNormal = 0, olPersonal = 1, olPrivate = 2, olConfidential = 3 }

	[ProgId("Outlook.Application")]
	public class Application
	{
		private readonly NameSpace _session = new NameSpace();

		public NameSpace Session { get { return _session; } }

		public NameSpace GetNamespace(string Type) { return _session; }

		public object CreateItem(OlItemType ItemType)
		{
			if (ItemType != OlItemType.olAppointmentItem)
				throw new NotSupportedException("Die Outlook-Vertretung kennt nur Termine.");
			return new AppointmentItem();
		}

		public void Quit() { Console.WriteLine("Outlook: beendet"); }
	}

	public class NameSpace
	{
		/// <summary>
		/// Does nothing here: no profile is chosen and no dialog is shown.
		/// </summary>
		public void Logon(object Profile = null, object Password = null, object ShowDialog = null, object NewSession = null) { }

		public MAPIFolder GetDefaultFolder(OlDefaultFolders FolderType)
		{
			List<AppointmentItem> items = FolderType == OlDefaultFolders.olFolderCalendar ? Calendar.Load() : new List<AppointmentItem>();
			items.ForEach(i => i.Folder = items);
			return new MAPIFolder(items);
		}
	}

	public class MAPIFolder
	{
		internal MAPIFolder(IList items) { Items = new Items(items); }
		public Items Items { get; private set; }
	}

	public class Items : IEnumerable
	{
		private readonly IList _items;
		private int _next;
		internal Items(IList items) { _items = items; }

		public int Count { get { return _items.Count; } }
		public object this[object Index] { get { return _items[Convert.ToInt32(Index) - 1]; } }
		/// <summary>
		/// The filter is ignored and the result is always empty, unlike Outlook, which returns the
		/// items that match.
		/// </summary>
		public Items Restrict(string Filter) { return new Items(new List<object>()); }
		public object GetFirst() { _next = 0; return GetNext(); }
		public object GetNext() { return _next < _items.Count ? _items[_next++] : null; }
		/// <summary>By position, as Outlook does: deleting an item moves the next one into its place.</summary>
		public IEnumerator GetEnumerator() { for (int i = 0; i < _items.Count; i++) yield return _items[i]; }
	}

	/// <summary>The calendar file: the appointments that were saved.</summary>
	internal static class Calendar
	{
		private static string File
		{
			get
			{
				string folder = Environment.GetEnvironmentVariable("OUTLOOK_STANDIN_FOLDER");
				if (String.IsNullOrEmpty(folder))
					folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "OutlookStandIn");
				Directory.CreateDirectory(folder);
				return Path.Combine(folder, "calendar.xml");
			}
		}

		private static readonly XmlSerializer Serializer = new XmlSerializer(typeof(List<AppointmentItem>));

		internal static List<AppointmentItem> Load()
		{
			if (!System.IO.File.Exists(File))
				return new List<AppointmentItem>();
			using (StreamReader reader = new StreamReader(File))
				return (List<AppointmentItem>)Serializer.Deserialize(reader);
		}

		internal static void Change(AppointmentItem item, bool remove)
		{
			List<AppointmentItem> items = Load();
			items.RemoveAll(i => i.EntryID == item.EntryID);
			if (!remove)
				items.Add(item);
			using (StreamWriter writer = new StreamWriter(File))
				Serializer.Serialize(writer, items);
		}
	}

	public class AppointmentItem
	{
		/// <summary>
		/// The ID exists from construction, unlike Outlook, where a new item gets its EntryID only
		/// when it is first saved.
		/// </summary>
		public string EntryID = Guid.NewGuid().ToString("N");
		public OlMeetingStatus MeetingStatus;
		public string Subject;
		public string Body;
		public string Location;
		public string BillingInformation;
		public DateTime Start;
		public DateTime End;
		public int Duration;
		public bool ReminderSet;
		public int ReminderMinutesBeforeStart;
		public OlBusyStatus BusyStatus;
		public OlSensitivity Sensitivity;
		public bool IsOnlineMeeting;
		public bool AllDayEvent;
		public bool UnRead;
		private readonly Recipients _recipients = new Recipients();
		internal List<AppointmentItem> Folder;

		/// <summary>
		/// Recipients are not serialized, so an appointment loaded from the calendar file has none,
		/// unlike Outlook.
		/// </summary>
		[XmlIgnore]
		public Recipients Recipients { get { return _recipients; } }

		public void Save()
		{
			Calendar.Change(this, false);
			Console.WriteLine("Outlook: Termin '{0}' gespeichert", Subject);
		}

		public void Close(OlInspectorClose SaveMode)
		{
			// olPromptForSave asks nothing here and saves nothing, like olDiscard.
			if (SaveMode == OlInspectorClose.olSave)
				Save();
		}

		public void Delete()
		{
			Calendar.Change(this, true);
			if (Folder != null) Folder.Remove(this);
			Console.WriteLine("Outlook: Termin '{0}' gelöscht", Subject);
		}

		/// <summary>
		/// Only prints a line; no meeting request is sent.
		/// </summary>
		public void Send() { Console.WriteLine("Outlook: Besprechung '{0}' an {1} Teilnehmer gesendet", Subject, _recipients.List.Count); }
	}

	public class Recipients
	{
		internal readonly List<Recipient> List = new List<Recipient>();
		public Recipient Add(string Name) { Recipient r = new Recipient { Name = Name }; List.Add(r); return r; }
		/// <summary>
		/// Always true, unlike Outlook, which returns false when any name cannot be resolved.
		/// </summary>
		public bool ResolveAll() { return true; }
	}

	public class Recipient
	{
		public string Name { get; internal set; }
		public int Type { get; set; }
	}

	public class MailItem
	{
		public string MessageClass { get; set; }
		public string SenderName { get; set; }
		public string Subject { get; set; }
		public DateTime ReceivedTime { get; set; }
		public string Body { get; set; }
	}

	public class ContactItem
	{
		public string FullName { get; set; }
		public string Title { get; set; }
		public DateTime Birthday { get; set; }
		public string CompanyName { get; set; }
		public string Department { get; set; }
		public string Body { get; set; }
		public string FileAs { get; set; }
		public string Email1Address { get; set; }
		public string BusinessHomePage { get; set; }
		public string MailingAddress { get; set; }
		public string BusinessAddress { get; set; }
		public string OfficeLocation { get; set; }
		public string Subject { get; set; }
		public string JobTitle { get; set; }
	}
}
