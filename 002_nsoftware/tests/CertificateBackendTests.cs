// Tests of the certificate backend: listing stores, opening a PFX by its password, and reading key files, as the certificate selector uses them.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using WebSocketClient;
using Xunit;

namespace nsoftware.AlsaTro.Tests {
  public class CertificateBackendTests {
    private static readonly string Pfx = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "selector.pfx");
    private static readonly string Pem = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "selector.pem");
    private const string Thumbprint = "1DBCFB0C8712219E5AA54C100D165169931D7377";

    /// <summary>
    /// Records what the backend reports, and builds entries the way the selector does.
    /// </summary>
    private sealed class Owner : ICertificateEvents {
      internal CertificateBackend Backend;
      internal readonly List<string> Stores = new List<string>();
      internal readonly List<CertificateEntry> Entries = new List<CertificateEntry>();
      internal readonly List<bool> PrivateKeys = new List<bool>();

      internal Owner() {
        Backend = new CertificateBackend(this, this);
      }
      internal void Open(int storeType, string store, string password) {
        Backend.SetStoreType(storeType);
        Backend.SetStorePassword(password);
        Backend.OpenStore(CertificateTextHelper.EncodeUtf8(store));
      }
      internal void List() {
        Entries.Clear();
        Backend.ListCertificates();
      }
      public void FireCertList(byte[] certEncoded, string certSubject, string certIssuer, string certSerialNumber, bool hasPrivateKey) {
        Entries.Add(new CertificateEntry(Backend.GetStoreType(), Backend.GetStore(), Backend.GetStorePassword(), certEncoded));
        PrivateKeys.Add(hasPrivateKey);
      }
      public void FireStoreList(string certStore) {
        Stores.Add(certStore);
      }
      public void FireCertChain(byte[] p0, string p1, string p2, string p3, int p4, int p5) { }
      public void FireKeyList(string p0, int p1, string p2, int p3) { }
      public void FireError(int p0, string p1) { }
      public void FireLog(int p0, string p1, string p2) { }
    }

    [Fact]
    public void MachineRootStoreIsListedWithTheCertificatesItHolds() {
      Owner owner = new Owner();
      owner.Backend.SetStoreType(1);
      owner.Backend.ListSystemStores();
      Assert.Contains("Root", owner.Stores);

      owner.Open(1, "Root", "");
      owner.List();
      X509Store root = new X509Store(StoreName.Root, StoreLocation.LocalMachine);
      root.Open(OpenFlags.ReadOnly);
      Assert.Equal(root.Certificates.Cast<X509Certificate2>().Select(c => c.Thumbprint), owner.Entries.Select(e => e.GetThumbprint()));
      root.Close();
      Assert.All(owner.Entries, e => Assert.Equal(1, e.GetStoreType()));
    }

    [Fact]
    public void PfxOpensWithItsPasswordAndDescribesItsCertificate() {
      Owner owner = new Owner();
      owner.Open(2, Pfx, "secret");
      owner.List();

      CertificateEntry entry = Assert.Single(owner.Entries);
      Assert.True(owner.PrivateKeys[0]);
      Assert.Equal("O=Selector, CN=Part 002 Test", entry.GetSubject());
      Assert.Equal(entry.GetSubject(), entry.GetIssuer());
      Assert.Equal(Thumbprint, entry.GetThumbprint());
      Assert.Equal("secret", entry.GetStorePassword());
      Assert.Equal(Pfx, CertificateTextHelper.DecodeUtf8(entry.GetStore()));
      // The selector parses the expiry text with this exact format.
      DateTime.ParseExact(entry.GetExpirationDate(), "dd-MMM-yyyy HH:mm:ss", CultureInfo.InvariantCulture);
    }

    [Fact]
    public void PfxWithAWrongPasswordIsRefusedAndLeavesNothingToList() {
      Owner owner = new Owner();
      owner.Open(2, Pfx, "secret");
      Assert.ThrowsAny<CryptographicException>(() => owner.Open(2, Pfx, "wrong"));
      owner.List();
      Assert.Empty(owner.Entries);
      Assert.ThrowsAny<CryptographicException>(() => new CertificateEntry(2, Pfx, "wrong", "*"));
    }

    [Fact]
    public void EntryFromAFileTakesTheCertificateNamedBySubject() {
      Assert.Equal(Thumbprint, new CertificateEntry(2, Pfx, "secret", "*").GetThumbprint());
      Assert.Equal(Thumbprint, new CertificateEntry(2, Pfx, "secret", "O=Selector, CN=Part 002 Test").GetThumbprint());
      Assert.Throws<InvalidDataException>(() => new CertificateEntry(2, Pfx, "secret", "CN=Someone Else"));
    }

    [Fact]
    public void KeyFileIsDetectedAsPemAndSplitIntoPrivateKeyAndCertificate() {
      CertificateEntry entry = new CertificateEntry(99, Pem, "", "*");

      Assert.Equal(6, entry.GetStoreType());
      Assert.StartsWith("-----BEGIN PRIVATE KEY-----", entry.GetKeyText());
      Assert.DoesNotContain("CERTIFICATE", entry.GetKeyText());
      Assert.StartsWith("-----BEGIN CERTIFICATE-----", CertificateTextHelper.DecodeUtf8(entry.GetEncoded()));
      Assert.Equal(Thumbprint, entry.GetThumbprint());
    }

    [Fact]
    public void PublicKeyDataIsReadAsPemOrBase64AndGarbageIsRefused() {
      string base64 = Convert.ToBase64String(new X509Certificate2(Pfx, "secret").RawData);
      Assert.Equal(Thumbprint, new CertificateEntry(CertificateTextHelper.EncodeUtf8(base64)).GetThumbprint());
      Assert.Equal(Thumbprint, new CertificateEntry(File.ReadAllBytes(Pem)).GetThumbprint());
      Assert.ThrowsAny<CryptographicException>(() => new CertificateEntry(CertificateTextHelper.EncodeUtf8("not a certificate")));
    }

    [Fact]
    public void SshKeysMustNameTheirAlgorithmTwice() {
      // An OpenSSH key's Base64 part begins with its algorithm name, length-prefixed.
      string key = Convert.ToBase64String(new byte[] { 0, 0, 0, 7, (byte)'s', (byte)'s', (byte)'h', (byte)'-', (byte)'r', (byte)'s', (byte)'a', 1, 2, 3 });
      CertificateEntry entry = new CertificateEntry(10, CertificateTextHelper.EncodeUtf8(" ssh-rsa " + key + " me@host\n"), "", "*");
      Assert.Equal("ssh-rsa " + key + " me@host", CertificateTextHelper.DecodeUtf8(entry.GetEncoded()));

      Assert.Throws<InvalidDataException>(() => new CertificateEntry(10, CertificateTextHelper.EncodeUtf8("ssh-ed25519 " + key), "", "*"));
      Assert.Throws<InvalidDataException>(() => new CertificateEntry(10, CertificateTextHelper.EncodeUtf8("ssh-rsa"), "", "*"));
    }

    [Fact]
    public void PuttyKeyShowsItsPublicLinesInOpenSshForm() {
      string path = Path.GetTempFileName();
      try {
        File.WriteAllText(path, "PuTTY-User-Key-File-2: ssh-rsa\r\nEncryption: none\r\nComment: me@host\r\nPublic-Lines: 2\r\nAAAA\r\nBBBB\r\nPrivate-Lines: 1\r\nCCCC\r\nPrivate-MAC: 00\r\n");
        CertificateEntry entry = new CertificateEntry(99, path, "", "*");
        Assert.Equal(14, entry.GetStoreType());
        Assert.Equal("ssh-rsa AAAABBBB me@host", CertificateTextHelper.DecodeUtf8(entry.GetEncoded()));
        Assert.StartsWith("PuTTY-User-Key-File-2", entry.GetKeyText());
      } finally {
        File.Delete(path);
      }
    }
  }
}
