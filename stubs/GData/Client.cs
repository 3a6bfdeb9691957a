// Stand-in for Google's data API library (the GData .NET client) and the Google account behind it,
// which can't be had here: only the types and members that 001_PCRGoogle's Calendar.cs and
// Contacts.cs use. Every request works on one account kept in the JSON file that the environment
// variable GDATA_ACCOUNT names (~/.gdata-account.json when unset), so a later run sees what an
// earlier one wrote. Sign-in is a plain stand-in: any non-empty one-time token is exchanged for a
// session token, and only issued session tokens are let through.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using Google.Contacts;
using Google.GData.Calendar;
using Newtonsoft.Json;

namespace Google.GData.Client
{
    public interface IExtensionElementFactory { }

    public class ExtensionList : List<IExtensionElementFactory> { }

    public class ExtensionCollection<T> : List<T> { }

    public class Feed<T>
    {
        public Feed(IEnumerable<T> entries) { Entries = entries.ToList(); }
        public IEnumerable<T> Entries { get; private set; }
    }

    public class AtomTextConstruct
    {
        public string Text { get; set; }
    }

    public class AtomId
    {
        public string AbsoluteUri { get; set; }
    }

    public class AtomEntry
    {
        public AtomId Id { get; set; }
        public AtomTextConstruct Title { get; set; } = new AtomTextConstruct();
        public AtomTextConstruct Summary { get; set; } = new AtomTextConstruct();
        public DateTime Updated { get; set; }
        public DateTime Published { get; set; }
    }

    public class GDataRequestException : Exception
    {
        public GDataRequestException(string message) : base(message) { }
    }

    public static class AuthSubUtil
    {
        const string RequestUrl = "https://www.google.com/accounts/AuthSubRequest";

        public static string getRequestUrl(string continueUrl, string scope, bool secure, bool session)
        {
            return RequestUrl + "?next=" + Uri.EscapeDataString(continueUrl) + "&scope=" + Uri.EscapeDataString(scope)
                + "&secure=" + (secure ? "1" : "0") + "&session=" + (session ? "1" : "0");
        }

        /// <summary>Issues and records a session token for any non-empty one-time token.</summary>
        public static string exchangeForSessionToken(string onetimeUseToken, AsymmetricAlgorithm key)
        {
            if (string.IsNullOrEmpty(onetimeUseToken))
                throw new GDataRequestException("Token invalid");
            string session = Guid.NewGuid().ToString("N");
            var account = Account.Load();
            account.Tokens.Add(session);
            account.Save();
            return session;
        }
    }

    public class GAuthSubRequestFactory
    {
        public GAuthSubRequestFactory(string service, string applicationName) { ApplicationName = applicationName; }
        public string ApplicationName { get; set; }
        public string Token { get; set; }
    }

    public class RequestSettings
    {
        public RequestSettings(string applicationName, string token) { Application = applicationName; Token = token; }
        public string Application { get; private set; }
        public string Token { get; private set; }
        public bool AutoPaging { get; set; }
    }

    /// <summary>The Google account: its session tokens, calendars with their events, contact groups
    /// and contacts, read from and written back to the account file.</summary>
    internal class Account
    {
        public const string Feeds = "http://www.google.com/";
        public List<string> Tokens = new List<string>();
        public List<CalendarEntry> Calendars = new List<CalendarEntry>();
        public Dictionary<string, List<EventEntry>> Events = new Dictionary<string, List<EventEntry>>();
        public List<Group> Groups = new List<Group>();
        public List<Contact> Contacts = new List<Contact>();

        static readonly JsonSerializerSettings Json = new JsonSerializerSettings { TypeNameHandling = TypeNameHandling.Auto, Formatting = Formatting.Indented, ObjectCreationHandling = ObjectCreationHandling.Replace };

        static string FilePath
        {
            get
            {
                return Environment.GetEnvironmentVariable("GDATA_ACCOUNT") is string path && path != ""
                    ? path : Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".gdata-account.json");
            }
        }

        /// <summary>The account as stored; a new account holds the group "System Group: My Contacts".</summary>
        public static Account Load()
        {
            var account = File.Exists(FilePath) ? JsonConvert.DeserializeObject<Account>(File.ReadAllText(FilePath), Json) : new Account();
            if (account.Groups.Count == 0)
                account.Groups.Add(new Group { Title = "System Group: My Contacts", Id = Feeds + "m8/feeds/groups/default/base/6" });
            return account;
        }

        public void Save()
        {
            File.WriteAllText(FilePath, JsonConvert.SerializeObject(this, Json));
        }

        /// <summary>Refuses a request whose token was not issued.</summary>
        public static Account Authorized(string token)
        {
            var account = Load();
            if (string.IsNullOrEmpty(token) || !account.Tokens.Contains(token))
                throw new GDataRequestException("Token invalid");
            return account;
        }

        public static string NewId()
        {
            return Guid.NewGuid().ToString("N").Substring(0, 16);
        }
    }
}
