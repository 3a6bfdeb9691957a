/*
 * Checks the sign-in helpers that Calendar and Contacts share. It covers the AuthSub request URL
 * each one builds, whether a session token from the exchange is accepted by both while a made-up
 * one is refused, and how a date is formatted for Google.
 */
using System;
using System.IO;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PCRGoogle.Tests
{
    public class AuthorizationTests
    {
        public AuthorizationTests()
        {
            // GetTempFileName creates a file, but the name with .json added does not exist yet, so
            // each test starts from a new, empty account. The variable is process-wide, which is
            // why the assembly attribute runs the tests one at a time.
            Environment.SetEnvironmentVariable("GDATA_ACCOUNT", Path.GetTempFileName() + ".json");
        }

        [Fact]
        public void AuthorizationUrlIsHttpsAndAsksForBothFeeds()
        {
            string scopes = Uri.EscapeDataString("http://www.google.com/calendar/feeds/ http://www.google.com/m8/feeds/");
            foreach (string url in new[] { new Calendar("u", "1", "").GetAuthorizationUrl("http://host/back"), new Contacts("u", "1", "").GetAuthorizationUrl("http://host/back") })
            {
                // The continue URL is passed as http but is expected back as https, escaped in
                // next; the trailing & shows that next ends there.
                Assert.Contains("next=" + Uri.EscapeDataString("https://host/back") + "&", url);
                // One escaped scope value names both the calendar and the contacts feeds.
                Assert.Contains("scope=" + scopes, url);
            }
        }

        [Fact]
        public void ExchangedTokenIsValidAndABogusOneIsNot()
        {
            string token = new Calendar("u|db", "1", "").ExchangeForPermanentToken("one-time");
            Assert.True(new Calendar("u|db", "1", "").IsTokenValid(token));
            Assert.True(new Contacts("u|db", "1", "").IsTokenValid(token));
            Assert.False(new Calendar("u|db", "1", "").IsTokenValid("bogus"));
            Assert.False(new Contacts("u|db", "1", "").IsTokenValid("bogus"));
        }

        [Fact]
        public void GoogleDatePadsEveryPart()
        {
            // Every part is padded to two digits, and milliseconds are written as three zeros.
            Assert.Equal("2009-03-07T04:05:06.000", new Contacts("", "", "").ConvertToGoogleDate(new DateTime(2009, 3, 7, 4, 5, 6)));
        }
    }
}
