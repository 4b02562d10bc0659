/*
 * Declares the option enumerations for a WebSocket client, a collection that exposes stored
 * connections as WebSocketConnection wrappers, and a set of internal interfaces and a delegate for
 * connections, settings, events and buffers. The collection keeps its items in native form: Add,
 * Contains and Remove unwrap incoming wrappers before touching the backing ArrayList, while
 * enumeration and CopyTo rewrap each stored item through the static Wrap function, passed as a
 * WrapFunction delegate. A read-only flag fixed at construction blocks Add, Remove and Clear but
 * leaves lookup, counting and copying open. The interfaces declare members without bodies, and
 * several are composed from others.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Security.Cryptography;

namespace  nsoftware.AlsaTro{
   /// <summary>
   /// Values are explicit and not contiguous (cstAuto jumps to 99), so code must compare against
   /// the named members rather than assume an ordinal range.
   /// </summary>
   public enum CertStoreTypes { cstUser = 0, cstMachine = 1, cstPFXFile = 2, cstPFXBlob = 3, cstJKSFile = 4, cstJKSBlob = 5, cstPEMKeyFile = 6, cstPEMKeyBlob = 7, cstPublicKeyFile = 8, cstPublicKeyBlob = 9, cstSSHPublicKeyBlob = 10, cstP7BFile = 11, cstP7BBlob = 12, cstSSHPublicKeyFile = 13, cstPPKFile = 14, cstPPKBlob = 15, cstXMLFile = 16, cstXMLBlob = 17, cstJWKFile = 18, cstJWKBlob = 19, cstSecurityKey = 20, cstAuto = 99};
   /// <summary>
   /// The numbering skips from 2 to 9, so a cast from an integer outside the listed values still
   /// yields a DataFormats value that matches no member.
   /// </summary>
   public enum DataFormats { dfAutomatic = 0, dfText = 1, dfBinary = 2, dfPing = 9, dfPong = 10};
   /// <summary>
   /// fwSOCKS4A is 10 rather than 4, so the members cannot be treated as a dense 0-based index.
   /// </summary>
   public enum FirewallTypes { fwNone = 0, fwTunnel = 1, fwSOCKS4 = 2, fwSOCKS5 = 3, fwSOCKS4A = 10};
   public enum ProxyAuthSchemes { authBasic = 0, authDigest = 1, authProprietary = 2, authNone = 3, authNtlm = 4, authNegotiate = 5};
   public enum ProxySSLTypes { psAutomatic = 0, psAlways = 1, psNever = 2, psTunnel = 3};
   /// <summary>
   /// Shares the numbering of ProxyAuthSchemes for 0 through 5 and adds authOAuth as 6, so a value
   /// can be cast between the two types only when it is below 6.
   /// </summary>
   public enum WebsocketclientAuthSchemes { authBasic = 0, authDigest = 1, authProprietary = 2, authNone = 3, authNtlm = 4, authNegotiate = 5, authOAuth = 6};
   /// <summary>
   /// Holds the same names and numbers as DataFormats, so casting between the two types keeps the
   /// meaning of each member.
   /// </summary>
   public enum WebsocketclientDataFormats { dfAutomatic = 0, dfText = 1, dfBinary = 2, dfPing = 9, dfPong = 10};
   public enum WebsocketclientFollowRedirects { frNever = 0, frAlways = 1, frSameScheme = 2};

   /// <summary>
   /// Stores items unwrapped and hands out wrappers, so every public member converts at the
   /// boundary in one direction or the other.
   /// </summary>
   public sealed class WebSocketConnectionList : ICollection<WebSocketConnection> {
      /// <summary>
      /// Holds native connections or nulls, never wrappers, because every insertion path goes
      /// through UnwrapHelper.
      /// </summary>
      private IList m_List = null;
      private bool readOnly = false;

      /// <summary>
      /// The ArrayList constructor copies the elements, so later changes to the caller's collection
      /// are not seen here and changes here do not reach it.
      /// </summary>
      internal WebSocketConnectionList(ICollection list, bool readOnly) {
         m_List = new ArrayList(list);
         this.readOnly = readOnly;
      }

      /// <summary>
      /// A null value is stored as null, since UnwrapHelper passes null through without calling
      /// Unwrap.
      /// </summary>
      public void Add( WebSocketConnection value ) {
         if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
         m_List.Add( UnwrapHelper(value) );
      }

      /// <summary>
      /// ArrayList.Contains compares with Equals against the unwrapped form, so two different
      /// wrappers around the same native connection both match.
      /// </summary>
      public bool Contains(WebSocketConnection value) {
         return m_List.Contains( UnwrapHelper(value) );
      }
      
      /// <summary>
      /// ArrayList.Remove drops only the first match, so with duplicates one removal leaves the
      /// others, and the method still returns true.
      /// </summary>
      public bool Remove(WebSocketConnection value) {
         if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
         // Membership is tested and the removal made with the unwrapped value, so both match the
         // unwrapped items held in the list.
         bool c = m_List.Contains( UnwrapHelper(value) );
         m_List.Remove( UnwrapHelper(value) );
         return c;
      }

      /// <summary>
      /// Copying stops silently at the end of the array rather than throwing; with five items, a
      /// three-slot array and index 1, only the first two items land, in slots 1 and 2.
      /// </summary>
      public void CopyTo(WebSocketConnection[] array, int index) {
         IEnumerator enumerator = GetEnumerator();
         while (enumerator.MoveNext() && index < array.Length) array.SetValue(WrapHelper(enumerator.Current), index++);
      }

      /// <summary>
      /// Hands the enumerator the same Wrap function used by the non-generic enumerator, so both
      /// kinds of enumeration wrap items the same way.
      /// </summary>
      public IEnumerator<WebSocketConnection> GetEnumerator() {
         return new WebSocketConnectionEnumerator(m_List.GetEnumerator(), new global::WebSocketClient.WrapFunction( Wrap ));
      }

      /// <summary>
      /// Matches the WrapFunction delegate signature; each call on a native item builds a new
      /// wrapper, so two reads of the same item give distinct wrapper objects.
      /// </summary>
      private static object Wrap(object o) {
         if (o is WebSocketConnection) return o;
         else return new WebSocketConnection( (global::WebSocketClient.NativeConnection) o );
      }

      /// <summary>
      /// The inverse of Wrap: native items pass through, and anything else must be a
      /// WebSocketConnection or the cast throws InvalidCastException.
      /// </summary>
      private static object Unwrap(object o) {
         if (o is global::WebSocketClient.NativeConnection) return o;
         else return ((WebSocketConnection)o).Unwrap();
      }

      /// <summary>
      /// Guards Wrap so that stored nulls come back out as null instead of failing the cast.
      /// </summary>
      private object WrapHelper(object o) {
         return o == null ? null : Wrap(o);
      }

      /// <summary>
      /// Guards Unwrap so that a null argument is stored, looked up or removed as null rather than
      /// dereferenced.
      /// </summary>
      private object UnwrapHelper(object o) {
         return o == null ? null : Unwrap(o);
      }

      /// <summary>
      /// Counts stored entries, nulls and duplicates included, without wrapping them.
      /// </summary>
      public int Count {
         get {
            return m_List.Count;
         }
      }

      /// <summary>
      /// Clears the private copy only; the collection passed to the constructor is untouched.
      /// </summary>
      public void Clear() {
         if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
         m_List.Clear();
      }

      public bool IsReadOnly {
         get {
            return readOnly;
         }
      }

      /// <summary>
      /// Serves non-generic callers with the Wrap method group, which converts to the WrapFunction
      /// delegate, so items come out wrapped as in the generic enumerator.
      /// </summary>
      IEnumerator IEnumerable.GetEnumerator()
      {
          return new global::WebSocketClient.WrappingEnumerator(m_List.GetEnumerator(), Wrap);
      }
   }

}
namespace WebSocketClient{
   /// <summary>
   /// Combines connection, byte-source and description contracts, so an implementer must supply all
   /// of them along with GetSession.
   /// </summary>
   internal interface ISessionChannel : IConnectionBase, IByteSource, IDescribable {
      SessionInfo GetSession();
   }
   internal interface IByteSource {
      byte[] GetBytes();
   }
   /// <summary>
   /// ICryptoTransform from System.Security.Cryptography already brings TransformBlock and
   /// TransformFinalBlock; this interface adds Feed and TakeOutput alongside them.
   /// </summary>
   internal interface ICipherTransform : ICryptoTransform, IDisposable {
      byte[] TakeOutput();
      void Feed(byte[] p0);
   }
   /// <summary>
   /// Contains two Connect overloads that differ only by the trailing string parameter, so
   /// implementers must provide both.
   /// </summary>
   internal interface IConnectionControl {
      void Connect(string p0, int p1, int p2, int p3, ConnectionInfo p4, RequestHandle p5, RequestOptions p6, string p7, int p8, string p9, string p10);
      void ApplySettings(ClientSettings p0);
      void SetUserAgent(string p0);
      RequestHandle OpenChannel(string p0);
      RequestHandle SendBytes(string p0, byte[] p1);
      RequestHandle SendText(string p0, string p1);
      byte[] LoadBytes(string p0);
      ConnectionInfo[] GetConnections(string p0);
      IntPtr GetHandle();
      int GetStatus();
      string GetHeader(string p0);
      bool HasHeader(string p0);
      string Encode(string p0);
      ParameterBag GetParameters(string p0);
      string ComputeSignature(string p0, byte[] p1);
      IConnectionBase OpenStream(string p0, byte[] p1);
      void WriteFrame(byte[] p0, string p1, string p2, int p3);
      void Connect(string p0, int p1, int p2, int p3, ConnectionInfo p4, RequestHandle p5, RequestOptions p6, string p7, int p8, string p9);
      void Post(int p0, byte[] p1, string p2);
      void Reset();
      void Release(IntPtr p0);
      string Hash(byte[] p0, int p1, int p2, int p3, string p4);
      Hashtable GetOptions();
   }
   /// <summary>
   /// FireSSLStatus here takes one string while IClientEvents declares a two-string version, so a
   /// class implementing both needs two overloads.
   /// </summary>
   internal interface ISslEvents {
      void FireSSLStatus(string p0);
      void FireSSLServerAuthentication(byte[] p0, string p1, string p2, string p3, bool[] p4);
   }
   internal interface ISocketOptions {
      void SetHost(string p0);
      string GetHost();
      void SetPort(int p0);
      int GetTimeout();
      void SetTimeout(int p0);
      int GetPort();
      void SetBufferSize(int p0);
      int GetBufferSize();
      void SetSecure(bool p0);
      bool IsLogging();
      bool IsSecure();
      bool IsEnabled();
      void SetConnectionInfo(ConnectionInfo p0);
      ConnectionInfo GetConnectionInfo();
   }
   internal interface IClientEvents {
      void FireSSLClientAuthentication(string p0, byte[] p1, string p2, string p3, string p4, bool[] p5);
      void FireSSLStatus(string p0, string p1);
      void FireSSLConnectionRequest(string p0, string p1, string p2, int[] p3, string[] p4, string[] p5, string[] p6);
   }
   internal interface IWriteSink {
      void Write(byte[] p0, int p1, int p2);
   }
   internal interface IDescriptiveProps {
      string[] GetDescriptiveProps();
      bool GetShouldSerialize();
   }
   /// <summary>
   /// FireConnected, FireDisconnected, FireConnectionRequest, FireError and FireLog have the same
   /// signatures as in IWebSocketClientEvents, so one method can satisfy both interfaces, while
   /// FireWebSocketOpenRequest and FireDataIn differ and need separate overloads.
   /// </summary>
   internal interface IWebSocketEvents : IClientEvents {
      /// <summary>
      /// Array arguments are passed by reference to the array, so an implementation can write into
      /// their elements and the caller can read those values after the call returns.
      /// </summary>
      void FireWebSocketOpenRequest(string p0, string p1, string p2, string p3, string[] p4, string p5, string p6, int[] p7, string[] p8, string[] p9, int[] p10);
      void FireConnected(string p0);
      void FireDisconnected(string p0, int p1, string p2);
      void FireDataIn(string p0, byte[] p1, int p2);
      void FireConnectionRequest(string p0, int p1, bool[] p2);
      void FireError(string p0, int p1, string p2);
      void FireLog(string p0, int p1, string p2, string p3);
   }
   internal sealed class ErrorCodeTable {
      /// <summary>
      /// Being static, the map is a single table for the whole process, keyed by string with an
      /// integer value.
      /// </summary>
      internal static Dictionary<string, int> keyIndex;
   }
   internal interface IWebSocketClientEvents : IClientEvents {
      void FireWebSocketOpenRequest(string p0, string p1, string p2, string p3, string[] p4, string p5, string p6, int[] p7, string[] p8);
      void FireConnected(string p0);
      /// <summary>
      /// The parameter order here (string, int, byte array, bool) differs from FireDataIn in
      /// IWebSocketEvents (string, byte array, int), so the two cannot share one method.
      /// </summary>
      void FireDataIn(string p0, int p1, byte[] p2, bool p3);
      void FireDisconnected(string p0, int p1, string p2);
      void FireConnectionRequest(string p0, int p1, bool[] p2);
      void FireError(string p0, int p1, string p2);
      void FireReadyToSend(string p0);
      void FireLog(string p0, int p1, string p2, string p3);
   }
   internal interface IDataEvents : IClientEvents {
      void RaiseClosed(string p0, int p1, string p2);
      void RaiseRequest(string p0, int p1, bool[] p2);
      void RaiseData(string p0, byte[] p1, bool p2);
      void RaiseFault(string p0, int p1, string p2);
      void RaiseNote(string p0, int p1, string p2);
      void RaiseReady(string p0);
   }
   internal interface IFrameWriter {
      void WriteData(byte[] p0, string p1, int p2);
      void WriteLine(int p0, string p1);
      void Flush();
   }
   /// <summary>
   /// Builds on ISslEvents, so implementers must also provide FireSSLStatus and
   /// FireSSLServerAuthentication.
   /// </summary>
   internal interface IHttpEvents : ISslEvents {
      void FireConnected(int p0, string p1);
      void FireConnectionStatus(string p0, int p1, string p2);
      void FireDataIn(int p0, byte[] p1, bool p2);
      void FireDisconnected(int p0, string p1);
      void FireError(int p0, string p1);
      void FireHeader(string p0, string p1);
      void FireReadyToSend();
      void FireRedirect(string p0, bool[] p1);
      void FireSetCookie(string p0, string p1, string p2, string p3, string p4, bool p5);
      void FireLog(int p0, string p1, string p2);
   }
   internal interface IHttpClientEvents : ISslEvents {
      void RaiseHeader(int p0, string p1);
      void RaiseProgress(string p0, int p1, string p2);
      void RaiseRedirect(int p0, string p1);
      void RaiseRetry(int p0);
      void RaiseChunk(int p0, string p1);
      void RaiseCookie(string p0, string p1);
      void RaiseTrailer(int p0, string p1, string p2);
      void RaiseAuth(string p0, bool[] p1);
      void RaiseCookieFull(string p0, string p1, string p2, string p3, string p4, bool p5);
      void RaiseWarning(string p0, int p1, string p2);
      void RaiseDone(int p0);
      void RaiseFrame(int p0, long p1, int p2, byte[] p3);
   }
   internal interface ILogEvents {
      void RaiseInfo(int p0, string p1);
      void RaiseStatusChange(int p0, string p1);
      void RaiseDiagnostic(int p0, string p1, string p2);
   }
   internal interface IBufferStream {
      bool IsOpen();
      int Read(byte[] p0, int p1, int p2);
      void Write(byte[] p0, int p1, int p2);
      void WriteAt(byte[] p0, int p1, int p2, int p3);
      object GetState();
      object GetTag();
      void Attach(IStreamWriter p0);
      void SetSource(string p0);
      void SetTarget(string p0);
      void SetFlushed(bool p0);
      void SetInfo(ConnectionInfo p0);
      void SetState(object p0);
      void SetPosition(int p0);
      void SetCodec(CodecSettings p0);
      void SetOpen(bool p0);
      void SetTagged(bool p0);
      void SetMime(string p0);
      void SetTag(object p0);
      void Clear();
      void SetDirty(bool p0);
   }
   internal interface ITransportCommands {
      void SendHeader(string p0);
      void SendPath(string p0);
      void SendStatus(int p0, string p1);
      void SendBody(string p0);
      void SendText(string p0);
      void Open();
      void Close();
   }
   internal interface IRequestCommands {
      void AddHeader(string p0);
      void AddCookie(string p0);
      void AddPart(string p0, string p1, string p2, bool p3);
      void AddQuery(string p0);
      void AddField(int p0, string p1);
      void AddValues(string p0, string[] p1);
      void AddFile(string p0);
      void AddJson(string p0);
      void AddXml(string p0);
      void AddPair(string p0, string p1);
      void AddBinaryPart(string p0, string p1, string p2, bool p3);
      void AddEntry(string p0, string p1);
   }
   /// <summary>
   /// Maps one object to another; WebSocketConnectionList.Wrap has this exact shape and is passed
   /// as this delegate to both of its enumerators.
   /// </summary>
   internal delegate object WrapFunction(object p0);
   internal interface ICertificateEvents {
      void FireCertChain(byte[] p0, string p1, string p2, string p3, int p4, int p5);
      void FireCertList(byte[] p0, string p1, string p2, string p3, bool p4);
      void FireKeyList(string p0, int p1, string p2, int p3);
      void FireError(int p0, string p1);
      void FireStoreList(string p0);
      void FireLog(int p0, string p1, string p2);
   }
   internal interface IErrorSink {
      void ReportError(int p0, string p1);
      void ReportCode(int p0);
   }
   internal interface IByteBuffer {
      void Append(byte[] p0, int p1, int p2);
      byte[] GetBytes();
      long GetLength();
   }
   internal interface IStreamWriter {
      int Receive(byte[] p0, int p1, int p2);
      void SendChunk(byte[] p0, int p1, int p2, int p3, int p4);
      void SendAll(byte[] p0);
      void Bind(DataBuffer p0);
      void Start();
      void SetBlocking(bool p0);
      void Stop();
   }
   internal interface ISocketSettings {
      object GetUserData();
      void SetUserData(object p0);
      string GetAddress();
      void SetAddress(string p0);
      int GetRetryCount();
      void SetRetryCount(int p0);
      string GetCertificate();
      void SetCertificate(string p0);
      int GetMaxFrame();
      void SetMaxFrame(int p0);
      bool GetCompression();
      bool GetAutoReconnect();
      void SetCompression(bool p0);
      bool GetNoDelay();
      void SetAutoReconnect(bool p0);
      long GetTimeoutMs();
      void SetTimeoutMs(long p0);
      bool GetEnabled();
      void SetEnabled(bool p0);
      bool GetDebug();
      void SetDebug(bool p0);
      bool GetStrict();
      void SetStrict(bool p0);
      int GetWindowSize();
      void SetWindowSize(int p0);
      bool GetPipelined();
      void SetPipelined(bool p0);
      int GetPriority();
      void SetPriority(int p0);
      bool GetHeartbeat();
      void SetHeartbeat(bool p0);
      bool GetPaused();
      void SetPaused(bool p0);
      int GetLimit();
      void SetLimit(int p0);
      bool GetRecording();
      void SetRecording(bool p0);
      bool GetShared();
      void SetShared(bool p0);
      bool GetCloseOnError();
      void SetCloseOnError(bool p0);
      int GetBacklog();
      void SetBacklog(int p0);
      int GetPingInterval();
      void SetPingInterval(int p0);
      int GetReadTimeout();
      void SetReadTimeout(int p0);
      int GetWriteTimeout();
      void SetWriteTimeout(int p0);
      byte[] GetMask();
      void SetMask(byte[] p0);
      int GetTtl();
      void SetTtl(int p0);
      bool GetAllowRedirect();
      void SetAllowRedirect(bool p0);
      bool GetLogEnabled();
      void SetLogEnabled(bool p0);
      bool GetSecureOnly();
      void SetSecureOnly(bool p0);
      bool GetTrace();
      void SetTrace(bool p0);
      bool GetAsync();
      void SetAsync(bool p0);
      void Reset();
      void SetKeepOpen(bool p0);
      void Configure(bool p0, bool p1);
      void SetKey(byte[] p0);
      void WriteSlice(byte[] p0, int p1, int p2);
      void WriteRange(byte[] p0, int p1, int p2, int p3);
      int GetOffset();
      void SetIv(byte[] p0);
      void Open();
      void SetStream(IBufferStream p0);
      IBufferStream GetStream();
      void Close();
      void SetBuffer(DataBuffer p0);
      void SetReceiveBuffer(DataBuffer p0);
      void WriteBytes(byte[] p0, bool p1);
      void SetHeaderBuffer(DataBuffer p0);
      void Disconnect();
      void SetPrefix(int p0, byte[] p1);
   }
   internal interface IStatusEvents : ISslEvents {
      void RaiseNotice(int p0, string p1);
      void RaiseAlert(string p0, int p1, string p2);
      void RaiseBlock(byte[] p0, bool p1);
      void RaiseAlertCode(int p0, string p1);
      void RaiseMessage(int p0, string p1);
      void ClearStatus();
   }
   internal interface IHandleProvider {
      ChannelHandle GetChannel();
   }
   /// <summary>
   /// Repeats ParameterBag, IByteSource and IHandleProvider, which IBasicHandles already includes;
   /// the repetition adds no members but makes the full set visible here.
   /// </summary>
   internal interface IExtendedHandles : IBasicHandles, ParameterBag, IByteSource, IHandleProvider {
      ChannelHandle GetReadChannel();
      ChannelHandle GetWriteChannel();
      ChannelHandle GetControlChannel();
      ChannelHandle GetErrorChannel();
      ChannelHandle GetEventChannel();
      ChannelHandle GetCloseChannel();
   }
   internal interface IFactoryProvider {
      IHandleSet GetHandleSet();
   }
   internal interface IHandleSet {
      ChannelHandle GetPrimary();
      ChannelHandle GetSecondary();
      ChannelHandle GetTertiary();
   }
   internal interface IBasicHandles : ParameterBag, IByteSource, IHandleProvider {
      ChannelHandle GetBasicChannel();
   }
   internal interface IIndexProvider {
      int GetIndex();
   }
   /// <summary>
   /// Shares IFactoryProvider and IByteSource with IChannelProvider, so a single class can
   /// implement both by adding GetFactoryChannel and GetChannelHandle.
   /// </summary>
   internal interface IHandleFactory : IFactoryProvider, ParameterBag, IByteSource {
      ChannelHandle GetFactoryChannel();
   }
   /// <summary>
   /// Reaches GetChannel through IHandleProvider and adds GetSourceChannel, so implementers supply
   /// two channel getters.
   /// </summary>
   internal interface IHandleSource : IConnectionBase, IByteSource, IHandleProvider {
      ChannelHandle GetSourceChannel();
   }
   internal interface IStateEvents {
      void OnStateChange(int p0, string p1);
      void OnRequestEvent(int p0, string p1, string p2, bool p3, string p4, string p5, string p6);
      void OnCounter(int p0, int p1);
      void OnPayload(byte[] p0, string p1, byte[] p2, string p3, int p4, int p5);
   }
   /// <summary>
   /// Pulls in IConnectionBase as well as the factory and byte-source contracts, which
   /// IHandleFactory does not, so implementers need the connection members too.
   /// </summary>
   internal interface IChannelProvider : IFactoryProvider, IConnectionBase, IByteSource {
      ChannelHandle GetChannelHandle();
   }
}
