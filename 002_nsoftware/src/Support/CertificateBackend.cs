// Reads certificates for the certificate selector from the user and machine stores and from PFX files, and reports them to its owner.
namespace WebSocketClient {
  using System;
  using System.Security.Cryptography;
  using System.Security.Cryptography.X509Certificates;
  using System.Text;
  using System.Text.RegularExpressions;
  using nsoftware.AlsaTro;

  internal sealed class CertificateBackend {
    /// <summary>
    /// .NET cannot list the names of the stores, so the standard ones are tried in this order;
    /// the personal store comes first because the dialog opens the first store listed.
    /// </summary>
    private static readonly StoreName[] StoreNames = {
      StoreName.My, StoreName.Root, StoreName.CertificateAuthority, StoreName.TrustedPeople,
      StoreName.TrustedPublisher, StoreName.AuthRoot, StoreName.AddressBook, StoreName.Disallowed };

    private readonly ICertificateEvents owner;
    private int storeType;
    private byte[] store = new byte[0];
    private string password = "";
    private X509Certificate2Collection certificates = new X509Certificate2Collection();
    /// <summary>
    /// The certificate the user clicked last.
    /// </summary>
    internal CertificateEntry selected;

    /// <summary>
    /// The owner receives the store and certificate listings; the context is the owner again here.
    /// </summary>
    internal CertificateBackend(object owner, object context) {
      this.owner = (ICertificateEvents)owner;
    }

    internal void SetStoreType(int storeType) {
      this.storeType = storeType;
    }
    internal void SetStorePassword(string password) {
      this.password = password;
    }
    internal int GetStoreType() {
      return storeType;
    }
    internal byte[] GetStore() {
      return store;
    }
    internal string GetStorePassword() {
      return password;
    }
    internal void SetSelectedCertificate(CertificateEntry entry) {
      selected = entry;
    }

    internal void ListUserStores() {
      ListStores(StoreLocation.CurrentUser);
    }
    internal void ListSystemStores() {
      ListStores(StoreLocation.LocalMachine);
    }

    /// <summary>
    /// Only stores that exist are reported; opening one that does not would create it under Mono.
    /// </summary>
    private void ListStores(StoreLocation location) {
      foreach (StoreName name in StoreNames) {
        X509Store candidate = new X509Store(name, location);
        try {
          candidate.Open(OpenFlags.ReadOnly | OpenFlags.OpenExistingOnly);
          owner.FireStoreList(candidate.Name);
        } catch (CryptographicException) {
        } finally {
          candidate.Close();
        }
      }
    }

    /// <summary>
    /// Opens the store of the current type with the current password. A PFX that does not open
    /// (a wrong password) throws and leaves nothing to list.
    /// </summary>
    internal void OpenStore(byte[] store) {
      this.store = store;
      certificates = new X509Certificate2Collection();
      certificates = Open(storeType, store, password);
    }

    internal void ListCertificates() {
      foreach (X509Certificate2 cert in certificates) {
        owner.FireCertList(Encode(cert), cert.Subject, cert.Issuer, cert.SerialNumber, cert.HasPrivateKey);
      }
    }

    /// <summary>
    /// Store type 0 is a user store and 1 a machine store, both by name; 2 is a PFX file by path.
    /// </summary>
    internal static X509Certificate2Collection Open(int storeType, byte[] store, string password) {
      X509Certificate2Collection found = new X509Certificate2Collection();
      switch (storeType) {
        case (int)CertStoreTypes.cstUser:
        case (int)CertStoreTypes.cstMachine: {
          X509Store certStore = new X509Store(CertificateTextHelper.DecodeUtf8(store), storeType == (int)CertStoreTypes.cstUser ? StoreLocation.CurrentUser : StoreLocation.LocalMachine);
          certStore.Open(OpenFlags.ReadOnly | OpenFlags.OpenExistingOnly);
          found.AddRange(certStore.Certificates);
          certStore.Close();
          break;
        }
        case (int)CertStoreTypes.cstPFXFile: {
          found.Import(CertificateTextHelper.DecodeUtf8(store), password, X509KeyStorageFlags.DefaultKeySet);
          break;
        }
        default:
          throw new NotSupportedException("Store type " + storeType + " has no certificate list.");
      }
      return found;
    }

    /// <summary>
    /// Certificates travel as the Base64 text of their encoding, which the listing events decode
    /// as text.
    /// </summary>
    internal static byte[] Encode(X509Certificate2 cert) {
      return Encoding.ASCII.GetBytes(Convert.ToBase64String(cert.RawData));
    }

    /// <summary>
    /// Takes PEM text, bare Base64 text or DER bytes.
    /// </summary>
    internal static X509Certificate2 ReadCertificate(byte[] data) {
      string text = Encoding.ASCII.GetString(data);
      Match pem = Regex.Match(text, "-----BEGIN CERTIFICATE-----(.*?)-----END CERTIFICATE-----", RegexOptions.Singleline);
      try {
        return new X509Certificate2(Convert.FromBase64String(pem.Success ? pem.Groups[1].Value : text));
      } catch (FormatException) {
        return new X509Certificate2(data);
      }
    }
  }
}
