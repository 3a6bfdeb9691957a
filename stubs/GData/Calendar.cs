// Part of the stand-in for Google's data API (see Client.cs): calendars and their events.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Google.GData.Client;
using Google.GData.Extensions;

namespace Google.GData.Calendar
{
    public class CalendarEntry : AtomEntry
    {
        public string TimeZone { get; set; }
        public Where Location { get; set; }
        public bool Hidden { get; set; }
    }

    public class EventEntry : AtomEntry
    {
        public class EventStatus
        {
            public static readonly EventStatus CONFIRMED = new EventStatus { Value = "http://schemas.google.com/g/2005#event.confirmed" };
            public string Value { get; set; }
            public override string ToString() { return Value; }
        }

        public EventStatus Status { get; set; } = new EventStatus { Value = EventStatus.CONFIRMED.Value };
        public ExtensionList ExtensionElements { get; set; } = new ExtensionList();
        public ExtensionCollection<Where> Locations { get; set; } = new ExtensionCollection<Where>();
        public ExtensionCollection<When> Times { get; set; } = new ExtensionCollection<When>();
        public ExtensionCollection<Reminder> Reminders { get; set; } = new ExtensionCollection<Reminder>();
        public ExtensionCollection<Who> Participants { get; set; } = new ExtensionCollection<Who>();
    }

    public class EventFeed : Feed<EventEntry>
    {
        public EventFeed(IEnumerable<EventEntry> entries) : base(entries) { }
    }

    public class EventQuery
    {
        public EventQuery(string uri) { Uri = uri; }
        public string Uri { get; private set; }
        public DateTime StartTime { get; set; }
    }

    public class CalendarService
    {
        const string OwnCalendars = Account.Feeds + "calendar/feeds/default/owncalendars/full";
        static readonly Regex EventFeed = new Regex(@"calendar/feeds/([^/]+)/private/full");

        /// <summary>
        /// The application name is dropped here, while the real service keeps it and sends it in
        /// the user agent of its requests.
        /// </summary>
        public CalendarService(string applicationName) { }
        public GAuthSubRequestFactory RequestFactory { get; set; }

        Account Authorized() { return Account.Authorized(RequestFactory?.Token); }

        static List<EventEntry> Events(Account account, string feedUri)
        {
            var m = EventFeed.Match(feedUri ?? "");
            List<EventEntry> events;
            if (!m.Success || !account.Events.TryGetValue(m.Groups[1].Value, out events))
                throw new GDataRequestException("No such calendar: " + feedUri);
            return events;
        }

        /// <summary>On the own-calendars feed, creates a calendar; on a calendar's event feed, adds
        /// an event. The account stamps Updated with its own clock.</summary>
        public TEntry Insert<TEntry>(Uri feedUri, TEntry entry) where TEntry : AtomEntry
        {
            var account = Authorized();
            string uri = feedUri.AbsoluteUri.TrimEnd('/');
            string id = Account.NewId();
            if (entry is CalendarEntry calendar && uri == OwnCalendars)
            {
                account.Calendars.Add(calendar);
                account.Events[id] = new List<EventEntry>();
            }
            else if (entry is EventEntry evnt)
                Events(account, uri).Add(evnt);
            else
                throw new GDataRequestException("Cannot insert into " + uri);
            entry.Id = new AtomId { AbsoluteUri = uri + "/" + id };
            entry.Updated = entry.Published = DateTime.Now;
            account.Save();
            return entry;
        }

        /// <summary>The calendar's events that start at or after StartTime.</summary>
        public EventFeed Query(EventQuery query)
        {
            // Every matching event comes back at once, while the real service returns a page of
            // entries with a link to the next page.
            return new EventFeed(Events(Authorized(), query.Uri).Where(e => e.Times.Count > 0 && e.Times[0].StartTime >= query.StartTime));
        }

        public AtomEntry Get(string entryUri)
        {
            var entry = Authorized().Events.Values.SelectMany(e => e).FirstOrDefault(e => e.Id.AbsoluteUri == entryUri);
            if (entry == null)
                throw new GDataRequestException("No such entry: " + entryUri);
            return entry;
        }

        public EventEntry Update(EventEntry entry)
        {
            var account = Authorized();
            var events = account.Events.Values.FirstOrDefault(list => list.Any(e => e.Id.AbsoluteUri == entry.Id?.AbsoluteUri));
            if (events == null)
                throw new GDataRequestException("No such entry: " + entry.Id?.AbsoluteUri);
            events[events.FindIndex(e => e.Id.AbsoluteUri == entry.Id.AbsoluteUri)] = entry;
            entry.Updated = DateTime.Now;
            account.Save();
            return entry;
        }
    }
}
