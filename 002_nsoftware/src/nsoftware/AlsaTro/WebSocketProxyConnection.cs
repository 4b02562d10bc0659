using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Windows.Forms;
using WebSocketClient;


namespace nsoftware.AlsaTro{
#pragma warning disable
/// <summary>
///   The WebSocketServer's proxy connections.
///   
/// </summary>
[TypeConverter(typeof(ExpandableObjectConverter))]
public class WebSocketProxyConnection: ICloneable, System.IDisposable, IDescriptiveProps {
  /// <summary>
  /// Set to null by Dispose; every later member access then fails with NullReferenceException
  /// instead of a wrapped exception.
  /// </summary>
  private ForwardingConnection  obj = null;
  
  
  internal WebSocketProxyConnection(ForwardingConnection obj) {
    this.obj = obj;
  }
  
  internal ForwardingConnection  Unwrap() {
    return obj;
  }
  
  /// <summary>
  ///   Indicates whether or not the connection is open.
  ///   
  /// </summary>
  [DefaultValue(false)]
  public bool Connected {
    // Each accessor turns NativeException into AlsaTroException so callers see one exception
    // type. Other exception types pass through unchanged.
    get {
      try {
        return ((bool) obj.GetConnected());
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
    // Assigning false here presumably closes the connection. The effect is decided by the native
    // object, and errors surface as AlsaTroException.
    set {
      try {
        obj.SetConnected(value);
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
  }
  
  /// <summary>
  ///   A unique identifier for the WebSocketConnection.
  ///   
  /// </summary>
  [DefaultValue("")]
  public string ConnectionId {
    get {
      try {
        return ((string) obj.GetConnectionId());
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
  }
  
  /// <summary>
  ///   Host header of the incoming HTTP request. Only applicable in forwarding mode.
  ///   
  /// </summary>
  [DefaultValue("")]
  public string ForwardHost {
    get {
      try {
        return ((string) obj.GetForwardHost());
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
  }
  
  /// <summary>
  ///   Port header of the incoming HTTP request. Only applicable in forwarding mode.
  ///   
  /// </summary>
  [DefaultValue(0)]
  public int ForwardPort {
    get {
      try {
        return ((int) obj.GetForwardPort());
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
  }
  
  /// <summary>
  ///   Host header of the WebSocketConnection.
  ///   
  /// </summary>
  [DefaultValue("")]
  public string Host {
    get {
      try {
        // Host is read through the NativeConnection type, so this depends on ForwardingConnection
        // being convertible to it; if it is not, the cast throws InvalidCastException, which is
        // not wrapped.
        return ((string) ((NativeConnection)obj).GetHost());
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
  }
  
  /// <summary>
  ///   The local address of the incoming WebSocket connection.
  ///   
  /// </summary>
  [DefaultValue("")]
  public string LocalAddress {
    get {
      try {
        return ((string) obj.GetLocalAddress());
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
  }
  
  /// <summary>
  ///   Origin header of the WebSocketConnection.
  ///   
  /// </summary>
  [DefaultValue("")]
  public string Origin {
    get {
      try {
        return ((string) obj.GetOrigin());
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
  }
  
  /// <summary>
  ///   The remote address of the incoming WebSocket connection.
  ///   
  /// </summary>
  [DefaultValue("")]
  public string RemoteHost {
    get {
      try {
        return ((string) obj.GetRemoteHost());
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
  }
  
  /// <summary>
  ///   The remote port used by the incoming WebSocket connection.
  ///   
  /// </summary>
  [DefaultValue(0)]
  public int RemotePort {
    get {
      try {
        return ((int) obj.GetRemotePort());
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
  }
  
  /// <summary>
  ///   Headers that were included with the HTTP request that initiated the WebSocket handshake.
  ///   Only applicable in forwarding mode.
  /// </summary>
  [DefaultValue("")]
  public string RequestHeaders {
    get {
      try {
        return ((string) obj.GetRequestHeaders());
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
  }
  
  /// <summary>
  ///   Full URI request of the current connection.
  ///   
  /// </summary>
  [DefaultValue("")]
  public string RequestURI {
    get {
      try {
        return ((string) obj.GetRequestURI());
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
  }
  
  /// <summary>
  ///   A comma delimited list of subprotocols requested by the client.
  ///   
  /// </summary>
  [DefaultValue("")]
  public string SubProtocols {
    get {
      try {
        return ((string) obj.GetSubProtocols());
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
  }
  
  /// <summary>
  ///   A timeout for the component.
  ///   
  /// </summary>
  [DefaultValue(0)]
  public int Timeout {
    get {
      try {
        // The getter reads through ITimeout while the setter calls obj directly; both must reach
        // the same native value.
        return ((int) ((ITimeout)obj).GetTimeout());
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
    set {
      try {
        obj.SetTimeout(value);
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
  }
  
  // ----------------------- Startup and Shutdown Methods ----------------------- //
  
  /// <summary>Dispose the WebSocketProxyConnection handle.</summary>
  public void Dispose() {
    if (!(obj == null || obj == null)) {
      ((System.IDisposable) obj).Dispose();
    }
    obj = null;
  }
  
  // ----------------------- Exposed Methods ----------------------- //

  public object Clone() {
    return new WebSocketProxyConnection((ForwardingConnection)obj.Clone());
  }
  
  #region IDescriptiveProps implementation
  
  [EditorBrowsable(EditorBrowsableState.Never)]
  public string[] GetDescriptiveProps() {
    if ((object)obj is IDescriptiveProps)
      return ((IDescriptiveProps)(object)obj).GetDescriptiveProps();
    return new string[] {};
  }
  
  [EditorBrowsable(EditorBrowsableState.Never)]
  public bool GetShouldSerialize() {
    if ((object)obj is IDescriptiveProps)
      return ((IDescriptiveProps)(object)obj).GetShouldSerialize();
    return false;
  }
  
  #endregion
}

}
#pragma warning restore
