// Stand-in for Microsoft Exchange Web Services, which can't be had here: mail folders and search filters.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace Microsoft.Exchange.WebServices.Data
{
    /// <summary>
    /// The constructor that takes a WellKnownFolderName is internal here, though the real FolderId
    /// offers it publicly, so outside code can build a FolderId only from a string.
    /// </summary>
    public sealed class FolderId
    {
        internal readonly bool WellKnown;

        public FolderId(string uniqueId)
        {
            UniqueId = uniqueId;
        }

        /// <summary>A well-known folder keeps its name as its ID here.</summary>
        internal FolderId(WellKnownFolderName folderName) : this(folderName.ToString())
        {
            WellKnown = true;
        }

        public string UniqueId { get; private set; }
    }

    public class Folder
    {
        readonly ExchangeService service;

        public Folder(ExchangeService service)
        {
            this.service = service;
        }

        internal Folder(ExchangeService service, FolderId id, string displayName) : this(service)
        {
            Id = id;
            DisplayName = displayName;
        }

        public FolderId Id { get; private set; }

        public string DisplayName { get; set; }

        public static Folder Bind(ExchangeService service, WellKnownFolderName name)
        {
            Mailbox.Check(service);
            FolderId id = new FolderId(name);
            Mailbox.FolderPath(id);
            // The display name is the enum's name, such as SentItems. The real server returns the
            // folder's own name, such as Sent Items.
            return new Folder(service, id, name.ToString());
        }

        /// <summary>Names are unique among a folder's children, ignoring case, as on the server.</summary>
        public void Save(WellKnownFolderName parentFolderName)
        {
            Mailbox.Check(service);
            if (Id != null)
                throw new ServiceLocalException("This operation can't be performed because this service object already has an ID. To update this service object, use the Update() method instead.");
            FolderId parent = new FolderId(parentFolderName);
            if (Mailbox.ChildFolders(service, parent).Any(f => string.Equals(f.DisplayName, DisplayName, StringComparison.OrdinalIgnoreCase)))
                throw new ServiceResponseException("A folder with the specified name already exists.");
            Id = Mailbox.CreateFolder(parent, DisplayName);
        }
    }

    public sealed class FolderView
    {
        public FolderView(int pageSize)
        {
            PageSize = pageSize;
        }

        public int PageSize { get; set; }
    }

    public sealed class FindFoldersResults
    {
        internal FindFoldersResults(IEnumerable<Folder> folders)
        {
            Folders = new Collection<Folder>(folders.ToList());
        }

        public Collection<Folder> Folders { get; private set; }
    }

    public abstract class PropertyDefinitionBase
    {
        /// <summary>Reads the property's text from a folder or item, or null where it has none.</summary>
        internal abstract string ValueOf(object owner);
    }

    public sealed class PropertyDefinition : PropertyDefinitionBase
    {
        readonly Func<object, string> read;

        internal PropertyDefinition(Func<object, string> read)
        {
            this.read = read;
        }

        internal override string ValueOf(object owner)
        {
            return read(owner);
        }
    }

    public static class FolderSchema
    {
        public static readonly PropertyDefinition DisplayName = new PropertyDefinition(o => (o as Folder)?.DisplayName);
    }

    public abstract class SearchFilter
    {
        internal abstract bool Matches(object owner);

        /// <summary>Text compares ignoring case, as Exchange does.</summary>
        public sealed class IsEqualTo : SearchFilter
        {
            readonly PropertyDefinitionBase property;
            readonly object value;

            public IsEqualTo(PropertyDefinitionBase propertyDefinition, object value)
            {
                property = propertyDefinition;
                this.value = value;
            }

            internal override bool Matches(object owner)
            {
                return string.Equals(property.ValueOf(owner), Convert.ToString(value), StringComparison.OrdinalIgnoreCase);
            }
        }
    }
}
