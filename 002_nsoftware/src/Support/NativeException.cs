// The engine's own error: a code and a message, turned into AlsaTroException by the public wrappers.
namespace WebSocketClient {
  using System;

  internal class NativeException : Exception {
    private readonly int code;

    internal NativeException(int code, string message) : base(message) {
      this.code = code;
    }
    internal int GetCode() {
      return code;
    }
    internal string GetMessageText() {
      return Message;
    }
  }
}

namespace nsoftware.Sys.Internal.Public {
  /// <summary>
  /// Thrown when a Windows call fails. The base constructor reads the last Win32 error, so the
  /// message names the cause that LogonUser reported.
  /// </summary>
  internal sealed class CSystemException : System.ComponentModel.Win32Exception {
  }
}
