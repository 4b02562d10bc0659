/*
 * Extends the base session so that an owner implementing IWebSocketEvents receives open-request,
 * data, connect, connection-request, disconnect, error and log events, each forwarded only when
 * the owner implements that interface. Each connection it creates is a ForwardingConnection that
 * is handed the subprotocol and protocol version current at that moment, so those setters must run
 * before a connection is created for the values to reach it. Disconnects still go through the base
 * handler first, while connect, connection-request, error and log events replace the base handlers
 * rather than adding to them.
 */
namespace WebSocketClient {
  internal sealed class ExtendedWebSocketSession : WebSocketSession {
    private string subProtocol = "";
    private int protocolVersion = 0;
    private IWebSocketEvents webSocketEvents = null;

    public ExtendedWebSocketSession(object owner, object context) : base(owner, context) {
      if (owner is IWebSocketEvents) {
        webSocketEvents = (IWebSocketEvents)owner;
      }
      rB(0);
    }
    
    public string GetMaxFrameSize() {
      return subProtocol;
    }
    
    public void SetSubProtocol(string value) {
      subProtocol = value;
    }
    
    public int GetProtocolVersion() {
      return protocolVersion;
    }
    
    public void SetProtocolVersion(int value) {
      protocolVersion = value;
    }
    
    protected internal override SocketConnectionBase CreateConnection(System.Net.Sockets.Socket socket, string connectionId) {
      // The subprotocol and version values held at this moment are passed to the new connection,
      // and ForwardingConnection is used here in place of the base NativeConnection.
      ForwardingConnection connection = new ForwardingConnection(this, socket, connectionId, subProtocol, protocolVersion);
      connection.Yu(this.A);
      return connection;
    }
    
    public void OnOpenRequestExtended(string connectionId, string origin, string resource, string host, string[] requestedProtocols, string acceptedProtocol, string responseKey, int[] status, string[] headers, string[] extraHeaders, int[] extraValues) {
      if (webSocketEvents != null) {
        webSocketEvents.FireWebSocketOpenRequest(connectionId, origin, resource, host, requestedProtocols, acceptedProtocol, responseKey, status, headers, extraHeaders, extraValues);
      }
    }
    
    public void OnBinaryDataIn(string connectionId, byte[] data, int length) {
      if (webSocketEvents != null) {
        webSocketEvents.FireDataIn(connectionId, data, length);
      }
    }
    
    /// <summary>
    /// The base handler is not called, so the id is not added to R and the base completion log line
    /// is not written.
    /// </summary>
    public override void OnConnected(string connectionId) {
      if (webSocketEvents != null) {
        webSocketEvents.FireConnected(connectionId);
      }
    }
    
    protected internal override  void OnConnectionRequest(string address, int port, bool[] accept) {
      if (webSocketEvents != null) {
        webSocketEvents.FireConnectionRequest(address, port, accept);
      }
    }
    
    public override void OnDisconnected(string connectionId, int statusCode, string description) {
      // The base handler runs first, removing the id from Y and R and logging, before the extended
      // Disconnected event fires.
      base.OnDisconnected(connectionId, statusCode, description);
      if (webSocketEvents != null) {
        webSocketEvents.FireDisconnected(connectionId, statusCode, description);
      }
    }
    
    protected internal override void OnError(string connectionId, int errorCode, string description) {
      if (webSocketEvents != null) {
        webSocketEvents.FireError(connectionId, errorCode, description);
      }
    }
    
    public override void OnLog(string connectionId, int level, string message, string logType) {
      if (webSocketEvents != null) {
        webSocketEvents.FireLog(connectionId, level, message, logType);
      }
    }
    
  }
  
}
