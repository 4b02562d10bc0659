// Text helpers the certificate selector uses to pass paths, store names and key text as bytes.
namespace WebSocketClient {
  using System.Text;

  internal static class CertificateTextHelper {
    /// <summary>
    /// UTF-8 both ways, so every path, store name and pasted key text round-trips unchanged.
    /// </summary>
    internal static string DecodeUtf8(byte[] data) {
      return Encoding.UTF8.GetString(data);
    }
    internal static byte[] EncodeUtf8(string text) {
      return Encoding.UTF8.GetBytes(text);
    }
    /// <summary>
    /// Subjects match only as listed, case and all.
    /// </summary>
    internal static bool EqualsCaseSensitive(string a, string b) {
      return string.Equals(a, b);
    }
  }
}
