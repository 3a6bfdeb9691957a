/*
 * Keeps events in step between a PCR backend, reached over HTTP at the gsync.exe endpoint under a
 * base URL, and one Google Calendar, using the GData client with AuthSub tokens. A caller builds a
 * Calendar, supplies a token through SetAuthToken or ExchangeForPermanentToken, and then calls
 * SyncEvents. SyncEvents creates the calendar if no link is given, reads Google entries and sorts
 * them by their pcrid extended property, reads PCR events as JSON and compares timestamps where
 * both sides changed. It then pushes the PCR side to Google, posts the Google side to PCR as XML
 * and records the sync. The four event lists are instance state: SyncEvents fills them, and
 * SyncEventsToGoogle and SyncEventsToPCR read them.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Net;
using System.IO;
using System.Xml.Serialization;
using Google.GData.Calendar;
using Google.GData.Client;
using System.Globalization;
using System.Linq;
using Google.GData.Extensions;
using System.Collections.Specialized;
using System.Security;

namespace PCRGoogle
{
    /// <summary>
    /// Reminder offset for an event, split into days, hours and minutes; when converting to Google,
    /// an alarmType of exactly "Email" becomes an email reminder and any other value becomes an
    /// alert.
    /// </summary>
    public class Alarm
    {
        public Int32 days { get; set; }
        public Int32 hours { get; set; }
        public Int32 minutes { get; set; }
        public string alarmType { get; set; }
    }


    /// <summary>
    /// One participant; status is copied as a raw string into a Who.AttendeeStatus value in both
    /// directions.
    /// </summary>
    public class Attendee
    {
        public string name { get; set; }
        public string email { get; set; }
        public string status { get; set; }
    }

    /// <summary>
    /// Event shape of the PCR JSON, with every date held as a string. An empty googleId marks an
    /// event not yet on Google. lastModified is parsed with the "s" sortable pattern in SyncEvents
    /// but with Convert.ToDateTime in ConvertToGoogleEventEntry.
    /// </summary>
    public class PCREvent
    {
        public string pcrId { get; set; }
        public string googleId { get; set; }
        public string user { get; set; }
        public string startDate { get; set; }
        public string endDate { get; set; }
        public string title { get; set; }
        public string location { get; set; }
        public string description { get; set; }
        public string recurringId { get; set; }
        public string lastModified { get; set; }
        public string isActive { get; set; }
        public string organizer { get; set; }
        public Alarm alarm { get; set; }
        public Attendee[] attendees;
    }

    /// <summary>
    /// Root of the retrieveevents JSON; the single "update" array carries every PCR event, both new
    /// ones and ones already linked to Google.
    /// </summary>
    public class PCREvents
    {
        public PCREvent[] update;
    }

    /// <summary>
    /// Holds the connection settings and per-run event lists for one user's sync; SyncEvents is the
    /// entry point that drives the private steps in order.
    /// </summary>
    public class Calendar
    {
        /// <summary>
        /// Application name passed to the AuthSub request factory and, through it, to the
        /// CalendarService.
        /// </summary>
        private const String APPNAME = "DorsaVo-1.0";
        string _token;
        string _username;
        string _pcrid;
        string _dbname;
        /// <summary>
        /// Calendar id placed into the feed URL by GetCalendarUrl; it is either passed to
        /// SyncEvents or cut from a newly created calendar's Id.
        /// </summary>
        string _calendarLink;
        CalendarEntry _calendar;
        string _gsyncUrl;
        CalendarService _calendarService;
        /// <summary>
        /// Google entries without a pcrid property, sent to PCR as new events.
        /// </summary>
        List<EventEntry> GoogleNewEvents;
        /// <summary>
        /// Google entries that carry a pcrid, keyed by that id; SyncEvents removes an entry when
        /// the PCR copy is newer, so it is not sent back.
        /// </summary>
        Dictionary<string, EventEntry> GoogleUpdateEvents;
        /// <summary>
        /// PCR events with an empty googleId, which are inserted into Google.
        /// </summary>
        List<PCREvent> PCRNewEvents;
        /// <summary>
        /// PCR events already linked to Google that should overwrite the Google copy.
        /// </summary>
        List<PCREvent> PCRUpdateEvents;
        DateTime lastSync;
        /// <summary>
        /// The minChangeDate of the current run, reported to PCR by SaveCalendarId.
        /// </summary>
        DateTime syncStartDate;


        /// <summary>
        /// A username of the form "name|db" is split, so "ann|sales" gives _username "ann" and
        /// _dbname "sales", and any further pieces are ignored. Without a pipe, _dbname stays null,
        /// and the new calendar's title gets nothing after its prefix.
        /// </summary>
        public Calendar(string username, string pcrid, string baseurl)
        {
            var usernamepieces = username.Split('|');
            if (usernamepieces.Length > 1)
            {
                _username = usernamepieces[0];
                _dbname = usernamepieces[1];
            }
            else
            {
                _username = username;
            }
            _pcrid = pcrid;
            // The base URL is joined as-is, so a trailing slash on baseurl would produce
            // "//gsync.exe".
            _gsyncUrl = baseurl + "/gsync.exe";
            GoogleNewEvents = new List<EventEntry>();
            GoogleUpdateEvents = new Dictionary<string, EventEntry>();
            PCRNewEvents = new List<PCREvent>();
            PCRUpdateEvents = new List<PCREvent>();
        }

        public string GetAuthorizationUrl(String returnUrl)
        {
            returnUrl = returnUrl.Replace("http://", "https://");
            var url = Google.GData.Client.AuthSubUtil.getRequestUrl(returnUrl, "http://www.google.com/calendar/feeds/ http://www.google.com/m8/feeds/", false, true);
            return url;
        }

        /// <summary>
        /// Trades the one-time AuthSub token for a session token using a null private key, meaning
        /// unsigned requests. It also stores the session token, but GetCalendarService copies the
        /// token only when it first builds the service.
        /// </summary>
        public string ExchangeForPermanentToken(string token)
        {
            _token = Google.GData.Client.AuthSubUtil.exchangeForSessionToken(token, null);
            return _token;
        }

        /// <summary>
        /// Stores the token without checking it and always returns true; it must be called before
        /// the first GetCalendarService call to take effect.
        /// </summary>
        public bool SetAuthToken(String permanentToken)
        {
            _token = permanentToken;
            return true;
        }

        /// <summary>
        /// Returns false when any step before the two push stages throws, such as calendar
        /// creation, the Google query or the PCR fetch. It also returns false when the push to
        /// Google fails, and true otherwise.
        /// </summary>
        public bool SyncEvents(string calendarLink, DateTime minChangeDate, string timezone, string location, string calDescription)
        {
            try
            {
                // True only when a calendar has just been created; it is passed to GetAllEventJson
                // as its initial flag.
                bool skipGoogleCheck = false;
                _calendarLink = calendarLink;
                syncStartDate = minChangeDate;
                // With no calendar link, a new Google calendar is created and its id is reported
                // to PCR before events are read.
                if (string.IsNullOrEmpty(_calendarLink))
                {
                    CreatePCRCalendar(timezone, location, calDescription);
                    SaveCalendarId();
                    skipGoogleCheck = true;
                }

                // minChangeDate is set as the query's StartTime, and only the entries in the
                // returned feed are classified below.
                var events = RetrieveGoogleEvents(minChangeDate);
                bool isNew;
                string pcrid;

                // Create a list with new and updated events
                foreach (EventEntry entry in events.Entries)
                {
                    // An entry without a pcrid extended property is treated as one created on
                    // Google.
                    isNew = true;
                    pcrid = "";
                    ExtensionList extensionList = entry.ExtensionElements;
                    foreach (IExtensionElementFactory elementFactory in extensionList)
                    {
                        if (elementFactory is ExtendedProperty)
                        {
                            ExtendedProperty ep = (ExtendedProperty)elementFactory;
                            if (ep.Name == "pcrid")
                            {
                                pcrid = ep.Value;
                                isNew = false;
                                break;
                            }
                        }
                    }
                    if (isNew)
                    {
                        GoogleNewEvents.Add(entry);
                    }
                    else
                    {
                        // If two Google entries carry the same pcrid, the later one is kept.
                        GoogleUpdateEvents[pcrid] = entry;
                    }
                }

                // Add all PCR events to the update and new lists
                PCREvents pcrevents = GetAllEventJson(skipGoogleCheck);
                // If the JSON has no "update" array or deserializes to null, this loop throws and
                // the outer catch returns false.
                foreach (PCREvent pcrevent in pcrevents.update)
                {
                    string pcrId = pcrevent.pcrId;
                    // If there is no google id, it is completely new
                    if (pcrevent.googleId == "")
                    {
                        PCRNewEvents.Add(pcrevent);
                    }
                    else
                    {
                        // If event is in the google update list, determine which one is the most current and save it to the update list
                        if(GoogleUpdateEvents.ContainsKey(pcrId))
                        {
                            DateTime gLastModified = GoogleUpdateEvents[pcrId].Updated;

                            DateTime pcrLastModified;
                            // "s" is the yyyy-MM-ddTHH:mm:ss pattern read as UTC and then
                            // converted to local time. If parsing fails, the value stays
                            // DateTime.MinValue, so the Google copy wins.
                            DateTime.TryParseExact(pcrevent.lastModified, "s", CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, out pcrLastModified);
                            // A strict comparison, so equal times keep the Google version, which
                            // then goes to PCR.
                            if (pcrLastModified > gLastModified)
                            {
                                // The PCR copy wins: it is queued for Google, and the Google copy
                                // is dropped so it is not also written back to PCR.
                                PCRUpdateEvents.Add(pcrevent);
                                GoogleUpdateEvents.Remove(pcrId);
                            }
                        }
                        else
                        {
                            // No Google change was seen for this event in the queried feed, so the
                            // PCR copy is pushed.
                            PCRUpdateEvents.Add(pcrevent);
                        }
                    }
                }

                // Each stage runs in its own try, so a failure in one does not stop the next.
                // When the push to Google fails, the last-sync time is not recorded, so those
                // server changes are fetched again, and SyncEvents returns false.
                bool googleFailed = false;
                try
                {
                    SyncEventsToGoogle();
                }
                catch { googleFailed = true; }
                try
                {
                    SyncEventsToPCR();
                }
                catch { }
                if (googleFailed)
                {
                    return false;
                }
                // Reached even if the PCR push failed, because SyncEventsToPCR swallows its own
                // errors.
                try
                {
                    UpdateLastEventSync();
                }
                catch { }

                return true;
            }
            catch {
                return false;
            }
        }

        /// <summary>
        /// Inserts a new owned calendar through the owncalendars feed and keeps the id from the
        /// returned entry. The id is the text after "full/" in the entry's Id URI, so an Id ending
        /// in "full/X" gives X. If "full/" were absent, IndexOf would return -1 and the substring
        /// would start at index 4.
        /// </summary>
        public void CreatePCRCalendar(string timezone, string location, string calDescription)
        {
            var service = GetCalendarService();
            Uri postUri = new Uri("http://www.google.com/calendar/feeds/default/owncalendars/full");

            CalendarEntry calendar = new CalendarEntry();
            calendar.Title.Text = "DorsaVo " + _dbname;
            calendar.Summary.Text = calDescription;
            calendar.TimeZone = timezone;
            // The location text goes in the third argument, the same slot this class later reads
            // back through ValueString.
            calendar.Location = new Where("", "", location);
            calendar.Hidden = false;

            CalendarEntry newCalendar = service.Insert(postUri, calendar);
            string url = newCalendar.Id.AbsoluteUri;
            int start = url.IndexOf("full/") + 5;

            _calendarLink = url.Substring(start);
            _calendar = newCalendar;
        }


        /// <summary>
        /// Builds the service only once and caches it; "cl" is the GData service name for Calendar.
        /// The token is copied at creation time, so a token set later is not used by the cached
        /// service.
        /// </summary>
        public CalendarService GetCalendarService()
        {
            if (_calendarService == null)
            {
                GAuthSubRequestFactory authSubFactory = new GAuthSubRequestFactory("cl", APPNAME);
                authSubFactory.Token = _token;
                _calendarService = new CalendarService(authSubFactory.ApplicationName);
                _calendarService.RequestFactory = authSubFactory;
            }

            return _calendarService;
        }

        /// <summary>
        /// Reports the new calendar id and sync start to PCR with a GET request. A non-success HTTP
        /// status makes GetResponse throw a WebException, which reaches SyncEvents' outer catch and
        /// makes it return false.
        /// </summary>
        private void SaveCalendarId()
        {
            // The username, calendar id and date are URL-encoded; the date is in the invariant
            // culture's format.
            string url = _gsyncUrl + "?action=savecalendarid&username=" + Uri.EscapeDataString(_username) + "&pcr-id=" + _pcrid + "&calId="+ Uri.EscapeDataString(_calendarLink) + "&syncStart=" + Uri.EscapeDataString(syncStartDate.ToString(CultureInfo.InvariantCulture));
            var request = (HttpWebRequest)HttpWebRequest.Create(url);
            request.Proxy = null;
            request.Method = "GET";
            var resp = (HttpWebResponse)request.GetResponse();
            resp.Close();
        }


        /// <summary>
        /// An empty _calendarLink yields "feeds//private/full".
        /// </summary>
        public string GetCalendarUrl()
        {
            string url = "http://www.google.com/calendar/feeds/{{calendar_id}}/private/full";
            return url.Replace("{{calendar_id}}", _calendarLink);
        }


        /// <summary>
        /// Retrieve the events on the calendar.
        /// </summary>
        /// <returns>A list of Google event objects</returns>
        private EventFeed RetrieveGoogleEvents(DateTime minimumChangeDate)
        {
            // Called for its side effect of creating _calendarService, which the query below uses
            // directly.
            GetCalendarService();
            EventQuery query = new EventQuery(GetCalendarUrl());
            query.StartTime = minimumChangeDate;
            EventFeed calFeed = _calendarService.Query(query);
            return calFeed;
        }

        /// <summary>
        /// Downloads all PCR events to sync as JSON. bool.ToString sends "True" or "False". A
        /// download error propagates to SyncEvents.
        /// </summary>
        private PCREvents GetAllEventJson(bool initial)
        {
            string responseString;
            // initial=true asks gsync for the first-run event set. The response is decoded as
            // UTF-8, and its line breaks are stripped before JSON parsing.
            string url = _gsyncUrl + "?action=retrieveevents&initial=" + initial.ToString() + "&&pcr-id=" + _pcrid + "&username=" + Uri.EscapeDataString(_username);
            WebClient client = new WebClient();
            var data = client.DownloadData(url);
            responseString = Encoding.UTF8.GetString(data);
            // Only CRLF pairs are removed; lone LF or CR characters remain and are handled by the
            // JSON parser.
            responseString = responseString.Replace("\r\n", "");
            PCREvents evnts = Newtonsoft.Json.JsonConvert.DeserializeObject<PCREvents>(responseString);

            return evnts;
        }


        /// <summary>
        /// Any exception here propagates to SyncEvents, which then skips recording the last sync.
        /// The method returns true whenever it completes.
        /// </summary>
        private bool SyncEventsToGoogle()
        {
            GetCalendarService();

            // New PCR events are inserted first, then PCRUpdateEvents are pushed on the same run.
            if (PCRNewEvents.Count > 0)
            {
                // Pairs of PCR id and new Google id are gathered into one XML body and posted once
                // all inserts finish. If any insert throws, this POST is not sent.
                string xml = "<root>";
                // Add all new events to the Calendar
                foreach (PCREvent pcrevent in PCRNewEvents)
                {
                    EventEntry google = ConvertToGoogleEventEntry(pcrevent); // Convert the PCR event to a Google event
                    Uri postUri = new Uri(GetCalendarUrl());
                    EventEntry insertedEntry = _calendarService.Insert(postUri, google);
                    // The full Id URI is stored as googleId; the update pass later passes that
                    // value to _calendarService.Get.
                    pcrevent.googleId = insertedEntry.Id.AbsoluteUri;

                    xml += "<event>";
                    xml += "<pcrid>" + SecurityElement.Escape(pcrevent.pcrId) + "</pcrid><googleid>" + SecurityElement.Escape(pcrevent.googleId) + "</googleid>";
                    xml += "</event>";
                }
                xml += "</root>";
                var parameters = new NameValueCollection();
                parameters["action"] = "savegoogleid";
                parameters["username"] = _username;
                parameters["pcr-id"] = _pcrid;
                parameters["xml"] = xml;
                using (var client = new WebClient())
                {
                    client.UploadValues(_gsyncUrl, "POST", parameters);
                }
            }

            if (PCRUpdateEvents.Count > 0)
            {
                foreach (PCREvent pcrevent in PCRUpdateEvents)
                {
                    bool isUpdated = false;
                    // The live entry is fetched and edited in place, so fields this method does
                    // not touch keep their Google values.
                    EventEntry existing = (EventEntry)_calendarService.Get(pcrevent.googleId);
                    EventEntry google = ConvertToGoogleEventEntry(pcrevent);
                    // google.Updated comes from the PCR lastModified. If the two differ by 10
                    // seconds or less, the versions are treated as the same and nothing is sent: 8
                    // seconds apart is skipped, while 12 seconds apart is compared field by field.
                    TimeSpan difference = existing.Updated - google.Updated;
                    if (Math.Abs(difference.TotalSeconds) > 10)
                    {
                        // Each differing field is overwritten, and only a real difference sets
                        // isUpdated.
                        if (existing.Title.Text != pcrevent.title)
                        {
                            existing.Title.Text = pcrevent.title;
                            isUpdated = true;
                        }
                        if (existing.Summary.Text != pcrevent.description)
                        {
                            existing.Summary.Text = pcrevent.description;
                            isUpdated = true;
                        }
                        // The location is replaced only when the Google entry already has one;
                        // none is added otherwise.
                        if (existing.Locations.Count > 0)
                        {
                            ExtensionCollection<Where> locations = existing.Locations;
                            if (locations[0].ValueString != pcrevent.location)
                            {
                                locations[0].ValueString = pcrevent.location;
                                isUpdated = true;
                            }
                        }
                        // google.Times[0] exists only when the PCR event had both a start and an
                        // end date. Otherwise this indexing throws, and the exception reaches
                        // SyncEvents as a Google failure.
                        if (existing.Times.Count > 0)
                        {
                            ExtensionCollection<When> times = existing.Times;
                            if (!times[0].StartTime.Equals(google.Times[0].StartTime))
                            {
                                times[0].StartTime = google.Times[0].StartTime;
                                isUpdated = true;
                            }
                            if (!times[0].EndTime.Equals(google.Times[0].EndTime))
                            {
                                times[0].EndTime = google.Times[0].EndTime;
                                isUpdated = true;
                            }
                        }
                        // ConvertToGoogleEventEntry never sets Status, so the converted entry
                        // carries the library's default status.
                        if (existing.Status.ToString() != google.Status.ToString())
                        {
                            existing.Status = google.Status;
                            isUpdated = true;
                        }

                        // Adds the pcrid property when it is missing, so a later sync sorts this
                        // entry as an update. Adding it does not set isUpdated, so it is saved
                        // only together with another change.
                        bool foundProp = false;
                        foreach (IExtensionElementFactory iProp in existing.ExtensionElements)
                        {
                            if (iProp is ExtendedProperty)
                            {
                                ExtendedProperty xprop = (ExtendedProperty)iProp;
                                if (xprop.Name == "pcrid")
                                {
                                    foundProp = true;
                                }
                            }
                        }
                        if (!foundProp)
                        {
                            ExtendedProperty pcr = new ExtendedProperty();
                            pcr.Name = "pcrid";
                            pcr.Value = pcrevent.pcrId;
                            existing.ExtensionElements.Add(pcr);
                        }

                        // Only the first reminder is compared. A reminder created here always uses
                        // the alert method, whatever alarmType says. Any exception in this block
                        // is swallowed, and changes already made are kept.
                        if (pcrevent.alarm != null)
                        {
                            ExtensionCollection<Reminder> reminders = existing.Reminders;
                            try
                            {
                                if (reminders.Count > 0)
                                {
                                    if (reminders[0].Days != pcrevent.alarm.days)
                                    {
                                        reminders[0].Days = pcrevent.alarm.days;
                                        isUpdated = true;
                                    }
                                    if (reminders[0].Hours != pcrevent.alarm.hours)
                                    {
                                        reminders[0].Hours = pcrevent.alarm.hours;
                                        isUpdated = true;
                                    }
                                    if (reminders[0].Minutes != pcrevent.alarm.minutes)
                                    {
                                        reminders[0].Minutes = pcrevent.alarm.minutes;
                                        isUpdated = true;
                                    }
                                }
                                else
                                {
                                    Reminder rem = new Reminder();
                                    rem.Hours = pcrevent.alarm.hours;
                                    rem.Days = pcrevent.alarm.days;
                                    rem.Minutes = pcrevent.alarm.minutes;
                                    rem.Method = Reminder.ReminderMethod.alert;
                                    existing.Reminders.Add(rem);
                                    isUpdated = true;
                                }
                            }
                            catch
                            {

                            }
                        }

                        // Participants are always cleared and then rebuilt from the PCR attendees.
                        // If attendees is null, the event ends up with none. A changed list alone
                        // sets isUpdated.
                        Func<string> participants = () => string.Join("\n", existing.Participants.Select(p => p.ValueString + "|" + p.Email + "|" + p.Attendee_Status?.Value));
                        // Snapshot of the participants as "name|email|status" lines, compared
                        // after rebuilding to detect a change.
                        string oldParticipants = participants();
                        existing.Participants.Clear();
                        if (pcrevent.attendees != null)
                        {
                            ExtensionCollection<Who> partics = existing.Participants;
                            for (int i = 0; i < pcrevent.attendees.Count(); i++)
                            {
                                Who w = new Who();
                                w.Attendee_Status = new Who.AttendeeStatus();
                                w.Attendee_Status.Value = pcrevent.attendees[i].status;
                                w.Email = pcrevent.attendees[i].email;
                                w.ValueString = pcrevent.attendees[i].name;
                                existing.Participants.Add(w);
                            }
                        }
                        isUpdated |= oldParticipants != participants();

                        // One Update call per changed event; lastSync is set to local time after
                        // each one.
                        if (isUpdated)
                        {
                            _calendarService.Update(existing);
                            lastSync = DateTime.Now;
                        }
                    }
                }
            }
            return true;

        }


        /// <summary>
        /// Sends all Google-side new and updated entries to PCR in one POST, as &lt;new_events&gt;
        /// and &lt;update_events&gt; inside &lt;sync_request&gt;. The dictionary key is not sent;
        /// each update is identified by the pcr_id inside its own XML. All exceptions are
        /// swallowed, so the method always returns true.
        /// </summary>
        private bool SyncEventsToPCR()
        {
            try
            {
                string xml = "<sync_request>";
                xml += "<new_events>";
                foreach (EventEntry gevent in GoogleNewEvents)
                {
                    xml += GenerateEventXml(gevent);
                }
                xml += "</new_events><update_events>";
                foreach (string eventid in GoogleUpdateEvents.Keys)
                {
                    EventEntry gevent = GoogleUpdateEvents[eventid];
                    xml += GenerateEventXml(gevent);
                }
                xml += "</update_events></sync_request>";
                var parameters = new NameValueCollection();
                parameters["action"] = "dosyncfromgoogle";
                parameters["username"] = _username;
                parameters["pcr-id"] = _pcrid;
                parameters["xml"] = xml;
                using (var client = new WebClient())
                {
                    client.UploadValues(_gsyncUrl, "POST", parameters);
                }

            }
            catch
            {

            }
            return true;
        }

        /// <summary>
        /// GET request that tells the endpoint to record the last sync for this user's events, with
        /// contact=false. A non-success status throws, and SyncEvents ignores that.
        /// </summary>
        private bool UpdateLastEventSync()
        {
            var url = _gsyncUrl + "?action=setlastsync&username=" + Uri.EscapeDataString(_username) + "&pcr-id=" + _pcrid + "&contact=false";
            var request = (HttpWebRequest)HttpWebRequest.Create(url);
            request.Proxy = null;
            request.Method = "GET";
            var resp = (HttpWebResponse)request.GetResponse();
            resp.Close();
            return true;
        }


        /// <summary>
        /// Builds one &lt;event&gt; element from a Google entry; text fields are escaped with
        /// SecurityElement.Escape. Any exception, such as an entry with no Times, is swallowed, and
        /// whatever had already been appended is returned, so the output can be an unclosed element
        /// or an empty string.
        /// </summary>
        private string GenerateEventXml(EventEntry evnt)
        {
            StringBuilder sb = new StringBuilder();

            try
            {
                // Created with empty strings only to reach its ConvertToGoogleDate helper; the
                // dates it returns are appended without escaping.
                Contacts contactObj = new Contacts("", "", "");

                string locationString = "";
                string pcrId = "";
                if (evnt.Locations.Count > 0)
                {
                    locationString = evnt.Locations[0].ValueString;
                }
                foreach (IExtensionElementFactory iProp in evnt.ExtensionElements)
                {
                    if (iProp is ExtendedProperty)
                    {
                        ExtendedProperty xprop = (ExtendedProperty)iProp;
                        if (xprop.Name == "pcrid")
                        {
                            pcrId = xprop.Value;
                            break;
                        }
                    }
                }

                sb.Append("<event>");
                sb.Append("<pcr_id>" + SecurityElement.Escape(pcrId) + "</pcr_id>");
                sb.Append("<google_id>" + SecurityElement.Escape(evnt.Id.AbsoluteUri) + "</google_id>");
                // Convert.ToString of a null Status gives an empty string, so <event_status> can
                // be empty.
                sb.Append("<start_date>" + contactObj.ConvertToGoogleDate(evnt.Times[0].StartTime) + "</start_date><end_date>" + contactObj.ConvertToGoogleDate(evnt.Times[0].EndTime) + "</end_date><title>" + SecurityElement.Escape(evnt.Title.Text) + "</title><location>" + SecurityElement.Escape(locationString) + "</location><description>" + SecurityElement.Escape(evnt.Summary.Text) + "</description><last_modified>" + contactObj.ConvertToGoogleDate(evnt.Updated) + "</last_modified><event_status>" + SecurityElement.Escape(Convert.ToString(evnt.Status)) + "</event_status>");
                if (evnt.Reminders.Count > 0)
                {
                    // Only the first reminder's days, hours and minutes are sent; its method is
                    // not.
                    sb.Append("<alarm><days>" + evnt.Reminders[0].Days + "</days><hours>" + evnt.Reminders[0].Hours + "</hours><minutes>" + evnt.Reminders[0].Minutes + "</minutes></alarm>");
                }
                sb.Append("<attendees>");
                for (int i = 0; i < evnt.Participants.Count(); i++)
                {
                    Who eventAttendee = evnt.Participants[i];
                    sb.Append("<person><name>" + SecurityElement.Escape(eventAttendee.ValueString) + "</name><email>" + SecurityElement.Escape(eventAttendee.Email) + "</email>");
                    // The <status> element is omitted when the attendee has no status or an empty
                    // one.
                    if (eventAttendee.Attendee_Status != null && !string.IsNullOrEmpty(eventAttendee.Attendee_Status.Value))
                    {
                        sb.Append("<status>" + SecurityElement.Escape(eventAttendee.Attendee_Status.Value) + "</status>");
                    }
                    sb.Append("</person>");
                }
                sb.Append("</attendees></event>");
            }
            catch
            {

            }
            return sb.ToString();


        }

        /// <summary>
        /// Builds a detached EventEntry from a PCR event, used both for inserting and as the
        /// comparison source in the update pass. Dates are parsed with Convert.ToDateTime in the
        /// current culture, and a bad string throws.
        /// </summary>
        private EventEntry ConvertToGoogleEventEntry(PCREvent pcrEvent)
        {
            EventEntry googleEvent = new EventEntry();

            googleEvent.Title.Text = pcrEvent.title;
            googleEvent.Summary.Text = pcrEvent.description;

            // A time range is added only when both dates are present; otherwise the entry has no
            // Times.
            if (!string.IsNullOrEmpty(pcrEvent.startDate) && !string.IsNullOrEmpty(pcrEvent.endDate))
            {
                var start = Convert.ToDateTime(pcrEvent.startDate);
                var end = Convert.ToDateTime(pcrEvent.endDate);
                googleEvent.Times.Add(new When(start, end));
            }

            if (pcrEvent.alarm != null)
            {
                Reminder rem = new Reminder();
                rem.Days = pcrEvent.alarm.days;
                rem.Hours = pcrEvent.alarm.hours;
                rem.Minutes = pcrEvent.alarm.minutes;
                rem.Method = pcrEvent.alarm.alarmType == "Email" ? Reminder.ReminderMethod.email : Reminder.ReminderMethod.alert;
                googleEvent.Reminders.Add(rem);
            }


            // Updated and Published take the PCR modification time, which the 10-second check in
            // SyncEventsToGoogle compares against the server copy.
            if (!string.IsNullOrEmpty(pcrEvent.lastModified))
            {
                DateTime change = Convert.ToDateTime(pcrEvent.lastModified);
                googleEvent.Updated = change;
                googleEvent.Published = change;
            }

            // A location is always added, even when pcrEvent.location is null or empty.
            googleEvent.Locations.Add(
                new Where("", pcrEvent.location, pcrEvent.location));

            // Tags the entry with the PCR id so that SyncEvents recognizes it as linked when it
            // comes back from Google.
            ExtendedProperty pcr = new ExtendedProperty(pcrEvent.pcrId, "pcrid");

            googleEvent.ExtensionElements.Add(pcr);
            if (pcrEvent.attendees != null)
            {
                foreach (Attendee listitem in pcrEvent.attendees)
                {
                    Who w = new Who();
                    w.Attendee_Status = new Who.AttendeeStatus();
                    w.Attendee_Status.Value = listitem.status;
                    w.Email = listitem.email;
                    w.ValueString = listitem.name;
                    googleEvent.Participants.Add(w);
                }
            }
            return googleEvent;
        }


        /// <summary>
        /// Delegates to Contacts.IsTokenValid for the given token; it neither reads nor changes
        /// _token.
        /// </summary>
        public bool IsTokenValid(string token)
        {
            Contacts contactObj = new Contacts("", "", "");
            return contactObj.IsTokenValid(token);
        }

    }
}
