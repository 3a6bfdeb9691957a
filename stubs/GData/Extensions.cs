// Part of the stand-in for Google's data API (see Client.cs): the entry extensions.
using System;
using Google.GData.Client;

namespace Google.GData.Extensions
{
    public class ExtendedProperty : IExtensionElementFactory
    {
        public ExtendedProperty() { }
        public ExtendedProperty(string value, string name) { Value = value; Name = name; }
        public string Name { get; set; }
        public string Value { get; set; }
    }

    public class When
    {
        public When() { }
        public When(DateTime start, DateTime end) { StartTime = start; EndTime = end; }
        public DateTime StartTime { get; set; }
        public DateTime EndTime { get; set; }
    }

    public class Where
    {
        public Where() { }
        public Where(string rel, string label, string value) { Rel = rel; Label = label; ValueString = value; }
        public string Rel { get; set; }
        public string Label { get; set; }
        public string ValueString { get; set; }
    }

    public class Who
    {
        public class AttendeeStatus
        {
            public string Value { get; set; }
        }

        public AttendeeStatus Attendee_Status { get; set; }
        public string Email { get; set; }
        public string ValueString { get; set; }
    }

    public class Reminder
    {
        public enum ReminderMethod { unspecified, alert, email, sms }

        public int Days { get; set; }
        public int Hours { get; set; }
        public int Minutes { get; set; }
        public ReminderMethod Method { get; set; }
    }

    public class PhoneNumber
    {
        public string Value { get; set; }
        public string Rel { get; set; }
    }

    public class EMail
    {
        public string Address { get; set; }
        public bool Primary { get; set; }
        public string Rel { get; set; }
    }

    public class GroupMembership
    {
        public string HRef { get; set; }
    }
}
