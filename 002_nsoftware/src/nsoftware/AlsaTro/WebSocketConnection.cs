using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Windows.Forms;
using WebSocketClient;


namespace nsoftware.AlsaTro{
#pragma warning disable
/// <summary>
///   The WebSocketClient's connection.
///   
/// </summary>
/// <remarks>
///   The WebSocketConnection type exposes the following methods:
///   <ul>
///     <li>SetDataToSend</li>
///   </ul>
/// </remarks>
[TypeConverter(typeof(ExpandableObjectConverter))]
public class WebSocketConnection: ICloneable, System.IDisposable, IDescriptiveProps {
  /// <summary>
  /// Shared by all instances, so any use from several threads at once needs outside coordination.
  /// </summary>
  internal static byte[] ScratchBuffer;
  private NativeConnection  obj = null;
  
  
  internal WebSocketConnection(NativeConnection obj) {
    this.obj = obj;
  }
  
  internal NativeConnection  Unwrap() {
    return obj;
  }
  
  /// <summary>
  ///   This property determines whether or not the component will accept incoming data from the client.
  ///   
  /// </summary>
  /// <remarks>
  ///   This property indicates whether or not the server will receive data from the connected client when DataInWaiting is greater than 0.
  ///   If AcceptData is False and DataInWaiting is greater than 0, then the incoming data will wait in a buffer until AcceptData is set to True.
  /// </remarks>
  [DefaultValue(true)]
  public bool AcceptData {
    get {
      try {
        return ((bool) obj.GetAcceptData());
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
    set {
      try {
        obj.SetAcceptData(value);
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
  }
  
  /// <summary>
  ///   The total number of bytes sent to the client over the connection.
  ///   
  /// </summary>
  [DefaultValue(0)]
  public int BytesSent {
    get {
      try {
        return ((int) obj.GetBytesSent());
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
  }
  
  /// <summary>
  ///   Indicates whether or not the connection is open.
  ///   
  /// </summary>
  [DefaultValue(false)]
  public bool Connected {
    get {
      try {
        return ((bool) obj.GetConnected());
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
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
  ///   Indicates if data sent to DataToSend/DataToSendB should be in text or binary format.
  ///   
  /// </summary>
  [DefaultValue(DataFormats.dfAutomatic)]
  public DataFormats DataFormat {
    get {
      try {
        return (DataFormats) obj.GetDataFormat();
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
    set {
      try {
        obj.SetDataFormat((int) value);
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
  }
  
  /// <summary>
  ///   Data to be sent to the server.
  ///   
  /// </summary>
  /// <remarks>
  ///   The maximum websocket frame size you can send in one API call is 1MiB. The maximum message size depends on the 
  ///   <see cref="WebSocketServer.MessageSize" /> setting of the <b>WebSocketServer</b>.
  /// </remarks>
  public byte[] DataToSendB {
    set {
      try {
        // The array is cloned so later changes by the caller do not alter the queued data. Null is
        // passed on as null.
        obj.SetDataToSend((value != null ? (byte[]) value.Clone() : null));
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
  }
  /// <summary>
  ///   Data to be sent to the server.
  ///   
  /// </summary>
  /// <remarks>
  ///   The maximum websocket frame size you can send in one API call is 1MiB. The maximum message size depends on the 
  ///   <see cref="WebSocketServer.MessageSize" /> setting of the <b>WebSocketServer</b>.
  /// </remarks>
  public string DataToSend {
    set {
      try {
        // The string is encoded with the connection's own encoding, so the byte count can differ
        // from the character count. For example, "é" is 2 bytes in UTF-8.
        obj.SetDataToSend(TextCodec.Encode(value, ((IConnectionInfo)obj).GetEncoding()));
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
  }
  
  /// <summary>
  ///   The WebSocketConnection DataToSend multiple argument method.
  ///   
  /// </summary>
  /// <remarks>
  ///   This method is useful when needing to transmit a large piece of data in parts because it doesn't require any additional memory; data is directly loaded into the message to be sent, with no extra data copying. Once you call this method to set data to send, you should call <see cref="SendData" /> as soon as possible.
  /// </remarks>
  public void SetDataToSend(byte[] dataToSend, int offset, int length) {
    // Unlike DataToSendB, the caller's array is passed without a copy, so it must stay unchanged
    // until SendData runs. The offset and length select the part to send, for example offset 1024
    // and length 512 send bytes 1024 to 1535.
    try {
      obj.SetDataToSendPart(dataToSend, offset, length);
    }catch (NativeException e) {
      throw new AlsaTroException(e);
    }
  }
  
  /// <summary>
  ///   The websocket host name.
  ///   
  /// </summary>
  [DefaultValue("")]
  public string Host {
    get {
      try {
        return ((string) obj.GetHost());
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
  ///   The Origin header value of the HTTP request used to begin the handshake.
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
  ///   This property is True if it is appropriate to invoke <see cref="SendData" />.
  ///   
  /// </summary>
  /// <remarks>
  ///   This property is True on connection establishment. Invoking
  ///   <see cref="SendData" /> will result in
  ///   an error (0) for the impacted <see cref="WebSocketClient.ConnectionId">WebSocketClient.ConnectionId</see> or <see cref="WebSocketServer.ConnectionId">WebSocketServer.ConnectionId</see>
  ///   as long as ReadyToSend is False.
  ///   The component's <see cref="ReadyToSendChanged" /> event is fired upon a change in the value of this property.
  ///   
  /// </remarks>
  [DefaultValue(false)]
  public bool ReadyToSend {
    get {
      try {
        return ((bool) obj.GetReadyToSend());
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
  ///   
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
  /// <remarks>
  ///   If the server requires an operation to be completed the component will allow a certain amount of time for this operation to finish. This timeframe can be set using the Timeout property. A setting of 0 seconds (the default) means no timeout will apply.
  /// </remarks>
  [DefaultValue(0)]
  public int Timeout {
    get {
      try {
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
  /// <summary>
  ///   A Stream which contains data to be included in the next fragment sent to the server.
  ///   
  /// </summary>
  /// <remarks>
  ///   If this property is set, the data read from the Stream will be sent when the next fragment is sent.  The maximum
  ///   fragment size that can be sent using this property is 1MB. The maximum message size that can be received by a
  ///   server depends on the server's <see cref="WebSocketServer.MessageSize" /> setting.
  /// </remarks>
  [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
  public System.IO.Stream UploadStream {
    set {
      try {
        obj.SetUploadStream(value);
      }catch (NativeException e) {
        throw new AlsaTroException(e);
      }
    }
  }
  
  // ----------------------- Startup and Shutdown Methods ----------------------- //
  
  /// <summary>Dispose the WebSocketConnection handle.</summary>
  public void Dispose() {
    // Releases the native handle once and then clears the reference, so a second call does
    // nothing.
    if (!(obj == null || obj == null)) {
      ((System.IDisposable) obj).Dispose();
    }
    obj = null;
  }
  
  // ----------------------- Exposed Methods ----------------------- //

  public object Clone() {
    return new WebSocketConnection((NativeConnection)obj.Clone());
  }
  
  #region IDescriptiveProps implementation
  
  [EditorBrowsable(EditorBrowsableState.Never)]
  public string[] GetDescriptiveProps() {
    // Returns an empty array, never null, when the wrapped object does not supply descriptive
    // properties.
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
