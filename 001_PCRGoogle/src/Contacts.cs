/*
 * Synchronizes the Google contacts in one group with contact records on a server reached through a
 * gsync.exe URL, in both directions. A caller first supplies an auth token through SetAuthToken or
 * ExchangeForPermanentToken, then calls SyncContacts. SyncContacts finds the My Contacts group,
 * creates and registers the sync group when no link is given, and reads both the changed Google
 * contacts and the server's contact list. It sorts both into four new/update lists held in fields,
 * pushes server records to Google, posts Google contacts back to the server, and finally records
 * the sync time on the server. Server records travel as string dictionaries parsed from JSON, and
 * Google contacts travel back as hand-built XML.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Google.Contacts;
using System.IO;
using System.Net;
using System.Collections.Specialized;
using Google.GData.Client;
using Google.GData;
using Google.GData.Contacts;
using Google.GData.Calendar;
using Google.GData.Extensions;
using System.Security;
using System.Security.Cryptography;
using Newtonsoft.Json;

namespace PCRGoogle
{
    /// <summary>
    /// Holds the token, group ids and work lists for sync runs. SyncContacts fills the four lists,
    /// and SyncContactsToGoogle and SyncContactsToPCR read them. Nothing clears the lists, so a
    /// second SyncContacts call on the same instance still carries the entries of the first.
    /// </summary>
    public class Contacts
    {
        private const string APPNAME = "PCRecruiter-1.0";
        /// <summary>
        /// Every Google request built here reads _token, so it must be set through SetAuthToken or
        /// ExchangeForPermanentToken before SyncContacts runs.
        /// </summary>
        private string _token;
        private string _username;
        private string _pcrid;
        private string _dbname;
        private string _gsyncUrl;
        /// <summary>
        /// Set by SetMyContactGroup. ConvertDictionaryToGoogleContact reads its Id, so if no group
        /// with the expected title was found, that read throws.
        /// </summary>
        private Google.Contacts.Group _myContacts;
        private Google.Contacts.Group _pcrGroup;
        /// <summary>
        /// Id of the group the sync works on: the groupLink passed to SyncContacts, or the Id of
        /// the group created when that link is empty.
        /// </summary>
        private string _pcrGroupId;
        /// <summary>
        /// _rollup is the rollupCode of the current SyncContacts call and is sent by
        /// SaveContactGroupLink. _selectedRollup is sent only as the rollup field of the post to
        /// the server in SyncContactsToPCR.
        /// </summary>
        private string _rollup;
        private ContactsService _contactService;
        /// <summary>
        /// Google contacts without a "pcr" property; each is sent to the server as a new contact.
        /// </summary>
        private List<Contact> GoogleNewContacts;
        /// <summary>
        /// Google contacts that carry a "pcr" property, keyed by its value. Entries where the
        /// server copy wins are removed before the rest are sent to the server.
        /// </summary>
        private Dictionary<string, Contact> GoogleUpdateContacts;
        /// <summary>
        /// Server records with an empty googleLink; each becomes a new Google contact.
        /// </summary>
        private List<Dictionary<string, string>> PCRNewContacts;
        /// <summary>
        /// Server records whose values are merged onto their existing Google contacts.
        /// </summary>
        private List<Dictionary<string,string>> PCRUpdateContacts;
        private DateTime lastSync;
        private string _selectedRollup;

        /// <summary>
        /// The username may carry a database name after a '|': "user|db" gives _username "user" and
        /// _dbname "db". Parts after the second are ignored, and with no '|' _dbname stays null.
        /// Every server call goes to baseurl followed by /gsync.exe.
        /// </summary>
        public Contacts(string username, string pcrid, string baseurl)
        {
            string[] loginParts = username.Split('|');
            if (loginParts.Length > 1)
            {
                _username = loginParts[0];
                _dbname = loginParts[1];
            }
            else
            {
                _username = username;
            }
            _pcrid = pcrid;
            _gsyncUrl = baseurl + "/gsync.exe";
            GoogleNewContacts = new List<Contact>();
            GoogleUpdateContacts = new Dictionary<string, Contact>();
            PCRNewContacts = new List<Dictionary<string, string>>();
            PCRUpdateContacts = new List<Dictionary<string, string>>();
        }

        /// <summary>
        /// Forces https on the return URL and asks AuthSub for a URL covering both the calendar and
        /// contacts feeds. The token the user comes back with goes to ExchangeForPermanentToken.
        /// </summary>
        public string GetAuthorizationUrl(string returnUrl)
        {
            returnUrl = returnUrl.Replace("http://", "https://");
            string url = AuthSubUtil.getRequestUrl(returnUrl, "http://www.google.com/calendar/feeds/ http://www.google.com/m8/feeds/", false, true);
            return url;
        }

        /// <summary>
        /// Swaps the one-time token for a session token and keeps it in _token for later requests.
        /// It is also returned, so the caller can store it and later pass it to SetAuthToken.
        /// </summary>
        public string ExchangeForPermanentToken(string token)
        {
            _token = AuthSubUtil.exchangeForSessionToken(token, null);
            return _token;
        }

        /// <summary>
        /// Only stores the token and always returns true; IsTokenValid is the method that checks a
        /// token.
        /// </summary>
        public bool SetAuthToken(string permanentToken)
        {
            _token = permanentToken;
            return true;
        }

        /// <summary>
        /// Order matters here. The My Contacts group is looked up first, the sync group id is fixed
        /// next, and only then are contacts read, because RetrieveGoogleContacts filters on
        /// _pcrGroupId and each new contact is added to both groups. Google changes are split by
        /// whether they carry a "pcr" property. Server records are split by googleLink and, when
        /// changed on both sides, by which timestamp is later. Pushing to Google runs before
        /// pulling to the server, and the last-sync time is set only after both return.
        /// </summary>
        public bool SyncContacts(string groupLink, DateTime? minimumChangeDate, string rollupCode, string selectedRollup)
        {
            _selectedRollup = selectedRollup;
            _rollup = rollupCode;
            bool groupCreated = false;
            SetMyContactGroup();
            _pcrGroupId = groupLink;
            // An empty link means no sync group exists yet. One is created and its id registered
            // on the server, and groupCreated is passed as the initial flag when the server list
            // is requested.
            if (string.IsNullOrEmpty(groupLink))
            {
                CreatePCRContactGroup();
                _pcrGroupId = _pcrGroup.Id;
                SaveContactGroupLink();
                groupCreated = true;
            }
            // With a minimumChangeDate only Google contacts updated since then are read; null
            // reads the whole group.
            Feed<Contact> contacts = RetrieveGoogleContacts(minimumChangeDate);
            foreach (Contact con in contacts.Entries)
            {
                bool isNew = true;
                string candidateId = "";
                var ep = con.ExtendedProperties;
                // The first "pcr" property wins; its value links the Google contact to a server
                // record.
                foreach (ExtendedProperty prop in ep)
                {
                    if (prop.Name == "pcr")
                    {
                        candidateId = prop.Value;
                        isNew = false;
                        break;
                    }
                }
                if (isNew)
                {
                    GoogleNewContacts.Add(con);
                }
                else
                {
                    // The key is the candidate id from the "pcr" property. If two Google contacts
                    // carry the same candidate id, the later one is kept.
                    GoogleUpdateContacts[candidateId] = con;
                }
            }
            // Each record is a flat string map. The keys candidateId, googleLink and lastModified
            // are read here, and a missing key throws KeyNotFoundException.
            var PCRContacts = GetAllContactJson(groupCreated, rollupCode);
            foreach (var contact in PCRContacts)
            {
                var candidateId = contact["candidateId"];
                // No googleLink means the record was never pushed to Google, so it is inserted
                // there.
                if (contact["googleLink"] == "")
                {
                    PCRNewContacts.Add(contact);
                }
                else if (GoogleUpdateContacts.ContainsKey(candidateId))
                {
                    // This contact changed on both sides, so the later timestamp wins. If the
                    // server's lastModified is later, the record goes to Google and the Google
                    // copy is dropped from the list sent to the server. Otherwise the Google copy
                    // stays in that list and the server record is not pushed.
                    var googleUpdated = GoogleUpdateContacts[candidateId].Updated;
                    DateTime lastModifiedInPCR;
                    // Parsed with the sortable "s" pattern as UTC. A value that fails to parse
                    // leaves DateTime.MinValue, which is never later than Google's time, so Google
                    // wins.
                    DateTime.TryParseExact(contact["lastModified"], "s", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AssumeUniversal, out lastModifiedInPCR);
                    if (lastModifiedInPCR > googleUpdated)
                    {
                        PCRUpdateContacts.Add(contact);
                        GoogleUpdateContacts.Remove(candidateId);
                    }
                }
                else
                {
                    // Linked, but not among the Google contacts read for this run, so the server
                    // copy is pushed to Google.
                    PCRUpdateContacts.Add(contact);
                }
            }
            // SyncContactsToGoogle writes googleLink into the new-contact dictionaries and posts
            // the new ids before SyncContactsToPCR sends Google's side.
            SyncContactsToGoogle(rollupCode);
            SyncContactsToPCR(rollupCode);
            UpdateLastContactSync(rollupCode);
            return true;
        }

        /// <summary>
        /// Builds one sync_request document with a new_contacts section and an update_contacts
        /// section, and posts it to the server as a form field.
        /// </summary>
        private bool SyncContactsToPCR(string rollupCode)  
        {
            string xml = "<sync_request><new_contacts>";
            foreach (Contact con in GoogleNewContacts)
            {
                xml += GenerateContactXml(con);
            }
            xml += "</new_contacts><update_contacts>";
            // Only Google contacts whose "rollup" property equals rollupCode are sent as updates,
            // so linked contacts with another rollup or none are left out. New contacts are sent
            // whatever their rollup.
            foreach (KeyValuePair<string, Contact> con in GoogleUpdateContacts)
            {
                var contact = con.Value;
                foreach (var prop in contact.ExtendedProperties)
                {
                    if (prop.Name == "rollup" && prop.Value == rollupCode)
                    {
                        xml += GenerateContactXml(contact);
                        break;
                    }
                }
            }
            xml += "</update_contacts></sync_request>";
            using (WebClient client = new WebClient())
            {
                NameValueCollection nvc = new NameValueCollection();
                nvc["action"] = "docontactsyncfromgoogle";
                nvc["username"] = _username;
                nvc["pcr-id"] = _pcrid;
                nvc["xml"] = xml;
                // Unlike the other server calls, the rollup field here is the selectedRollup
                // passed to SyncContacts, not rollupCode.
                nvc["rollup"] = _selectedRollup;
                // UploadValues sends the fields form-encoded. The response body is not read, and
                // an error status surfaces as a WebException.
                client.UploadValues(_gsyncUrl, "POST", nvc);
            }
            return true;
        }

        /// <summary>
        /// Emits a fixed set of elements for each contact, and every value goes through XmlText, so
        /// a name like "A&amp;B" stays well-formed.
        /// </summary>
        private string GenerateContactXml(Contact con)
        {
            string xml = "";
            // Stays empty for contacts without a "pcr" property, which gives new contacts an empty
            // candidate_id.
            string candidateId = "";
            foreach (ExtendedProperty prop in con.ExtendedProperties)
            {
                if (prop.Name == "pcr")
                {
                    candidateId = prop.Value;
                    break;
                }
            }
            xml += "<contact>";
            xml += "<google_id>" + XmlText(con.Id) + "</google_id><candidate_id>" + XmlText(candidateId) + "</candidate_id>";
            xml += "<first_name>" + XmlText(con.Name.GivenName) + "</first_name><last_name>" + XmlText(con.Name.FamilyName) + "</last_name>";
            // Only the first email is sent; a contact with none gets an empty element.
            if (con.Emails.Count > 0)
            {
                xml += "<email>" + XmlText(con.Emails[0].Address) + "</email>";
            }
            else
            {
                xml += "<email></email>";
            }
            bool homePhoneFound = false, cellPhoneFound = false, faxFound = false;
            // Each home, mobile and fax number adds an element, so two home numbers give two
            // home_phone elements. Work and other numbers are not sent.
            foreach (PhoneNumber phone in con.Phonenumbers)
            {
                if (phone.Rel == "http://schemas.google.com/g/2005#home")
                {
                    xml += "<home_phone>" + XmlText(phone.Value) + "</home_phone>";
                    homePhoneFound = true;
                }
                else if (phone.Rel == "http://schemas.google.com/g/2005#mobile")
                {
                    cellPhoneFound = true;
                    xml += "<cell_phone>" + XmlText(phone.Value) + "</cell_phone>";
                }
                else if (phone.Rel == "http://schemas.google.com/g/2005#fax")
                {
                    faxFound = true;
                    xml += "<fax>" + XmlText(phone.Value) + "</fax>";
                }
            }
            // Missing types still get an empty element, so every contact carries home_phone,
            // cell_phone and fax.
            if (!homePhoneFound)
            {
                xml += "<home_phone></home_phone>";
            }
            if (!cellPhoneFound)
            {
                xml += "<cell_phone></cell_phone>";
            }
            if (!faxFound)
            {
                xml += "<fax></fax>";
            }
            // Google's update time is written in the format from ConvertToGoogleDate.
            xml += "<last_modified>" + ConvertToGoogleDate(con.Updated) + "</last_modified>";
            xml += "</contact>";
            return xml;
        }

        /// <summary>
        /// Null becomes an empty string; otherwise SecurityElement.Escape replaces &lt;, &gt;,
        /// &amp;, quote and apostrophe with XML entities.
        /// </summary>
        private static string XmlText(string value)
        {
            return value == null ? "" : SecurityElement.Escape(value);
        }

        /// <summary>
        /// Writes the date as year-month-dayThour:minute:second.000, padding each part below 10
        /// with a zero. For example, 9:05:07 becomes 09:05:07 and month 3 becomes 03. No time zone
        /// is added, the date's Kind is not converted, and milliseconds are always written as .000.
        /// </summary>
        public string ConvertToGoogleDate(DateTime date)
        {
            string googleDate;
            var year = date.Year.ToString();
            var month = date.Month.ToString();
            if(month.Length == 1)
            {
                month = "0" + month;
            }
            var day = date.Day.ToString();
            if (day.Length == 1)
            {
                day = "0" + day;
            }
            var hour = date.Hour.ToString();
            if(hour.Length == 1)
            {
                hour = "0" + hour;
            }
            var minute = date.Minute.ToString();
            if(minute.Length == 1)
            {
                minute = "0" + minute;
            }
            var second = date.Second.ToString();
            if(second.Length == 1)
            {
                second = "0" + second;
            }
            googleDate = year + "-" + month + "-" + day + "T" + hour + ":" + minute + ":" + second + ".000";
            return googleDate;
        }

        /// <summary>
        /// Checks a token by reading the contact groups with it. It returns true only if at least
        /// one group comes back, and any exception, such as a rejected token, gives false. It does
        /// not change _token.
        /// </summary>
        public bool IsTokenValid(string token)
        {
            try
            {
                RequestSettings settings = new RequestSettings(APPNAME, token);
                ContactsRequest cr = new ContactsRequest(settings);
                Feed<Google.Contacts.Group> groups = cr.GetGroups();
                if (groups.Entries.Count() > 0)
                {
                    return true;
                }
                return false;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Runs in two phases over the lists filled by SyncContacts: new server records are
        /// inserted into Google, then linked records are merged into their Google contacts.
        /// </summary>
        private bool SyncContactsToGoogle(string rollupCode)
        {
            RequestSettings settings = new RequestSettings(APPNAME, _token);
            settings.AutoPaging = true;
            ContactsRequest cr = new ContactsRequest(settings);
            if (PCRNewContacts.Count > 0)
            {
                string xmlString = "<root>";
                foreach (Dictionary<string, string> pcrContact in PCRNewContacts)
                {
                    // Each record becomes a Google contact in the sync group and in My Contacts,
                    // tagged with its candidate id and rollup.
                    Contact googleContact = ConvertDictionaryToGoogleContact(pcrContact, rollupCode);
                    Uri feedUri = new Uri(ContactsQuery.CreateContactsUri("default"));
                    Contact entry = cr.Insert<Contact>(feedUri, googleContact);
                    // The id Google assigns is written back into the dictionary and collected so
                    // the server can store the link. The ids are posted once, after every insert
                    // has returned.
                    pcrContact["googleLink"] = entry.Id;
                    xmlString += "<contact>";
                    xmlString += "<candidateid>" + XmlText(pcrContact["candidateId"]) + "</candidateid><googleid>" + XmlText(pcrContact["googleLink"]) + "</googleid></contact>";
                }
                xmlString += "</root>";
                NameValueCollection nvc = new NameValueCollection();
                nvc["action"] = "savegooglecontactid";
                nvc["username"] = _username;
                nvc["pcr-id"] = _pcrid;
                nvc["xml"] = xmlString;
                nvc["rollup"] = rollupCode;
                using (WebClient client = new WebClient())
                {
                    client.UploadValues(_gsyncUrl, "POST", nvc);
                }
                // After new contacts are inserted, queued updates are applied in the same pass.
            }
            if (PCRUpdateContacts.Count > 0)
            {
                foreach (Dictionary<string, string> pcrContact in PCRUpdateContacts)
                {
                    // This is set for each contact, from its own rollup property.
                    bool rollupMatched = false;
                    bool homeFound = false, cellFound = false, faxFound = false, workFound = false, contactChanged = false;
                    // googleLink holds the contact's Google id, which is also its URL, so the
                    // contact is fetched directly by it.
                    Contact googleContact = cr.Retrieve<Contact>(new Uri(pcrContact["googleLink"]));
                    // Built only for its Updated time and, further down, its email.
                    Contact contactFromDict = ConvertDictionaryToGoogleContact(pcrContact, rollupCode);
                    foreach (ExtendedProperty ep in googleContact.ExtendedProperties)
                    {
                        if (ep.Name == "rollup" && ep.Value == rollupCode)
                        {
                            rollupMatched = true;
                        }
                    }
                    // Phones are compared one by one only when the two timestamps differ by more
                    // than 10 seconds and the Google contact has this rollup. Example: Google
                    // updated at 12:00:05 and the server at 12:00:00 differ by 5 seconds, so the
                    // loop is skipped. All found flags then stay false, and every non-empty server
                    // phone below replaces the Google phones of its type.
                    TimeSpan dateDifference = googleContact.Updated - contactFromDict.Updated;
                    ExtensionCollection<PhoneNumber> foundPhones = new ExtensionCollection<PhoneNumber>();
                    if (Math.Abs(dateDifference.TotalSeconds) > 10)
                    {
                        if (rollupMatched)
                        {
                            // For each Google phone of a known type, the phone is kept if the
                            // server value matches. Otherwise a new phone with the server value
                            // takes its place, even when that value is empty.
                            foreach (PhoneNumber phone in googleContact.Phonenumbers)
                            {
                                if (phone.Rel == "http://schemas.google.com/g/2005#home")
                                {
                                    homeFound = true;
                                    if (pcrContact["phone"] == phone.Value)
                                    {
                                        foundPhones.Add(phone);
                                    }
                                    else
                                    {
                                        PhoneNumber ph = new PhoneNumber();
                                        ph.Value = pcrContact["phone"];
                                        ph.Rel = "http://schemas.google.com/g/2005#home";
                                        foundPhones.Add(ph);
                                        contactChanged = true;
                                    }
                                }
                                if (phone.Rel == "http://schemas.google.com/g/2005#mobile")
                                {
                                    cellFound = true;
                                    if (pcrContact["cellPhone"] == phone.Value)
                                    {
                                        foundPhones.Add(phone);
                                    }
                                    else
                                    {
                                        PhoneNumber ph = new PhoneNumber();
                                        ph.Value = pcrContact["cellPhone"];
                                        ph.Rel = "http://schemas.google.com/g/2005#mobile";
                                        foundPhones.Add(ph);
                                        contactChanged = true;
                                    }
                                }
                                if (phone.Rel == "http://schemas.google.com/g/2005#fax")
                                {
                                    faxFound = true;
                                    if (pcrContact["fax"] == phone.Value)
                                    {
                                        foundPhones.Add(phone);
                                    }
                                    else
                                    {
                                        PhoneNumber ph = new PhoneNumber();
                                        ph.Value = pcrContact["fax"];
                                        ph.Rel = "http://schemas.google.com/g/2005#fax";
                                        foundPhones.Add(ph);
                                        contactChanged = true;
                                    }
                                }
                                if (phone.Rel == "http://schemas.google.com/g/2005#work")
                                {
                                    workFound = true;
                                    if (pcrContact["workPhone"] == phone.Value)
                                    {
                                        foundPhones.Add(phone);
                                    }
                                    else
                                    {
                                        PhoneNumber ph = new PhoneNumber();
                                        ph.Value = pcrContact["workPhone"];
                                        ph.Rel = "http://schemas.google.com/g/2005#work";
                                        foundPhones.Add(ph);
                                        contactChanged = true;
                                    }
                                }
                            }
                        }
                    }
                    // Types the loop did not see are added from the server only when the server
                    // value is non-empty.
                    if (!homeFound)
                    {
                        if (!string.IsNullOrEmpty(pcrContact["phone"]))
                        {
                            PhoneNumber ph = new PhoneNumber();
                            ph.Value = pcrContact["phone"];
                            ph.Rel = "http://schemas.google.com/g/2005#home";
                            foundPhones.Add(ph);
                            contactChanged = true;
                        }
                    }
                    if (!cellFound)
                    {
                        if (!string.IsNullOrEmpty(pcrContact["cellPhone"]))
                        {
                            PhoneNumber ph = new PhoneNumber();
                            ph.Value = pcrContact["cellPhone"];
                            ph.Rel = "http://schemas.google.com/g/2005#mobile";
                            foundPhones.Add(ph);
                            contactChanged = true;
                        }
                    }
                    if (!faxFound)
                    {
                        if (!string.IsNullOrEmpty(pcrContact["fax"]))
                        {
                            PhoneNumber ph = new PhoneNumber();
                            ph.Value = pcrContact["fax"];
                            ph.Rel = "http://schemas.google.com/g/2005#fax";
                            foundPhones.Add(ph);
                            contactChanged = true;
                        }
                    }
                    if (!workFound)
                    {
                        if (!string.IsNullOrEmpty(pcrContact["workPhone"]))
                        {
                            PhoneNumber ph = new PhoneNumber();
                            ph.Value = pcrContact["workPhone"];
                            ph.Rel = "http://schemas.google.com/g/2005#work";
                            foundPhones.Add(ph);
                            contactChanged = true;
                        }
                    }
                    // Each phone found above replaces Google's phones of the same type; phones of
                    // other types stay.
                    foreach (PhoneNumber ph in googleContact.Phonenumbers.Where(p => foundPhones.Any(f => f.Rel == p.Rel)).ToList())
                    {
                        googleContact.Phonenumbers.Remove(ph);
                    }
                    foreach (PhoneNumber ph in foundPhones)
                    {
                        googleContact.Phonenumbers.Add(ph);
                    }
                    // The server's email overwrites Google's first one, or is added when Google has
                    // none.
                    if (!string.IsNullOrEmpty(pcrContact["email"]) && googleContact.Emails.Count > 0 && pcrContact["email"] != googleContact.Emails[0].Address)
                    {
                        googleContact.Emails[0].Address = pcrContact["email"];
                        contactChanged = true;
                    }
                    else if (!string.IsNullOrEmpty(pcrContact["email"]) && googleContact.Emails.Count == 0)
                    {
                        // contactFromDict has this email as its first entry, because
                        // ConvertDictionaryToGoogleContact adds it whenever email is non-empty.
                        googleContact.Emails.Add(contactFromDict.Emails[0]);
                        contactChanged = true;
                    }
                    // Names are taken from the server when either one is non-empty and either one
                    // differs. Both are overwritten together, so an empty first name on the server
                    // clears Google's.
                    if (!string.IsNullOrEmpty(pcrContact["firstName"]) || !string.IsNullOrEmpty(pcrContact["lastName"]))
                    {
                        if (pcrContact["firstName"] != googleContact.Name.GivenName || pcrContact["lastName"] != googleContact.Name.FamilyName)
                        {
                            contactChanged = true;
                            googleContact.Name.GivenName = pcrContact["firstName"];
                            googleContact.Name.FamilyName = pcrContact["lastName"];
                        }
                    }
                    // Google is written only when something differed, so an unchanged contact
                    // costs one read and no write.
                    if (contactChanged)
                    {
                        cr.Update(googleContact);
                        lastSync = DateTime.Now;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Tells the server that the contact sync for this rollup has finished. Setting Proxy to
        /// null skips the default proxy, GetResponse throws a WebException on an error status, and
        /// the response is closed without being read.
        /// </summary>
        private bool UpdateLastContactSync(string rollup)
        {
            // The username is URL-encoded in the query string.
            string url = _gsyncUrl + "?action=setlastsync&username=" + Uri.EscapeDataString(_username) + "&pcr-id=" + _pcrid + "&contact=true&rollup=" + rollup;
            HttpWebRequest updateRequest = (HttpWebRequest)HttpWebRequest.Create(url);
            updateRequest.Proxy = null;
            updateRequest.Method = "GET";
            HttpWebResponse updateResponse = (HttpWebResponse)updateRequest.GetResponse();
            updateResponse.Close();
            return true;
        }

        /// <summary>
        /// Maps a server record to a new, unsaved Google contact: each non-empty phone by type, the
        /// sync group and My Contacts memberships, a primary home email, the names, and the "pcr"
        /// and "rollup" properties. It reads the keys phone, fax, cellPhone, workPhone, email,
        /// firstName, lastName, candidateId and lastModified, and any missing key throws
        /// KeyNotFoundException.
        /// </summary>
        private Contact ConvertDictionaryToGoogleContact(Dictionary<string, string> pcrContact, string rollup)
        {
            EMail e = new EMail();
            PhoneNumber ph = new PhoneNumber();
            PhoneNumber fax = new PhoneNumber();
            PhoneNumber mobile = new PhoneNumber();
            PhoneNumber work = new PhoneNumber();
            ExtendedProperty candidateId = new ExtendedProperty();
            ExtendedProperty rollupProp = new ExtendedProperty();
            GroupMembership grp = new GroupMembership();
            GroupMembership myContacts = new GroupMembership();
            Contact con = new Contact();
            if (!string.IsNullOrEmpty(pcrContact["phone"]))
            {
                ph.Value = pcrContact["phone"];
                ph.Rel = "http://schemas.google.com/g/2005#home";
                con.Phonenumbers.Add(ph);
            }
            if (!string.IsNullOrEmpty(pcrContact["fax"]))
            {
                fax.Value = pcrContact["fax"];
                fax.Rel = "http://schemas.google.com/g/2005#fax";
                con.Phonenumbers.Add(fax);
            }
            if (!string.IsNullOrEmpty(pcrContact["cellPhone"]))
            {
                mobile.Value = pcrContact["cellPhone"];
                mobile.Rel = "http://schemas.google.com/g/2005#mobile";
                con.Phonenumbers.Add(mobile);
            }
            if (!string.IsNullOrEmpty(pcrContact["workPhone"]))
            {
                work.Value = pcrContact["workPhone"];
                work.Rel = "http://schemas.google.com/g/2005#work";
                con.Phonenumbers.Add(work);
            }
            // SyncContacts sets _pcrGroupId to the stored link, or to the group it just created,
            // before this is called.
            if (_pcrGroupId == "")
            {
                grp.HRef = _pcrGroup.Id;
            }
            else
            {
                grp.HRef = _pcrGroupId;
            }
            // Needs SetMyContactGroup to have found the group; with _myContacts null this line
            // throws NullReferenceException.
            myContacts.HRef = _myContacts.Id;
            con.GroupMembership.Add(grp);
            con.GroupMembership.Add(myContacts);
            if (!string.IsNullOrEmpty(pcrContact["email"]))
            {
                e.Address = pcrContact["email"];
                e.Primary = true;
                e.Rel = "http://schemas.google.com/g/2005#home";
                con.Emails.Add(e);
            }
            con.Name.GivenName = pcrContact["firstName"];
            con.Name.FamilyName = pcrContact["lastName"];
            candidateId.Name = "pcr";
            if (!string.IsNullOrEmpty(pcrContact["candidateId"]))
            {
                candidateId.Value = pcrContact["candidateId"];
            }
            else
            {
                // A fixed value keeps the "pcr" property set even without a candidate id, so
                // SyncContacts treats the contact as linked when it is read back from Google.
                candidateId.Value = "abcd";
            }
            con.ExtendedProperties.Add(candidateId);
            rollupProp.Name = "rollup";
            rollupProp.Value = rollup;
            con.ExtendedProperties.Add(rollupProp);
            // Updated carries the server time so SyncContactsToGoogle can compare it with
            // Google's. A failed parse sets it to DateTime.MinValue, and an empty value leaves the
            // default.
            if (!string.IsNullOrEmpty(pcrContact["lastModified"]))
            {
                DateTime lastModifiedInPCR;
                DateTime.TryParseExact(pcrContact["lastModified"], "s", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AssumeUniversal, out lastModifiedInPCR);
                con.Updated = lastModifiedInPCR;
            }
            return con;
        }

        /// <summary>
        /// Downloads the server's contact list as JSON, expected to be an array of objects with
        /// string values. initial is written into the query as True or False.
        /// </summary>
        private List<Dictionary<string, string>> GetAllContactJson(bool initial, string rollup)
        {
            string jsonData;
            string url = _gsyncUrl + "?action=retrievecontacts&initial=" + initial + "&&pcr-id=" + _pcrid + "&username=" + Uri.EscapeDataString(_username) + "&rollup=" + rollup;
            using (WebClient client = new WebClient())
            {
                var output = client.DownloadData(url);
                // The body is decoded as UTF-8 before the JSON is parsed.
                jsonData = Encoding.UTF8.GetString(output);
            }
            // Line breaks are removed, then Json.NET maps each object to one dictionary per
            // contact.
            jsonData = jsonData.Replace("\r\n", "");
            var contacts = JsonConvert.DeserializeObject<List<Dictionary<string, string>>>(jsonData);
            return contacts;
        }

        /// <summary>
        /// Reads the sync group's contacts from the default user's feed, so _pcrGroupId must be set
        /// first. StartDate limits the feed to contacts updated since that time, and AutoPaging
        /// lets the returned feed's entries span all pages.
        /// </summary>
        private Feed<Contact> RetrieveGoogleContacts(DateTime? minimumChangeDate)
        {
            RequestSettings settings = new RequestSettings(APPNAME, _token);
            settings.AutoPaging = true;
            ContactsRequest cr = new ContactsRequest(settings);

            ContactsQuery query = new ContactsQuery(ContactsQuery.CreateContactsUri("default"));
            query.Group = _pcrGroupId;
            if (minimumChangeDate.HasValue)
            {
                query.StartDate = minimumChangeDate.Value;
            }
            return cr.Get<Contact>(query);
        }

        private ContactsService GetContactService()
        {
            if (_contactService == null)
            {
                GAuthSubRequestFactory authSubFactory = new GAuthSubRequestFactory("cl", APPNAME);
                _contactService = new ContactsService(APPNAME);
                _contactService.RequestFactory = authSubFactory;
            }

            return _contactService;
        }

        /// <summary>
        /// Finds the My Contacts system group by its title among all groups; if none matches,
        /// _myContacts keeps its earlier value.
        /// </summary>
        private void SetMyContactGroup()
        {
            RequestSettings settings = new RequestSettings(APPNAME, _token);
            settings.AutoPaging = true;
            ContactsRequest cr = new ContactsRequest(settings);
            Feed<Google.Contacts.Group> groups = cr.GetGroups();
            foreach (Google.Contacts.Group g in groups.Entries)
            {
                if (g.Title == "System Group: My Contacts")
                {
                    _myContacts = g;
                    break;
                }
            }
        }

        /// <summary>
        /// Creates a new contact group titled with a fixed prefix followed by _dbname (nothing
        /// follows the prefix when _dbname is null). The inserted group is kept, and its Id becomes
        /// the sync group id.
        /// </summary>
        private void CreatePCRContactGroup()
        {
            string baseUri = "http://www.google.com/m8/feeds/groups/default/full";
            RequestSettings settings = new RequestSettings(APPNAME, _token);
            ContactsRequest cr = new ContactsRequest(settings);
            Google.Contacts.Group newGroup = new Google.Contacts.Group();
            newGroup.Title = "PCRecruiter " + _dbname;
            _pcrGroup = cr.Insert<Google.Contacts.Group>(new Uri(baseUri), newGroup);
        }

        private void SaveContactGroupLink()
        {
            // The new group's id is URL-encoded, so the server receives the link that later syncs
            // pass in as groupLink.
            string url = _gsyncUrl + "?action=savecontactlink&username=" + Uri.EscapeDataString(_username) + "&pcr-id=" + _pcrid + "&contactLink=" + Uri.EscapeDataString(_pcrGroup.Id) + "&rollup=" + _rollup;
            // Sent as a GET without a proxy, like UpdateLastContactSync. _rollup must already hold
            // this sync's rollup code, which SyncContacts sets first.
            HttpWebRequest updateRequest = (HttpWebRequest)HttpWebRequest.Create(url);
            updateRequest.Proxy = null;
            updateRequest.Method = "GET";
            HttpWebResponse updateResponse = (HttpWebResponse)updateRequest.GetResponse();
            updateResponse.Close();
        }
    }
}
