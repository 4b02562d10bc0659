/*
 * Manages WebSocket connections on top of WebSocketSessionBase by creating a NativeConnection per
 * socket, starting it, and routing sends and closes to the connection looked up by id. Session
 * settings such as disconnect status, frame size, message buffering, close-response waiting and
 * log level are read and written by name through ReadOption, and names it does not handle go to
 * the base. Lifecycle callbacks keep the R and Y collections in step and forward each event to the
 * owner when it implements IWebSocketClientEvents, and log messages are filtered by level before
 * they are forwarded.
 */
using System;
using System.Collections.Generic;

namespace WebSocketClient {
  internal class WebSocketSession : WebSocketSessionBase {
    private int disconnectStatusCode = -1;
    private string disconnectStatusDescription = "";
    private int maxFrameSize = 131072;
    private bool bufferMessage = false;
    private bool waitForCloseResponse = true;
    private int logLevel = 1;
    private IWebSocketClientEvents clientEvents = null;
    
    /// <summary>
    /// clientEvents stays null unless the owner implements IWebSocketClientEvents, and then every
    /// handler does nothing beyond its own bookkeeping and logging.
    /// </summary>
    public WebSocketSession(object owner, object context) : base(owner, context) {
      if (owner is IWebSocketClientEvents) {
        clientEvents = (IWebSocketClientEvents)owner;
      }
      u(60);
      this.SetMode(false);
      InitializeLogLevel();
    }
    
    public void LogInfo(string connectionId, string message) {
      LogMessage(connectionId, 1, message, "Info");
    }
    
    /// <summary>
    /// Only messages whose level is at or below logLevel reach OnLog. With the default logLevel of
    /// 1, LogInfo at level 1 passes, while a level 2 message is dropped. OnLog is virtual, so a
    /// subclass decides where the message goes.
    /// </summary>
    public void LogMessage(string connectionId, int level, string message, string logType) {
      if (level > logLevel) {
      }
      else OnLog(connectionId, level, message, logType);
    }
    
    public void SetMode(bool enabled) {
      // true maps to 1 and false maps to 3.
      YF(enabled ? 1 : 3);
    }
    
    public bool IsActive() {
      // Any state value other than 3 counts as active.
      return !(rZ() == 3);
    }
    
    public int GetMaxFrameSize() {
      return maxFrameSize;
    }
    
    public bool GetBufferMessage() {
      return bufferMessage;
    }
    
    public bool GetWaitForCloseResponse() {
      return waitForCloseResponse;
    }
    
    public int GetLogLevel() {
      return logLevel;
    }
    
    public void SetLogLevel(int level) {
      logLevel = level;
    }
    
    public void SendText(object connectionId, string text) {
      GetConnection(connectionId).I(text);
    }
    
    public void SendFrame(object connectionId, string data) {
      GetConnection(connectionId).s(data);
    }
    
    public void CloseConnection(object connectionId) {
      // The finally block resets the code to -1 and the description to empty even if the close
      // throws, so a configured disconnect status applies to one close only.
      try {
        GetConnection(connectionId).n(disconnectStatusCode, disconnectStatusDescription, true);
      }
      finally {
        disconnectStatusCode = -1;
        disconnectStatusDescription = "";
      }
    }
    
    protected internal override SocketConnectionBase CreateConnection(System.Net.Sockets.Socket socket, string connectionId) {
      NativeConnection connection = new NativeConnection(this, socket, connectionId);
      connection.Yu(this.A);
      return connection;
    }
    
    /// <summary>
    /// Each branch matches one option name. When option.F() is true, the current value is returned
    /// as text. Otherwise the new value is read from the option and stored, and the method returns
    /// an empty string. Booleans render through ToString, so bufferMessage reads back as "False" by
    /// default.
    /// </summary>
    protected internal override string ReadOption(OptionReader option) {
      int connectionIndex;
      NativeConnection connection;
      if(option.F("DisconnectStatusCode")) {
        if(option.F()) return disconnectStatusCode + "";
        disconnectStatusCode = option.s();
      }
      else if(option.F("DisconnectStatusDescription")) {
        if(option.F()) return disconnectStatusDescription;
        disconnectStatusDescription = option.O();
      }
      else if(option.F("MaxFrameSize")) {
        if(option.F()) return maxFrameSize + "";
        maxFrameSize = option.s();
      }
      else if(option.F("BufferMessage")) {
        if(option.F()) return bufferMessage + "";
        bufferMessage = option.j();
      }
      else if(option.F("WaitForCloseResponse")) {
        if(option.F()) return waitForCloseResponse + "";
        waitForCloseResponse = option.j();
      }
      else if(option.F("LogLevel")) {
        if(option.F()) return GetLogLevel() + "";
        SetLogLevel(option.s());
      }
      else if(option.F("MessageLength")) {
        // The option carries a connection index that is turned into a string id. If no connection
        // has that id, the option is ignored and an empty string is returned.
        connectionIndex = option.q();
        connection = GetConnection(connectionIndex + "");
        if(connection != null) {
          if(option.F()) return connection.e() + "";
          connection.b(option.s());
        }
      }
      else return base.ReadOption(option);
      return "";
    }
    
    protected internal override void StartConnection(object state) {
      // state must be a NativeConnection, or the cast throws InvalidCastException.
      NativeConnection connection = (NativeConnection)state;
      connection.p();
      object syncRoot = ((IConnectionInfo)connection).y();
      LogInfo(connection.w, "WebSocket Connection Started");
      // u runs while holding the connection's own sync object, so it cannot overlap with other
      // code that locks that same object.
      lock(syncRoot) {
        connection.u(true, false);
      }
    }
    
    private NativeConnection GetConnection(object connectionId) {
      // The base lookup result is cast to NativeConnection. Only the MessageLength option checks
      // it for null, and SendText, SendFrame and CloseConnection use it directly.
      return (NativeConnection)base.e(connectionId);
    }
    
    private void InitializeLogLevel() {
      logLevel = 1;
    }
    
    public virtual void OnOpenRequest(string connectionId, string origin, string resource, string host, string[] requestedProtocols, string acceptedProtocol, string responseKey, int[] status, string[] headers) {
      if (clientEvents != null) {
        clientEvents.FireWebSocketOpenRequest(connectionId, origin, resource, host, requestedProtocols, acceptedProtocol, responseKey, status, headers);
      }
    }
    
    public virtual void OnConnected(string connectionId) {
      // The id is recorded in R before the completion is logged and Connected is raised.
      R.Add(connectionId);
      LogInfo(connectionId, "WebSocket Connection Complete");
      if (clientEvents != null) {
        clientEvents.FireConnected(connectionId);
      }
    }
    
    public virtual void OnDataIn(string connectionId, int dataFormat, byte[] data, bool endOfMessage) {
      if (clientEvents != null) {
        clientEvents.FireDataIn(connectionId, dataFormat, data, endOfMessage);
      }
    }
    
    public virtual void OnDisconnected(string connectionId, int statusCode, string description) {
      // The collection cleanup runs only for ids present in Y. The log line and the Disconnected
      // event are produced either way, so an unknown id still raises the event.
      if(Y.ContainsKey(connectionId)) {
        if(R.Contains(connectionId)) {
          R.l(connectionId);
        }
        Y.Remove(connectionId);
      }
      LogInfo(connectionId, "WebSocket Connection Closed");
      if (clientEvents != null) {
        clientEvents.FireDisconnected(connectionId, statusCode, description);
      }
    }
    
    protected internal override  void OnConnectionRequest(string address, int port, bool[] accept) {
      if (clientEvents != null) {
        clientEvents.FireConnectionRequest(address, port, accept);
      }
    }
    
    public override void OnReadyToSend(string connectionId) {
      if (clientEvents != null) {
        clientEvents.FireReadyToSend(connectionId);
      }
    }
    
    protected internal override void OnError(string connectionId, int errorCode, string description) {
      if (clientEvents != null) {
        clientEvents.FireError(connectionId, errorCode, description);
      }
    }
    
    public virtual void OnLog(string connectionId, int level, string message, string logType) {
      if (clientEvents != null) {
        clientEvents.FireLog(connectionId, level, message, logType);
      }
    }
    
  }
  
}
