// Stand-in for Microsoft Exchange Web Services, which can't be had here: items, mail messages and their parts.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Microsoft.Exchange.WebServices.Data
{
    public sealed class ItemId
    {
        public ItemId(string uniqueId)
        {
            UniqueId = uniqueId;
        }

        public string UniqueId { get; private set; }
    }

    /// <summary>
    /// An item is stored as one XML file, named by its ID, in its folder; the root element names its class.
    /// </summary>
    public abstract class Item
    {
        internal readonly ExchangeService Service;

        protected Item(ExchangeService service)
        {
            Service = service;
        }

        public ItemId Id { get; private set; }

        public string Subject { get; set; }

        public void Save(FolderId parentFolderId)
        {
            Mailbox.Check(Service);
            if (Id != null)
                throw new ServiceLocalException("This operation can't be performed because this service object already has an ID. To update this service object, use the Update() method instead.");
            string folder = Mailbox.FolderPath(parentFolderId);
            XElement data = ToXml();
            // The ID is a new GUID in hex, where the real server returns its own opaque ID.
            Id = new ItemId(Guid.NewGuid().ToString("N"));
            data.Save(Path.Combine(folder, Id.UniqueId + ".xml"));
        }

        public void Save(WellKnownFolderName parentFolderName)
        {
            Save(new FolderId(parentFolderName));
        }

        public void Update(ConflictResolutionMode conflictResolutionMode)
        {
            Mailbox.Check(Service);
            if (Id == null)
                throw new ServiceLocalException("This operation can't be performed because this service object doesn't have an Id.");
            ToXml().Save(Mailbox.ItemFile(Id));
        }

        internal static Item Load(ExchangeService service, string file)
        {
            XElement data = XElement.Load(file);
            Item item = data.Name == "Contact" ? (Item)new Contact(service) : new EmailMessage(service);
            item.Id = new ItemId(Path.GetFileNameWithoutExtension(file));
            item.Subject = (string)data.Element("Subject");
            item.Read(data);
            return item;
        }

        XElement ToXml()
        {
            XElement data = new XElement(GetType().Name);
            Put(data, "Subject", Subject);
            Write(data);
            return data;
        }

        internal abstract void Write(XElement data);

        /// <summary>Only what part 001 reads back is read: a message's own parts never are.</summary>
        internal virtual void Read(XElement data)
        {
        }

        internal static void Put(XElement data, string name, string value)
        {
            if (value != null) data.Add(new XElement(name, value));
        }
    }

    /// <summary>
    /// Only HTML exists here. The real BodyType also has Text.
    /// </summary>
    public enum BodyType { HTML }

    public sealed class MessageBody
    {
        public MessageBody(BodyType bodyType, string text)
        {
            BodyType = bodyType;
            Text = text;
        }

        public BodyType BodyType { get; set; }

        public string Text { get; set; }
    }

    public class EmailAddress
    {
        public EmailAddress()
        {
        }

        public EmailAddress(string name, string smtpAddress)
        {
            Name = name;
            Address = smtpAddress;
        }

        public string Name { get; set; }

        public string Address { get; set; }

        internal XElement ToXml(string element)
        {
            XElement data = new XElement(element);
            Item.Put(data, "Name", Name);
            Item.Put(data, "Address", Address);
            return data;
        }

        internal static EmailAddress FromXml(XElement data)
        {
            return new EmailAddress((string)data.Element("Name"), (string)data.Element("Address"));
        }
    }

    public sealed class EmailAddressCollection : List<EmailAddress>
    {
        public void Add(string smtpAddress)
        {
            Add(new EmailAddress(null, smtpAddress));
        }
    }

    /// <summary>Files are read when the message is saved or sent, as the real library does.</summary>
    public sealed class AttachmentCollection
    {
        internal readonly List<string> Files = new List<string>();

        /// <summary>
        /// Nothing is returned here, while the real method returns the new FileAttachment.
        /// </summary>
        public void AddFileAttachment(string fileName)
        {
            Files.Add(fileName);
        }
    }

    public class EmailMessage : Item
    {
        public EmailMessage(ExchangeService service) : base(service)
        {
            ToRecipients = new EmailAddressCollection();
            CcRecipients = new EmailAddressCollection();
            BccRecipients = new EmailAddressCollection();
            Attachments = new AttachmentCollection();
        }

        public MessageBody Body { get; set; }

        public EmailAddress From { get; set; }

        public EmailAddressCollection ToRecipients { get; private set; }

        public EmailAddressCollection CcRecipients { get; private set; }

        public EmailAddressCollection BccRecipients { get; private set; }

        public AttachmentCollection Attachments { get; private set; }

        /// <summary>The server sends from the signed-in mailbox and keeps the copy in Sent Items.</summary>
        public void SendAndSaveCopy()
        {
            Mailbox.Check(Service);
            List<EmailAddress> recipients = ToRecipients.Concat(CcRecipients).Concat(BccRecipients).ToList();
            if (recipients.Count == 0)
                throw new ServiceResponseException("At least one recipient is required, but none were found.");
            if (recipients.Any(r => r.Address == null || r.Address.IndexOf('@') <= 0))
                throw new ServiceResponseException("At least one recipient isn't valid.");
            From = new EmailAddress(null, ((WebCredentials)Service.Credentials).UserName);
            // Nothing is delivered here: the message is only written to Sent Items with the
            // signed-in user as sender.
            Save(WellKnownFolderName.SentItems);
        }

        internal override void Write(XElement data)
        {
            if (Body != null) data.Add(new XElement("Body", new XAttribute("Type", Body.BodyType), Body.Text ?? ""));
            if (From != null) data.Add(From.ToXml("From"));
            data.Add(ToRecipients.Select(r => r.ToXml("To")), CcRecipients.Select(r => r.ToXml("Cc")), BccRecipients.Select(r => r.ToXml("Bcc")));
            data.Add(Attachments.Files.Select(f => new XElement("Attachment", new XAttribute("Name", Path.GetFileName(f)), Convert.ToBase64String(File.ReadAllBytes(f)))));
        }
    }
}
