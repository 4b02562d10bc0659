// Text and bytes in a named charset, for data the components hand out or send.
namespace WebSocketClient {
  using System.Text;

  internal static class TextCodec {
    internal static byte[] Encode(string text, string charset) {
      return text == null ? null : GetEncoding(charset).GetBytes(text);
    }
    internal static string Decode(byte[] data, string charset) {
      return data == null ? null : GetEncoding(charset).GetString(data);
    }
    /// <summary>
    /// No charset means UTF-8, the charset of WebSocket text and of the Base64 text of certificates.
    /// </summary>
    internal static Encoding GetEncoding(string charset) {
      return string.IsNullOrEmpty(charset) ? Encoding.UTF8 : Encoding.GetEncoding(charset);
    }
  }
}
