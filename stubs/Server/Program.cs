// Stand-in for the program's own server, which can't be had here: one HTTP server on 127.0.0.1
// for every server call of the code. /inhale2.exe answers the Dropdown's company and position
// lists; /gsync.exe keeps the users' events, candidates, calendar ids and group links for the
// Google sync. Its data is a JSON file, written back after each change.
//   mono Server.exe PORT DATA.json
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Security;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Xml.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace PCRServerStub
{
    public static class Program
    {
        const int PageSize = 5;
        static string dataFile;
        static JObject data;

        public static void Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: Server.exe PORT DATA.json");
                Environment.Exit(2);
            }
            dataFile = args[1];
            // Dates stay the strings they are in the file.
            data = File.Exists(dataFile) ? JObject.Load(new JsonTextReader(new StringReader(File.ReadAllText(dataFile))) { DateParseHandling = DateParseHandling.None }) : new JObject();
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + int.Parse(args[0]) + "/");
            listener.Start();
            Console.WriteLine("listening on http://127.0.0.1:" + args[0]);
            while (true)
            {
                var context = listener.GetContext();
                string answer;
                int status = 200;
                try
                {
                    string body;
                    using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                        body = reader.ReadToEnd();
                    switch (context.Request.Url.AbsolutePath.ToLowerInvariant())
                    {
                        case "/inhale2.exe":
                            answer = Inhale(body);
                            break;
                        case "/gsync.exe":
                            var values = new NameValueCollection(context.Request.QueryString);
                            if (context.Request.HttpMethod == "POST")
                                values.Add(HttpUtility.ParseQueryString(body));
                            lock (data)
                                answer = GSync(values);
                            break;
                        default:
                            status = 404;
                            answer = "not found";
                            break;
                    }
                }
                catch (Exception ex)
                {
                    status = 500;
                    answer = ex.Message;
                }
                var bytes = Encoding.UTF8.GetBytes(answer);
                context.Response.StatusCode = status;
                context.Response.ContentLength64 = bytes.Length;
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                context.Response.Close();
            }
        }

        static JArray List(JObject owner, string name)
        {
            return (JArray)(owner[name] ?? (owner[name] = new JArray()));
        }

        static JObject Obj(JObject owner, string name)
        {
            return (JObject)(owner[name] ?? (owner[name] = new JObject()));
        }

        static void Save()
        {
            File.WriteAllText(dataFile, data.ToString(Formatting.Indented));
        }

        static string Tag(string tag, string xml)
        {
            var m = Regex.Match(xml, "<" + tag + ">(.*?)</" + tag + ">", RegexOptions.Singleline);
            return m.Success ? m.Groups[1].Value : "";
        }

        // COMPANYLIST matches companies on company_name, POSITIONLIST positions on job_title, in any
        // case; page n of the matches, with BOF/EOF flags.
        static string Inhale(string body)
        {
            string[] fields;
            string list, match;
            switch (Tag("ACTION", body))
            {
                case "COMPANYLIST":
                    list = "companies"; match = "company_name";
                    fields = new[] { "coid", "company_name", "city", "state", "zip", "phone" };
                    break;
                case "POSITIONLIST":
                    list = "positions"; match = "job_title";
                    fields = new[] { "joid", "job_title", "position_id", "company_name", "city", "state", "date_posted" };
                    break;
                default:
                    return "<ERROR>unknown action</ERROR>";
            }
            string search = HttpUtility.HtmlDecode(Tag("SEARCH", body));
            int page;
            if (!int.TryParse(Tag("PAGE", body), out page) || page < 1)
                page = 1;
            List<JToken> matches;
            lock (data)
                matches = List(data, list).Where(r => ((string)r[match] ?? "").IndexOf(search, StringComparison.OrdinalIgnoreCase) >= 0).ToList();
            var sb = new StringBuilder();
            sb.Append("<BOF>" + (page == 1 ? "Y" : "N") + "</BOF><EOF>" + (page * PageSize >= matches.Count ? "Y" : "N") + "</EOF><records>");
            foreach (var record in matches.Skip((page - 1) * PageSize).Take(PageSize))
            {
                sb.Append("<record>");
                foreach (var field in fields)
                    sb.Append("<" + field + ">" + SecurityElement.Escape((string)record[field] ?? "") + "</" + field + ">");
                sb.Append("</record>");
            }
            return sb.Append("</records>").ToString();
        }

        static string NewId(JArray records, string idField)
        {
            return (records.Select(r => { int n; return int.TryParse((string)r[idField], out n) ? n : 0; }).DefaultIfEmpty(0).Max() + 1).ToString();
        }

        static string Now()
        {
            return DateTime.UtcNow.ToString("s", CultureInfo.InvariantCulture);
        }

        // The Google side's dates ("2009-03-07T04:05:06.000", this machine's local time) in the
        // sortable form; times of change are kept in UTC, as the sync reads them.
        static string Sortable(string googleDate, bool toUtc = true)
        {
            DateTime d;
            if (!DateTime.TryParse(googleDate, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, out d))
                return Now();
            return (toUtc ? d.ToUniversalTime() : d).ToString("s", CultureInfo.InvariantCulture);
        }

        static bool ChangedSince(JToken record, string lastSync)
        {
            return string.IsNullOrEmpty(lastSync) || string.CompareOrdinal((string)record["lastModified"] ?? "", lastSync) > 0;
        }

        static string GSync(NameValueCollection q)
        {
            var user = Obj(Obj(data, "users"), q["username"] ?? "");
            string rollup = q["rollup"] ?? "";
            bool initial = string.Equals(q["initial"], "True", StringComparison.OrdinalIgnoreCase);
            XElement xml = string.IsNullOrEmpty(q["xml"]) ? null : XElement.Parse(q["xml"]);
            switch (q["action"])
            {
                case "savecalendarid":
                    user["calendarId"] = q["calId"];
                    user["syncStart"] = q["syncStart"];
                    break;
                case "savecontactlink":
                    Obj(user, "contactLinks")[rollup] = q["contactLink"];
                    break;
                case "setlastsync":
                    if (q["contact"] == "true")
                        Obj(user, "lastContactSync")[rollup] = Now();
                    else
                        user["lastEventSync"] = Now();
                    break;
                case "retrieveevents":
                    return new JObject(new JProperty("update", new JArray(List(user, "events").Where(e => initial || ChangedSince(e, (string)user["lastEventSync"]))))).ToString();
                case "retrievecontacts":
                    string lastSync = (string)Obj(user, "lastContactSync")[rollup];
                    return new JArray(List(user, "candidates").Where(c => (string)c["rollup"] == rollup && (initial || ChangedSince(c, lastSync)))
                        .Select(c => new JObject(new[] { "candidateId", "googleLink", "lastModified", "phone", "cellPhone", "fax", "workPhone", "email", "firstName", "lastName" }
                            .Select(f => new JProperty(f, (string)c[f] ?? ""))))).ToString();
                case "savegoogleid":
                    foreach (var e in xml.Elements("event"))
                        foreach (var record in List(user, "events").Where(r => (string)r["pcrId"] == (string)e.Element("pcrid")))
                            record["googleId"] = (string)e.Element("googleid");
                    break;
                case "savegooglecontactid":
                    foreach (var c in xml.Elements("contact"))
                        foreach (var record in List(user, "candidates").Where(r => (string)r["candidateId"] == (string)c.Element("candidateid")))
                            record["googleLink"] = (string)c.Element("googleid");
                    break;
                case "dosyncfromgoogle":
                    SyncFromGoogle(xml, List(user, "events"), "new_events", "update_events", "pcr_id", "pcrId", "googleId", ReadEvent);
                    break;
                case "docontactsyncfromgoogle":
                    SyncFromGoogle(xml, List(user, "candidates"), "new_contacts", "update_contacts", "candidate_id", "candidateId", "googleLink", (c, record) =>
                    {
                        record["rollup"] = record["rollup"] ?? rollup;
                        record["googleLink"] = (string)c.Element("google_id");
                        record["firstName"] = (string)c.Element("first_name");
                        record["lastName"] = (string)c.Element("last_name");
                        record["email"] = (string)c.Element("email");
                        record["phone"] = (string)c.Element("home_phone");
                        record["cellPhone"] = (string)c.Element("cell_phone");
                        record["fax"] = (string)c.Element("fax");
                        record["lastModified"] = Sortable((string)c.Element("last_modified"));
                    });
                    break;
                default:
                    return "unknown action";
            }
            Save();
            return "OK";
        }

        // Each entry under the new list updates the record that already holds its google_id, or else
        // becomes a record with a new id; each under the update list updates the record its id names.
        static void SyncFromGoogle(XElement xml, JArray records, string newList, string updateList, string idElement, string idField, string googleField, Action<XElement, JObject> read)
        {
            foreach (var entry in xml.Elements(newList).Elements())
            {
                string googleId = (string)entry.Element("google_id");
                var record = records.OfType<JObject>().FirstOrDefault(r => !string.IsNullOrEmpty(googleId) && (string)r[googleField] == googleId);
                if (record == null)
                    records.Add(record = new JObject(new JProperty(idField, NewId(records, idField))));
                read(entry, record);
            }
            foreach (var entry in xml.Elements(updateList).Elements())
                foreach (JObject record in records.Where(r => (string)r[idField] == (string)entry.Element(idElement)).ToList())
                    read(entry, record);
        }

        static void ReadEvent(XElement e, JObject record)
        {
            record["googleId"] = (string)e.Element("google_id");
            record["startDate"] = Sortable((string)e.Element("start_date"), false);
            record["endDate"] = Sortable((string)e.Element("end_date"), false);
            record["title"] = (string)e.Element("title");
            record["location"] = (string)e.Element("location");
            record["description"] = (string)e.Element("description");
            record["lastModified"] = Sortable((string)e.Element("last_modified"));
            record["isActive"] = (string)e.Element("event_status");
            var alarm = e.Element("alarm");
            if (alarm != null)
                record["alarm"] = new JObject(new JProperty("days", (int)alarm.Element("days")), new JProperty("hours", (int)alarm.Element("hours")), new JProperty("minutes", (int)alarm.Element("minutes")), new JProperty("alarmType", "Alert"));
            var people = e.Element("attendees")?.Elements("person").ToList();
            if (people != null && people.Count > 0)
                record["attendees"] = new JArray(people.Select(p => new JObject(new JProperty("name", (string)p.Element("name")), new JProperty("email", (string)p.Element("email")), new JProperty("status", (string)p.Element("status") ?? ""))));
        }
    }
}
