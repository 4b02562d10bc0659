// One proxy as ProxyList hands it out, the handle it wraps, and the list a cloned ProxyList is built on.
namespace nsoftware.AlsaTro {
  /// <summary>
  /// Public wrapper of a ProxyHandle. No code reads a proxy setting yet, so it carries none.
  /// </summary>
  public sealed class Proxy : System.ICloneable {
    private global::WebSocketClient.ProxyHandle obj;

    internal Proxy(global::WebSocketClient.ProxyHandle obj) {
      this.obj = obj;
    }
    internal global::WebSocketClient.ProxyHandle Unwrap() {
      return obj;
    }
    public object Clone() {
      return new Proxy(obj == null ? null : obj.Clone());
    }
  }
}

namespace WebSocketClient {
  internal sealed class ProxyHandle {
    internal ProxyHandle Clone() {
      return (ProxyHandle)MemberwiseClone();
    }
  }

  internal sealed class ObjectCollection : System.Collections.ArrayList {
  }
}
