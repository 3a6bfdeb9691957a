// Part of the stand-in for Google's data API (see Client.cs): contact groups and contacts.
using System;
using System.Linq;
using Google.GData.Client;
using Google.GData.Contacts;
using Google.GData.Extensions;

namespace Google.Contacts
{
    public class Name
    {
        public string GivenName { get; set; }
        public string FamilyName { get; set; }
    }

    public class Group
    {
        public string Id { get; set; }
        public string Title { get; set; }
    }

    public class Contact
    {
        public string Id { get; set; }
        public Name Name { get; set; } = new Name();
        public ExtensionCollection<EMail> Emails { get; set; } = new ExtensionCollection<EMail>();
        public ExtensionCollection<PhoneNumber> Phonenumbers { get; set; } = new ExtensionCollection<PhoneNumber>();
        public ExtensionCollection<ExtendedProperty> ExtendedProperties { get; set; } = new ExtensionCollection<ExtendedProperty>();
        public ExtensionCollection<GroupMembership> GroupMembership { get; set; } = new ExtensionCollection<GroupMembership>();
        public DateTime Updated { get; set; }
    }

    public class ContactsRequest
    {
        const string GroupsFeed = Account.Feeds + "m8/feeds/groups/default/full";
        readonly RequestSettings settings;

        public ContactsRequest(RequestSettings settings) { this.settings = settings; }

        Account Authorized() { return Account.Authorized(settings.Token); }

        public Feed<Group> GetGroups()
        {
            return new Feed<Group>(Authorized().Groups);
        }

        /// <summary>A group on the groups feed, a contact on the contacts feed; the account gives
        /// the new entry its id and, for a contact, stamps Updated with its own clock.</summary>
        public T Insert<T>(Uri feedUri, T entry) where T : class
        {
            var account = Authorized();
            string uri = feedUri.AbsoluteUri;
            string id = Account.NewId();
            if (entry is Group group && uri == GroupsFeed)
            {
                group.Id = Account.Feeds + "m8/feeds/groups/default/base/" + id;
                account.Groups.Add(group);
            }
            else if (entry is Contact contact && uri == ContactsQuery.CreateContactsUri("default"))
            {
                contact.Id = Account.Feeds + "m8/feeds/contacts/default/base/" + id;
                contact.Updated = DateTime.Now;
                account.Contacts.Add(contact);
            }
            else
                throw new GDataRequestException("Cannot insert into " + uri);
            account.Save();
            return entry;
        }

        public T Retrieve<T>(Uri entryUri) where T : Contact
        {
            var contact = Authorized().Contacts.FirstOrDefault(c => c.Id == entryUri.AbsoluteUri);
            if (contact == null)
                throw new GDataRequestException("No such contact: " + entryUri);
            return (T)contact;
        }

        public Contact Update(Contact contact)
        {
            var account = Authorized();
            int index = account.Contacts.FindIndex(c => c.Id == contact.Id);
            if (index < 0)
                throw new GDataRequestException("No such contact: " + contact.Id);
            contact.Updated = DateTime.Now;
            account.Contacts[index] = contact;
            account.Save();
            return contact;
        }

        /// <summary>The contacts in query.Group (all when it is empty), updated at or after
        /// StartDate when it is set.</summary>
        public Feed<T> Get<T>(ContactsQuery query) where T : Contact
        {
            // All matches come back in one feed, whatever AutoPaging says; the real request
            // returns only the first page unless AutoPaging is set.
            return new Feed<T>(Authorized().Contacts
                .Where(c => string.IsNullOrEmpty(query.Group) || c.GroupMembership.Any(g => g.HRef == query.Group))
                .Where(c => c.Updated >= query.StartDate).Cast<T>());
        }
    }
}

namespace Google.GData.Contacts
{
    public class ContactsService
    {
        /// <summary>
        /// The application name is ignored, while the real service sends it in the user agent of
        /// its requests.
        /// </summary>
        public ContactsService(string applicationName) { }
        public GAuthSubRequestFactory RequestFactory { get; set; }
    }

    public class ContactsQuery
    {
        public ContactsQuery(string uri) { Uri = uri; }
        public string Uri { get; private set; }
        public string Group { get; set; }
        public DateTime StartDate { get; set; }

        public static string CreateContactsUri(string user)
        {
            return Account.Feeds + "m8/feeds/contacts/" + user + "/full";
        }
    }
}
