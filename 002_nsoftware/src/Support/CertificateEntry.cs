// One certificate or key the certificate selector lists or opens: where it came from (type, store, password) and what it holds.
namespace WebSocketClient {
  using System;
  using System.Globalization;
  using System.IO;
  using System.Security.Cryptography.X509Certificates;
  using System.Text;
  using System.Text.RegularExpressions;
  using nsoftware.AlsaTro;

  internal sealed class CertificateEntry {
    private int storeType;
    private readonly byte[] store;
    private readonly string password;
    private string subject = "", issuer = "", expiry = "", thumbprint = "", keyText = "";
    private byte[] encoded = new byte[0];

    /// <summary>
    /// A certificate from a store listing, given as the Base64 text the backend reported.
    /// </summary>
    internal CertificateEntry(int storeType, byte[] store, string password, byte[] encoded) {
      this.storeType = storeType;
      this.store = store;
      this.password = password;
      Describe(CertificateBackend.ReadCertificate(encoded));
    }

    internal CertificateEntry(string certificateFile) : this((int)CertStoreTypes.cstPublicKeyFile, CertificateTextHelper.EncodeUtf8(certificateFile), "", "*") {
    }

    internal CertificateEntry(byte[] certificateData) : this((int)CertStoreTypes.cstPublicKeyBlob, certificateData, "", "*") {
    }

    internal CertificateEntry(int storeType, string path, string password, string subject) : this(storeType, CertificateTextHelper.EncodeUtf8(path), password, subject) {
    }

    /// <summary>
    /// Opens a store, file or pasted data of the given type. Types 9 and 10 hold the data itself,
    /// the others a store name or path. Subject "*" takes the first certificate. Type 99 looks at
    /// the file and becomes PPK (14), PEM (6) or PFX (2).
    /// </summary>
    internal CertificateEntry(int storeType, byte[] store, string password, string subject) {
      this.store = store;
      this.password = password;
      string path = CertificateTextHelper.DecodeUtf8(store);
      if (storeType == (int)CertStoreTypes.cstAuto) {
        string text = File.ReadAllText(path);
        storeType = text.StartsWith("PuTTY-User-Key-File-") ? (int)CertStoreTypes.cstPPKFile : text.Contains("-----BEGIN ") ? (int)CertStoreTypes.cstPEMKeyFile : (int)CertStoreTypes.cstPFXFile;
      }
      this.storeType = storeType;
      switch (storeType) {
        case (int)CertStoreTypes.cstUser: case (int)CertStoreTypes.cstMachine: case (int)CertStoreTypes.cstPFXFile: {
          foreach (X509Certificate2 cert in CertificateBackend.Open(storeType, store, password)) {
            if (subject == "*" || CertificateTextHelper.EqualsCaseSensitive(subject, cert.Subject)) {
              Describe(cert);
              return;
            }
          }
          throw new InvalidDataException("No certificate matches " + subject + ".");
        }
        case (int)CertStoreTypes.cstPEMKeyFile: ReadPem(File.ReadAllText(path)); break;
        case (int)CertStoreTypes.cstPublicKeyFile: Describe(CertificateBackend.ReadCertificate(File.ReadAllBytes(path))); break;
        case (int)CertStoreTypes.cstPublicKeyBlob: Describe(CertificateBackend.ReadCertificate(store)); break;
        case (int)CertStoreTypes.cstSSHPublicKeyBlob: ReadSshPublicKey(path); break;
        case (int)CertStoreTypes.cstSSHPublicKeyFile: ReadSshPublicKey(File.ReadAllText(path)); break;
        case (int)CertStoreTypes.cstPPKFile: ReadPpk(File.ReadAllText(path)); break;
        default: throw new NotSupportedException("Store type " + storeType + " cannot be opened here.");
      }
    }

    internal int GetStoreType() { return storeType; }
    internal byte[] GetStore() { return store; }
    internal string GetStorePassword() { return password; }
    internal string GetSubject() { return subject; }
    internal string GetIssuer() { return issuer; }
    internal string GetExpirationDate() { return expiry; }
    internal string GetThumbprint() { return thumbprint; }
    /// <summary>
    /// The private key as text; empty for certificates and public keys.
    /// </summary>
    internal string GetKeyText() { return keyText; }
    /// <summary>
    /// The public part as text: a certificate's Base64 encoding, a PEM file's certificate and
    /// public key blocks, or an SSH key in OpenSSH form.
    /// </summary>
    internal byte[] GetEncoded() { return encoded; }

    private void Describe(X509Certificate2 cert) {
      subject = cert.Subject;
      issuer = cert.Issuer;
      expiry = cert.NotAfter.ToString("dd-MMM-yyyy HH:mm:ss", CultureInfo.InvariantCulture);
      thumbprint = cert.Thumbprint;
      encoded = CertificateBackend.Encode(cert);
    }

    /// <summary>
    /// Private key blocks are kept as the key text and the other blocks as the public part; the
    /// first certificate names the entry. An encrypted key stays as it is: net48 has no PEM
    /// decryption, so its password travels with the entry.
    /// </summary>
    private void ReadPem(string text) {
      MatchCollection blocks = Regex.Matches(text, "-----BEGIN ([A-Z0-9 ]+)-----.*?-----END \\1-----", RegexOptions.Singleline);
      if (blocks.Count == 0) throw new InvalidDataException("The file holds no PEM data.");
      string publicText = "";
      foreach (Match block in blocks) {
        if (block.Groups[1].Value.EndsWith("PRIVATE KEY")) {
          keyText += (keyText.Length > 0 ? "\r\n" : "") + block.Value;
          continue;
        }
        if (block.Groups[1].Value == "CERTIFICATE" && subject.Length == 0) {
          Describe(CertificateBackend.ReadCertificate(Encoding.ASCII.GetBytes(block.Value)));
        }
        publicText += (publicText.Length > 0 ? "\r\n" : "") + block.Value;
      }
      encoded = CertificateTextHelper.EncodeUtf8(publicText);
    }

    /// <summary>
    /// OpenSSH form: "algorithm Base64-key [comment]", where the decoded key begins with the
    /// algorithm name again as a length-prefixed string.
    /// </summary>
    private void ReadSshPublicKey(string text) {
      string line = text.Trim();
      string[] parts = line.Split(new char[] { ' ', '\t' }, 3, StringSplitOptions.RemoveEmptyEntries);
      if (parts.Length < 2 || SshKeyAlgorithm(parts[1]) != parts[0]) throw new InvalidDataException("The data is not an SSH public key.");
      encoded = CertificateTextHelper.EncodeUtf8(line);
    }

    private static string SshKeyAlgorithm(string base64) {
      try {
        byte[] key = Convert.FromBase64String(base64);
        int length = key[0] << 24 | key[1] << 16 | key[2] << 8 | key[3];
        return length > 0 && length <= key.Length - 4 ? Encoding.ASCII.GetString(key, 4, length) : null;
      } catch (Exception ex) when (ex is FormatException || ex is IndexOutOfRangeException) {
        return null;
      }
    }

    /// <summary>
    /// The whole PuTTY file is the key text; its public lines become the OpenSSH form of the key.
    /// A password-protected key is not opened: PuTTY's newer files derive their key with Argon2,
    /// which net48 lacks, so the password travels with the entry.
    /// </summary>
    private void ReadPpk(string text) {
      string[] lines = text.Replace("\r", "").Split('\n');
      Match header = Regex.Match(lines[0], "^PuTTY-User-Key-File-\\d+: (\\S+)");
      if (!header.Success) throw new InvalidDataException("The file is not a PuTTY key.");
      string comment = "", publicKey = "";
      for (int i = 1; i < lines.Length; i++) {
        if (lines[i].StartsWith("Comment: ")) comment = lines[i].Substring(9);
        if (lines[i].StartsWith("Public-Lines: ")) {
          int count = int.Parse(lines[i].Substring(14), CultureInfo.InvariantCulture);
          publicKey = string.Join("", lines, i + 1, Math.Min(count, lines.Length - i - 1));
        }
      }
      keyText = text.Trim();
      encoded = CertificateTextHelper.EncodeUtf8((header.Groups[1].Value + " " + publicKey + " " + comment).Trim());
    }
  }
}
