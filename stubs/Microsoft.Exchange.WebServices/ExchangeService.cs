// Stand-in for Microsoft Exchange Web Services, which can't be had here: the service, its credentials and errors.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace Microsoft.Exchange.WebServices.Data
{
    public enum ExchangeVersion { Exchange2013_SP1 }

    public enum WellKnownFolderName { MsgFolderRoot, SentItems, Contacts }

    public enum ConflictResolutionMode { AlwaysOverwrite }

    public delegate bool AutodiscoverRedirectionUrlValidationCallback(string redirectionUrl);

    public abstract class ExchangeCredentials
    {
    }

    public sealed class WebCredentials : ExchangeCredentials
    {
        internal readonly string UserName;
        internal readonly string Password;

        public WebCredentials(string username, string password)
        {
            UserName = username;
            Password = password;
        }
    }

    public class ExchangeService
    {
        /// <summary>
        /// The requested version is ignored here, while the real service keeps it as
        /// RequestedServerVersion.
        /// </summary>
        public ExchangeService(ExchangeVersion requestedServerVersion)
        {
        }

        public ExchangeCredentials Credentials { get; set; }

        public Uri Url { get; set; }

        /// <summary>
        /// The mailbox's autodiscover knows only its own domain and answers with a redirection to its url= setting,
        /// which the callback must allow, as for an Office 365 mailbox.
        /// </summary>
        public void AutodiscoverUrl(string emailAddress, AutodiscoverRedirectionUrlValidationCallback validateRedirectionUrlCallback)
        {
            Dictionary<string, string> account = Mailbox.Account();
            string user = Mailbox.Setting(account, "user") ?? "";
            string url = Mailbox.Setting(account, "url");
            int at = (emailAddress ?? "").IndexOf('@');
            if (at < 0 || url == null || !string.Equals(emailAddress.Substring(at), user.Substring(Math.Max(0, user.IndexOf('@'))), StringComparison.OrdinalIgnoreCase))
                throw new AutodiscoverLocalException("The Autodiscover service couldn't be located.");
            if (validateRedirectionUrlCallback == null || !validateRedirectionUrlCallback(url))
                throw new AutodiscoverLocalException("Autodiscover blocked a potentially insecure redirection to " + url + ".");
            Url = new Uri(url);
        }

        public FindFoldersResults FindFolders(WellKnownFolderName parentFolderName, SearchFilter searchFilter, FolderView view)
        {
            Mailbox.Check(this);
            return new FindFoldersResults(Mailbox.ChildFolders(this, new FolderId(parentFolderName)).Where(searchFilter.Matches).Take(view.PageSize));
        }

        public FindItemsResults<Item> FindItems(WellKnownFolderName parentFolderName, SearchFilter searchFilter, ItemView view)
        {
            Mailbox.Check(this);
            return new FindItemsResults<Item>(Mailbox.Items(this, new FolderId(parentFolderName)).Where(searchFilter.Matches).Take(view.PageSize));
        }
    }

    /// <summary>
    /// Only the items are kept here. The real results also give TotalCount and MoreAvailable for
    /// paging.
    /// </summary>
    public sealed class FindItemsResults<TItem> where TItem : Item
    {
        internal FindItemsResults(IEnumerable<TItem> items)
        {
            Items = new Collection<TItem>(items.ToList());
        }

        public Collection<TItem> Items { get; private set; }
    }

    public sealed class ItemView
    {
        public ItemView(int pageSize)
        {
            PageSize = pageSize;
        }

        public int PageSize { get; set; }
    }

    /// <summary>Errors found before anything is sent.</summary>
    public class ServiceLocalException : Exception
    {
        public ServiceLocalException(string message) : base(message)
        {
        }
    }

    public class AutodiscoverLocalException : ServiceLocalException
    {
        public AutodiscoverLocalException(string message) : base(message)
        {
        }
    }

    public class ServiceRemoteException : Exception
    {
        public ServiceRemoteException(string message) : base(message)
        {
        }
    }

    /// <summary>The request did not get through: unreachable server or refused credentials.</summary>
    public class ServiceRequestException : ServiceRemoteException
    {
        public ServiceRequestException(string message) : base(message)
        {
        }
    }

    /// <summary>The server answered with an error, such as a missing folder or item.</summary>
    public class ServiceResponseException : ServiceRemoteException
    {
        /// <summary>
        /// Only the message is carried here. The real exception also has an ErrorCode that callers
        /// can check.
        /// </summary>
        public ServiceResponseException(string message) : base(message)
        {
        }
    }
}
