// Stand-in for Microsoft Exchange Web Services, which can't be had here: contacts and their dictionaries.
using System.Collections.Generic;
using System.Xml.Linq;

namespace Microsoft.Exchange.WebServices.Data
{
    /// <summary>
    /// Each enum here has only one key. In the real library, EmailAddressKey also has EmailAddress2
    /// and EmailAddress3, PhysicalAddressKey has Home and Other, and PhoneNumberKey has many kinds,
    /// such as MobilePhone and HomePhone.
    /// </summary>
    public enum EmailAddressKey { EmailAddress1 }

    public enum PhysicalAddressKey { Business }

    public enum PhoneNumberKey { BusinessPhone }

    /// <summary>Setting an entry to null removes it, and reading a missing key throws, as in the real library.</summary>
    public abstract class DictionaryProperty<TKey, TEntry>
    {
        internal readonly Dictionary<TKey, TEntry> Entries = new Dictionary<TKey, TEntry>();

        public bool Contains(TKey key)
        {
            return Entries.ContainsKey(key);
        }

        internal TEntry Get(TKey key)
        {
            return Entries[key];
        }

        internal void Set(TKey key, TEntry value)
        {
            if (value == null) Entries.Remove(key); else Entries[key] = value;
        }
    }

    public sealed class EmailAddressDictionary : DictionaryProperty<EmailAddressKey, EmailAddress>
    {
        public EmailAddress this[EmailAddressKey key] { get { return Get(key); } set { Set(key, value); } }
    }

    public sealed class PhysicalAddressDictionary : DictionaryProperty<PhysicalAddressKey, PhysicalAddressEntry>
    {
        public PhysicalAddressEntry this[PhysicalAddressKey key] { get { return Get(key); } set { Set(key, value); } }
    }

    public sealed class PhoneNumberDictionary : DictionaryProperty<PhoneNumberKey, string>
    {
        public string this[PhoneNumberKey key] { get { return Get(key); } set { Set(key, value); } }
    }

    public sealed class PhysicalAddressEntry
    {
        public string Street { get; set; }

        public string City { get; set; }

        public string CountryOrRegion { get; set; }

        public string PostalCode { get; set; }
    }

    public static class ContactSchema
    {
        public static readonly PropertyDefinition EmailAddress1 = new PropertyDefinition(o =>
        {
            Contact contact = o as Contact;
            return contact != null && contact.EmailAddresses.Contains(EmailAddressKey.EmailAddress1) ? contact.EmailAddresses[EmailAddressKey.EmailAddress1].Address : null;
        });
    }

    public class Contact : Item
    {
        public Contact(ExchangeService service) : base(service)
        {
            EmailAddresses = new EmailAddressDictionary();
            PhysicalAddresses = new PhysicalAddressDictionary();
            PhoneNumbers = new PhoneNumberDictionary();
        }

        public string GivenName { get; set; }

        public string Surname { get; set; }

        public string CompanyName { get; set; }

        public string BusinessHomePage { get; set; }

        public EmailAddressDictionary EmailAddresses { get; private set; }

        public PhysicalAddressDictionary PhysicalAddresses { get; private set; }

        public PhoneNumberDictionary PhoneNumbers { get; private set; }

        public static Contact Bind(ExchangeService service, ItemId id)
        {
            Mailbox.Check(service);
            Contact contact = Load(service, Mailbox.ItemFile(id)) as Contact;
            // A stored item that is not a contact is reported here as not found. The real library
            // throws a ServiceLocalException saying the returned item type isn't compatible with
            // the requested one.
            if (contact == null) throw new ServiceResponseException("The specified object was not found in the store.");
            return contact;
        }

        internal override void Write(XElement data)
        {
            Put(data, "GivenName", GivenName);
            Put(data, "Surname", Surname);
            Put(data, "CompanyName", CompanyName);
            Put(data, "BusinessHomePage", BusinessHomePage);
            foreach (KeyValuePair<EmailAddressKey, EmailAddress> e in EmailAddresses.Entries)
            {
                XElement address = e.Value.ToXml("EmailAddress");
                address.Add(new XAttribute("Key", e.Key));
                data.Add(address);
            }
            foreach (KeyValuePair<PhoneNumberKey, string> e in PhoneNumbers.Entries)
                data.Add(new XElement("PhoneNumber", new XAttribute("Key", e.Key), e.Value));
            foreach (KeyValuePair<PhysicalAddressKey, PhysicalAddressEntry> e in PhysicalAddresses.Entries)
            {
                XElement address = new XElement("PhysicalAddress", new XAttribute("Key", e.Key));
                Put(address, "Street", e.Value.Street);
                Put(address, "City", e.Value.City);
                Put(address, "CountryOrRegion", e.Value.CountryOrRegion);
                Put(address, "PostalCode", e.Value.PostalCode);
                data.Add(address);
            }
        }

        internal override void Read(XElement data)
        {
            GivenName = (string)data.Element("GivenName");
            Surname = (string)data.Element("Surname");
            CompanyName = (string)data.Element("CompanyName");
            BusinessHomePage = (string)data.Element("BusinessHomePage");
            foreach (XElement e in data.Elements("EmailAddress"))
                EmailAddresses[Key<EmailAddressKey>(e)] = EmailAddress.FromXml(e);
            foreach (XElement e in data.Elements("PhoneNumber"))
                PhoneNumbers[Key<PhoneNumberKey>(e)] = e.Value;
            foreach (XElement e in data.Elements("PhysicalAddress"))
                PhysicalAddresses[Key<PhysicalAddressKey>(e)] = new PhysicalAddressEntry
                {
                    Street = (string)e.Element("Street"),
                    City = (string)e.Element("City"),
                    CountryOrRegion = (string)e.Element("CountryOrRegion"),
                    PostalCode = (string)e.Element("PostalCode")
                };
        }

        static TKey Key<TKey>(XElement e)
        {
            return (TKey)System.Enum.Parse(typeof(TKey), (string)e.Attribute("Key"));
        }
    }
}
