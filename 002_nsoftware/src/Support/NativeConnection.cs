// State of one server-side connection behind the public WebSocketConnection; the session that accepts its socket is out of the build.
namespace WebSocketClient {
  using System;

  /// <summary>
  /// Connection details every connection object answers for. A class, not an interface, because
  /// the engine files read static fields of it.
  /// </summary>
  internal abstract class IConnectionInfo {
    /// <summary>
    /// WebSocket text frames are UTF-8 (RFC 6455), so text is sent in that charset.
    /// </summary>
    internal string GetEncoding() {
      return "UTF-8";
    }
  }

  internal interface ITimeout {
    int GetTimeout();
  }

  /// <summary>
  /// The stream type the engine (out of the build) sends from and hands received data to.
  /// </summary>
  internal abstract class UploadSource : System.IO.Stream {
  }

  /// <summary>
  /// The fields are what WebSocketSession (out of the build) fills in when it accepts a socket.
  /// With no socket attached the connection is never open, so every send is refused the way a
  /// closed connection refuses it.
  /// </summary>
  internal class NativeConnection : IConnectionInfo, ITimeout, ICloneable, IDisposable {
    internal string connectionId = "", host = "", localAddress = "", origin = "", remoteHost = "";
    internal string requestHeaders = "", requestUri = "", subProtocols = "";
    internal int remotePort, bytesSent, dataFormat, timeout;
    internal bool acceptData = true, connected;

    internal bool GetAcceptData() { return acceptData; }
    internal void SetAcceptData(bool value) { acceptData = value; }
    internal int GetBytesSent() { return bytesSent; }
    internal bool GetConnected() { return connected; }
    internal string GetConnectionId() { return connectionId; }
    internal int GetDataFormat() { return dataFormat; }
    internal void SetDataFormat(int value) { dataFormat = value; }
    internal string GetHost() { return host; }
    internal string GetLocalAddress() { return localAddress; }
    internal string GetOrigin() { return origin; }
    internal bool GetReadyToSend() { return connected; }
    internal string GetRemoteHost() { return remoteHost; }
    internal int GetRemotePort() { return remotePort; }
    internal string GetRequestHeaders() { return requestHeaders; }
    internal string GetRequestURI() { return requestUri; }
    internal string GetSubProtocols() { return subProtocols; }
    public int GetTimeout() { return timeout; }
    internal void SetTimeout(int value) { timeout = value; }

    /// <summary>
    /// Closing is always possible; opening belongs to the session that accepts the socket.
    /// </summary>
    internal void SetConnected(bool value) {
      if (value) throw NotConnected();
      connected = false;
    }
    internal void SetDataToSend(byte[] data) { throw NotConnected(); }
    internal void SetDataToSendPart(byte[] data, int offset, int length) { throw NotConnected(); }
    internal void SetUploadStream(System.IO.Stream stream) { throw NotConnected(); }

    private static NativeException NotConnected() {
      return new NativeException(-1, "Not connected.");
    }
    public object Clone() {
      return MemberwiseClone();
    }
    public void Dispose() {
      connected = false;
    }
  }
}
