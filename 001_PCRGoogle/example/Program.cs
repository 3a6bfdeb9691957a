// Authorizes against the Google stand-in and runs both syncs against a running server:
//   PCRGoogleExample.exe BASEURL USER|DB PCRID [CALENDARLINK] [GROUPLINK]
// Without links, the calendar and the contact group are created. Contacts use the rollup "R1".
using System;

class Program
{
    static void Main(string[] args)
    {
        string baseUrl = args[0], login = args[1], pcrid = args[2];
        string calendarLink = args.Length > 3 ? args[3] : "", groupLink = args.Length > 4 ? args[4] : "";
        var calendar = new PCRGoogle.Calendar(login, pcrid, baseUrl);
        var contacts = new PCRGoogle.Contacts(login, pcrid, baseUrl);
        Console.WriteLine("authorization URL: " + calendar.GetAuthorizationUrl("http://localhost/back"));
        string token = calendar.ExchangeForPermanentToken("one-time-token");
        Console.WriteLine("session token: " + token + ", valid: " + calendar.IsTokenValid(token));
        contacts.SetAuthToken(token);
        Console.WriteLine("SyncEvents: " + calendar.SyncEvents(calendarLink, DateTime.Today.AddDays(-30), "America/New_York", "Cleveland", "Synced events"));
        Console.WriteLine("calendar URL: " + calendar.GetCalendarUrl());
        Console.WriteLine("SyncContacts: " + contacts.SyncContacts(groupLink, null, "R1", "R1"));
    }
}
