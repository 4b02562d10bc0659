// Types named only by the 27 engine interfaces of nsoftware.AlsaTro.cs that nothing implements; empty until an engine needs them.
namespace WebSocketClient {
  internal sealed class ChannelHandle { }
  internal sealed class ConnectionInfo { }
  internal sealed class RequestHandle { }
  internal sealed class RequestOptions { }
  internal sealed class DataBuffer { }
  internal sealed class SessionInfo { }
  internal sealed class CodecSettings { }
  internal sealed class ClientSettings { }
  internal interface ParameterBag { }
  internal interface IConnectionBase { }
  internal interface IDescribable { }
}
