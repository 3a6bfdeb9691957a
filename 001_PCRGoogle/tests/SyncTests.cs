/*
 * Runs the Calendar and Contacts syncs end to end. Each test exchanges a session token into a
 * fresh Google account file, then starts Server.exe under mono on a free port, with a JSON data
 * file for user alice, and runs one or more syncs. It then checks both sides: the Google account
 * through the GData classes and the server through the data file it rewrote. The calendar tests
 * cover creating the calendar, carrying events both ways, a push that fails, and which side wins
 * for a linked event; the contact tests cover the same for the contact group and candidates.
 * Repeated syncs are checked not to duplicate what an earlier sync carried over.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using Google.Contacts;
using Google.GData.Calendar;
using Google.GData.Client;
using Google.GData.Contacts;
using Google.GData.Extensions;
using Newtonsoft.Json.Linq;
using Xunit;

namespace PCRGoogle.Tests
{
    /// <summary>Both sync jobs against the server stand-in, started on a free port, and a fresh
    /// Google account file each.</summary>
    public class SyncTests : IDisposable
    {
        /// <summary>
        /// The part before the bar, alice, is the key of the user in the server's data file; the db
        /// part shows up in the names of the created calendar and contact group.
        /// </summary>
        const string Login = "alice|db", PcrId = "9";
        /// <summary>
        /// The contacts feed of the default user, the only feed that accepts inserted contacts.
        /// </summary>
        static readonly string Contacts = ContactsQuery.CreateContactsUri("default");
        Process server;
        string dataFile, baseUrl, token;

        public SyncTests()
        {
            // A new, not yet existing account file for every test, since xUnit builds a new
            // instance per test.
            Environment.SetEnvironmentVariable("GDATA_ACCOUNT", Path.GetTempFileName() + ".json");
            // No server is needed for the exchange; the token is recorded in this test's account
            // file, so every later request that carries it passes authorization.
            token = new Calendar(Login, PcrId, "").ExchangeForPermanentToken("one-time");
        }

        public void Dispose()
        {
            // server stays null when a test fails before StartServer; Kill ends the mono process,
            // but the temp files are left behind.
            server?.Kill();
        }

        /// <summary>
        /// The "s" format gives yyyy-MM-ddTHH:mm:ss with no zone marker; for example, 04:05:06
        /// local time at UTC-5 becomes "2009-03-07T09:05:06".
        /// </summary>
        static string Utc(DateTime time) { return time.ToUniversalTime().ToString("s", CultureInfo.InvariantCulture); }

        void StartServer(JObject alice)
        {
            // Binding to port 0 lets the system choose a free port, and stopping the listener
            // releases it so the server can bind it.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            dataFile = Path.GetTempFileName();
            // The file has the shape {"users":{"alice":{...}}}, with the test's events or
            // candidates inside alice.
            File.WriteAllText(dataFile, new JObject(new JProperty("users", new JObject(new JProperty("alice", alice)))).ToString());
            // The data file path is quoted so that a path with spaces stays one argument; output
            // is redirected so the test can read it.
            server = Process.Start(new ProcessStartInfo("mono", "Server.exe " + port + " \"" + dataFile + "\"")
            { WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, UseShellExecute = false, RedirectStandardOutput = true });
            // Blocks until the server writes its first line of output, so no sync starts before
            // then.
            server.StandardOutput.ReadLine();
            // Each sync later sends its requests to this base URL.
            baseUrl = "http://127.0.0.1:" + port;
        }

        /// <summary>
        /// The file is read again on every access, so the result shows what the server wrote during
        /// the last sync.
        /// </summary>
        JObject Alice { get { return (JObject)JObject.Parse(File.ReadAllText(dataFile))["users"]["alice"]; } }

        /// <summary>
        /// Starts two days from today at 09:00 local time and lasts one hour. It carries an email
        /// alarm one hour ahead and one accepted attendee, so that pushing it exercises reminders
        /// and participants.
        /// </summary>
        static JObject ServerEvent(string pcrId, string googleId, string title, DateTime lastModified)
        {
            var start = DateTime.Today.AddDays(2).AddHours(9);
            return JObject.FromObject(new { pcrId, googleId, title, location = "Room 1", description = "Talk", startDate = Utc(start), endDate = Utc(start.AddHours(1)),
                lastModified = Utc(lastModified), alarm = new { days = 0, hours = 1, minutes = 0, alarmType = "Email" }, attendees = new[] { new { name = "Bob", email = "bob@example.com", status = "accepted" } } });
        }

        static JObject Candidate(string id, string googleLink, string firstName, DateTime lastModified)
        {
            return JObject.FromObject(new { candidateId = id, rollup = "R1", googleLink, lastModified = Utc(lastModified), phone = "216-555-0101", cellPhone = "", fax = "", workPhone = "",
                email = firstName.ToLowerInvariant() + "@example.com", firstName, lastName = "Smith" });
        }

        /// <summary>
        /// Every sync uses a new instance that carries only the shared token, so nothing from an
        /// earlier instance is carried over.
        /// </summary>
        Calendar NewCalendar()
        {
            var calendar = new Calendar(Login, PcrId, baseUrl);
            calendar.SetAuthToken(token);
            return calendar;
        }

        Contacts NewContacts()
        {
            var contacts = new Contacts(Login, PcrId, baseUrl);
            contacts.SetAuthToken(token);
            return contacts;
        }

        /// <summary>
        /// A new request on each access, authorized by the same token.
        /// </summary>
        ContactsRequest Request { get { return new ContactsRequest(new RequestSettings("test", token)); } }

        static string Property(ExtensionList elements, string name)
        {
            // The value of the first extended property with that name, or null when there is none.
            return elements.OfType<ExtendedProperty>().Where(p => p.Name == name).Select(p => p.Value).FirstOrDefault();
        }

        [Fact]
        public void FirstCalendarSyncCreatesTheCalendarAndCarriesEventsBothWays()
        {
            StartServer(new JObject(new JProperty("events", new JArray(ServerEvent("1", "", "Café interview", DateTime.UtcNow.AddDays(-1))))));
            var calendar = NewCalendar();
            // An empty calendar link makes the sync create the calendar.
            Assert.True(calendar.SyncEvents("", DateTime.Today, "America/New_York", "Cleveland", "Synced"));

            var account = JObject.Parse(File.ReadAllText(Environment.GetEnvironmentVariable("GDATA_ACCOUNT")));
            // The account file is read directly to see the title the new calendar was given.
            Assert.Equal("DorsaVo db", (string)account["Calendars"][0]["Title"]["Text"]);
            string link = (string)Alice["calendarId"];
            // The server stores the calendar's id segment as calendarId, and the feed URL is built
            // around it.
            Assert.Equal(calendar.GetCalendarUrl(), "http://www.google.com/calendar/feeds/" + link + "/private/full");
            var service = calendar.GetCalendarService();
            // Only events that start at or after today are returned; the pushed event starts two
            // days ahead, so it should be the only one.
            var inGoogle = service.Query(new EventQuery(calendar.GetCalendarUrl()) { StartTime = DateTime.Today }).Entries.Single();
            Assert.Equal("Café interview", inGoogle.Title.Text);
            Assert.Equal("accepted", inGoogle.Participants.Single().Attendee_Status.Value);
            Assert.Equal("1", Property(inGoogle.ExtensionElements, "pcrid"));
            Assert.Equal(Reminder.ReminderMethod.email, inGoogle.Reminders[0].Method);
            // Google's id for the pushed event is written back to the server event as googleId,
            // which links the two.
            Assert.Equal(inGoogle.Id.AbsoluteUri, (string)Alice["events"][0]["googleId"]);

            // An event made directly in Google has no pcrid property, so the next sync is expected
            // to create it on the server.
            var made = new EventEntry();
            made.Title.Text = "Made in Google";
            made.Times.Add(new When(DateTime.Today.AddDays(3), DateTime.Today.AddDays(3).AddHours(1)));
            made = service.Insert(new Uri(calendar.GetCalendarUrl()), made);
            // The calendar already exists, so an empty time zone, location and title are passed.
            Assert.True(NewCalendar().SyncEvents(link, DateTime.Today, "", "", ""));
            var events = (JArray)Alice["events"];
            Assert.Equal(2, events.Count);
            // The server is expected to give the pulled event pcrId "2", after the existing "1".
            Assert.Equal("2", (string)events[1]["pcrId"]);
            Assert.Equal("Made in Google", (string)events[1]["title"]);
            Assert.Equal(made.Id.AbsoluteUri, (string)events[1]["googleId"]);
            // A third sync with no changes must not pull the now-linked event again.
            Assert.True(NewCalendar().SyncEvents(link, DateTime.Today, "", "", ""));
            Assert.Equal(2, Alice["events"].Count());
        }

        [Fact]
        public void AFailedPushToGoogleIsReportedAndNotMarkedSynced()
        {
            var unreadable = ServerEvent("1", "", "Interview", DateTime.UtcNow);
            // "soon" cannot be read as a date, so this event cannot be pushed.
            unreadable["startDate"] = "soon";
            StartServer(new JObject(new JProperty("events", new JArray(unreadable))));
            Assert.False(NewCalendar().SyncEvents("", DateTime.Today, "", "", ""));
            // After a failed sync, the server is expected to leave lastEventSync unset.
            Assert.Null(Alice["lastEventSync"]);
        }

        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public void ALinkedEventTakesTheNewerSide(bool googleNewer)
        {
            // No server is running yet and baseUrl is still null; the calendar is created straight
            // in the account.
            var calendar = NewCalendar();
            calendar.CreatePCRCalendar("", "", "");
            string link = calendar.GetCalendarUrl().Split('/')[5];
            var entry = new EventEntry();
            entry.Title.Text = "Google title";
            entry.Times.Add(new When(DateTime.Today.AddDays(2).AddHours(9), DateTime.Today.AddDays(2).AddHours(10)));
            // pcrid 7 ties this Google event to server event "7" below, which also carries this
            // entry's id as googleId.
            entry.ExtensionElements.Add(new ExtendedProperty("7", "pcrid"));
            entry = calendar.GetCalendarService().Insert(new Uri(calendar.GetCalendarUrl()), entry);
            // Two more Google events share pcrid 8, which no server event has.
            for (int i = 0; i < 2; i++)
            {
                var copy = new EventEntry();
                copy.Times.Add(new When(DateTime.Today.AddDays(2), DateTime.Today.AddDays(2).AddHours(1)));
                copy.ExtensionElements.Add(new ExtendedProperty("8", "pcrid"));
                calendar.GetCalendarService().Insert(new Uri(calendar.GetCalendarUrl()), copy);
            }
            // Nothing listens on port 1 of the loopback address, so this sync is expected to fail
            // and return false.
            var offline = new Calendar(Login, PcrId, "http://127.0.0.1:1");
            offline.SetAuthToken(token);
            Assert.False(offline.SyncEvents(link, DateTime.Today, "", "", ""));
            // entry.Updated was stamped moments ago at insert. A server lastModified one hour
            // earlier makes Google the newer side; one hour later makes the server newer.
            var serverChange = googleNewer ? DateTime.UtcNow.AddHours(-1) : DateTime.UtcNow.AddHours(1);
            // A lastEventSync far in the past places both changes after the last sync; event 9 has
            // no googleId and is new to Google.
            StartServer(new JObject(new JProperty("calendarId", link), new JProperty("lastEventSync", "2000-01-01T00:00:00"),
                new JProperty("events", new JArray(ServerEvent("7", entry.Id.AbsoluteUri, "Server title", serverChange), ServerEvent("9", "", "New on server", serverChange)))));

            Assert.True(NewCalendar().SyncEvents(link, DateTime.Today, "", "", ""));
            string expected = googleNewer ? "Google title" : "Server title";
            // events[0] is event 7; the winning title is expected on both sides.
            Assert.Equal(expected, (string)Alice["events"][0]["title"]);
            Assert.Equal(expected, ((EventEntry)NewCalendar().GetCalendarService().Get(entry.Id.AbsoluteUri)).Title.Text);
        }

        [Fact]
        public void FirstContactSyncCreatesTheGroupAndCarriesContactsBothWays()
        {
            // This contact belongs to no group, and Assert.Single below shows that the sync does
            // not pull it to the server.
            var personal = new Contact();
            personal.Name.GivenName = "Personal";
            Request.Insert(new Uri(Contacts), personal);
            StartServer(new JObject(new JProperty("candidates", new JArray(Candidate("11", "", "Zoë", DateTime.UtcNow.AddDays(-1))))));
            // A null group link makes the sync create the contact group.
            Assert.True(NewContacts().SyncContacts(null, null, "R1", "R1"));
            Assert.Single(Alice["candidates"]);

            var groups = Request.GetGroups().Entries.ToList();
            var group = groups.Single(g => g.Title == "PCRecruiter db");
            // The new group's id is kept on the server under the rollup R1.
            Assert.Equal(group.Id, (string)Alice["contactLinks"]["R1"]);
            var ann = Request.Get<Contact>(new ContactsQuery(Contacts) { Group = group.Id }).Entries.Single();
            Assert.Equal("Zoë", ann.Name.GivenName);
            // The pushed contact is expected in the PCR group first and in My Contacts second; the
            // account holds My Contacts from the start.
            Assert.Equal(new[] { group.Id, groups.Single(g => g.Title == "System Group: My Contacts").Id }, ann.GroupMembership.Select(m => m.HRef));
            Assert.Equal("11", ann.ExtendedProperties.Single(p => p.Name == "pcr").Value);
            Assert.Equal("R1", ann.ExtendedProperties.Single(p => p.Name == "rollup").Value);
            Assert.Equal(ann.Id, (string)Alice["candidates"][0]["googleLink"]);

            // Made in Google in the group but without a pcr property, so the next sync should
            // create it as a candidate.
            var made = new Contact();
            made.Name.GivenName = "Gail";
            made.GroupMembership.Add(new GroupMembership { HRef = group.Id });
            made = Request.Insert(new Uri(Contacts), made);
            Assert.True(NewContacts().SyncContacts(group.Id, null, "R1", "R1"));
            var gail = Alice["candidates"].Single(c => (string)c["firstName"] == "Gail");
            Assert.Equal(made.Id, (string)gail["googleLink"]);
            Assert.Equal("R1", (string)gail["rollup"]);
            Assert.Equal("12", (string)gail["candidateId"]);
            // Syncing again must not pull Gail a second time now that Gail is linked.
            Assert.True(NewContacts().SyncContacts(group.Id, null, "R1", "R1"));
            Assert.Single(Alice["candidates"], c => (string)c["firstName"] == "Gail");
        }

        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public void ALinkedContactTakesTheNewerSide(bool googleNewer)
        {
            // Inserted directly so that the sync can be given its id; its title is the one a first
            // sync would create.
            var group = Request.Insert(new Uri("http://www.google.com/m8/feeds/groups/default/full"), new Group { Title = "PCRecruiter db" });
            var contact = new Contact();
            contact.Name.GivenName = "Google";
            contact.Name.FamilyName = "Smith";
            contact.Emails.Add(new EMail { Address = "google@example.com" });
            contact.Phonenumbers.Add(new PhoneNumber { Rel = "http://schemas.google.com/g/2005#home", Value = "216-555-0101" });
            contact.GroupMembership.Add(new GroupMembership { HRef = group.Id });
            contact.ExtendedProperties.Add(new ExtendedProperty("11", "pcr"));
            contact.ExtendedProperties.Add(new ExtendedProperty("R1", "rollup"));
            contact = Request.Insert(new Uri(Contacts), contact);
            // Two more contacts in the group carry the pcr value "abcd", which is not a candidate
            // id.
            for (int i = 0; i < 2; i++)
            {
                var placeholder = new Contact();
                placeholder.GroupMembership.Add(new GroupMembership { HRef = group.Id });
                placeholder.ExtendedProperties.Add(new ExtendedProperty("abcd", "pcr"));
                Request.Insert(new Uri(Contacts), placeholder);
            }
            // contact.Updated was stamped at insert, just now; the server's lastModified one hour
            // before or after decides the newer side. The server phone differs, so it shows which
            // side won.
            var server = Candidate("11", contact.Id, "Server", googleNewer ? DateTime.UtcNow.AddHours(-1) : DateTime.UtcNow.AddHours(1));
            server["phone"] = "216-555-0199";
            // lastContactSync is kept per rollup, here R1; candidate 12 has no googleLink and is
            // new to Google.
            StartServer(new JObject(new JProperty("lastContactSync", new JObject(new JProperty("R1", "2000-01-01T00:00:00"))), new JProperty("candidates", new JArray(server, Candidate("12", "", "New", DateTime.UtcNow)))));

            Assert.True(NewContacts().SyncContacts(group.Id, null, "R1", "R1"));
            var inGoogle = Request.Retrieve<Contact>(new Uri(contact.Id));
            var onServer = Alice["candidates"][0];
            string expected = googleNewer ? "Google" : "Server";
            Assert.Equal(expected, (string)onServer["firstName"]);
            Assert.Equal(expected, inGoogle.Name.GivenName);
            Assert.Equal(expected.ToLowerInvariant() + "@example.com", inGoogle.Emails[0].Address);
            Assert.Equal(googleNewer ? "216-555-0101" : "216-555-0199", (string)onServer["phone"]);
            // Google should end up with only the winning phone number, not the old and the new one
            // together.
            Assert.Equal(new[] { googleNewer ? "216-555-0101" : "216-555-0199" }, inGoogle.Phonenumbers.Select(p => p.Value));
        }
    }
}
