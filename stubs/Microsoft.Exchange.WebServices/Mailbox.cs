// Stand-in for Microsoft Exchange Web Services, which can't be had here: the mailbox's own work, kept as files.
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Linq;

namespace Microsoft.Exchange.WebServices.Data
{
    /// <summary>
    /// The mailbox lives in the folder that EWS_STANDIN_DIR names. account.txt there holds user=, password=
    /// and optionally url= lines: the one account the mailbox accepts and the EWS URL it answers at.
    /// Each mail folder is a sub-folder (folder.xml holds its name and parent), each item an XML file in it.
    /// </summary>
    internal static class Mailbox
    {
        internal const string DirVariable = "EWS_STANDIN_DIR";
        const string FolderFile = "folder.xml";

        internal static string Root
        {
            get
            {
                string dir = Environment.GetEnvironmentVariable(DirVariable);
                if (string.IsNullOrEmpty(dir) || !Directory.Exists(dir))
                    throw new ServiceRequestException("The request failed. No mailbox folder is named by " + DirVariable + ".");
                return dir;
            }
        }

        internal static Dictionary<string, string> Account()
        {
            Dictionary<string, string> account = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            string file = Path.Combine(Root, "account.txt");
            if (File.Exists(file))
            {
                foreach (string line in File.ReadAllLines(file))
                {
                    int eq = line.IndexOf('=');
                    if (eq > 0) account[line.Substring(0, eq).Trim()] = line.Substring(eq + 1).Trim();
                }
            }
            return account;
        }

        internal static string Setting(Dictionary<string, string> account, string key)
        {
            string value;
            return account.TryGetValue(key, out value) ? value : null;
        }

        /// <summary>
        /// Every call that the real library sends to the server passes here first, as the server checks each request.
        /// </summary>
        internal static void Check(ExchangeService service)
        {
            if (service.Url == null)
                throw new ServiceLocalException("The Url property on the ExchangeService object must be set.");
            Dictionary<string, string> account = Account();
            string url = Setting(account, "url");
            if (url != null && !string.Equals(new Uri(url).AbsoluteUri, service.Url.AbsoluteUri, StringComparison.OrdinalIgnoreCase))
                throw new ServiceRequestException("The request failed. The remote name could not be resolved: '" + service.Url.Host + "'");
            WebCredentials credentials = service.Credentials as WebCredentials;
            string user = Setting(account, "user");
            if (credentials == null || user == null
                || !string.Equals(credentials.UserName, user, StringComparison.OrdinalIgnoreCase)
                || credentials.Password != Setting(account, "password"))
                throw new ServiceRequestException("The request failed. The remote server returned an error: (401) Unauthorized.");
        }

        /// <summary>
        /// A well-known folder is made on first use; any other ID must name a folder made by Folder.Save.
        /// </summary>
        internal static string FolderPath(FolderId id)
        {
            string name = id.UniqueId ?? "";
            string path = IsFileName(name) ? Path.Combine(Root, name) : null;
            if (path != null && id.WellKnown && !Directory.Exists(path))
            {
                Directory.CreateDirectory(path);
                new XElement("Folder", new XElement("DisplayName", name)).Save(Path.Combine(path, FolderFile));
            }
            if (path == null || !File.Exists(Path.Combine(path, FolderFile)))
                throw new ServiceResponseException("The specified folder could not be found in the store.");
            return path;
        }

        /// <summary>IDs become file names (and search patterns), so one that could reach outside the mailbox or match others names nothing.</summary>
        static bool IsFileName(string id)
        {
            return id.Length > 0 && id != "." && id != ".." && id.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 && id.IndexOfAny(new[] { '*', '?' }) < 0;
        }

        internal static IEnumerable<Folder> ChildFolders(ExchangeService service, FolderId parent)
        {
            string parentId = Path.GetFileName(FolderPath(parent));
            foreach (string dir in Directory.GetDirectories(Root))
            {
                string file = Path.Combine(dir, FolderFile);
                if (!File.Exists(file)) continue;
                XElement data = XElement.Load(file);
                if ((string)data.Element("ParentFolderId") == parentId)
                    yield return new Folder(service, new FolderId(Path.GetFileName(dir)), (string)data.Element("DisplayName"));
            }
        }

        internal static FolderId CreateFolder(FolderId parent, string displayName)
        {
            string parentId = Path.GetFileName(FolderPath(parent));
            string id = Guid.NewGuid().ToString("N");
            string path = Path.Combine(Root, id);
            Directory.CreateDirectory(path);
            new XElement("Folder", new XElement("DisplayName", displayName), new XElement("ParentFolderId", parentId)).Save(Path.Combine(path, FolderFile));
            return new FolderId(id);
        }

        internal static IEnumerable<Item> Items(ExchangeService service, FolderId folder)
        {
            foreach (string file in Directory.GetFiles(FolderPath(folder), "*.xml"))
                if (Path.GetFileName(file) != FolderFile) yield return Item.Load(service, file);
        }

        internal static string ItemFile(ItemId id)
        {
            string[] files = IsFileName(id.UniqueId ?? "")
                ? Directory.GetFiles(Root, id.UniqueId + ".xml", SearchOption.AllDirectories) : new string[0];
            if (files.Length == 0) throw new ServiceResponseException("The specified object was not found in the store.");
            return files[0];
        }
    }
}
