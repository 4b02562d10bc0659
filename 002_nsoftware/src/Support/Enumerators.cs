// Enumerators that hand out each stored item through a WrapFunction, as the public lists need.
namespace WebSocketClient {
  using System.Collections;
  using System.Collections.Generic;
  using nsoftware.AlsaTro;

  internal class WrappingEnumerator : IEnumerator {
    private readonly IEnumerator items;
    private readonly WrapFunction wrap;

    internal WrappingEnumerator(IEnumerator items, WrapFunction wrap) {
      this.items = items;
      this.wrap = wrap;
    }
    /// <summary>
    /// Null passes through unwrapped, as in ConvertingDictionaryEnumerator, so the lists can hold
    /// null entries.
    /// </summary>
    public object Current {
      get { return items.Current == null ? null : wrap(items.Current); }
    }
    public bool MoveNext() {
      return items.MoveNext();
    }
    public void Reset() {
      items.Reset();
    }
    public void Dispose() {
    }
  }

  internal class WrappingEnumerator<T> : WrappingEnumerator, IEnumerator<T> {
    internal WrappingEnumerator(IEnumerator items, WrapFunction wrap) : base(items, wrap) {
    }
    T IEnumerator<T>.Current {
      get { return (T)Current; }
    }
  }

  internal sealed class ProxyEnumerator : WrappingEnumerator<Proxy> {
    internal ProxyEnumerator(IEnumerator items, WrapFunction wrap) : base(items, wrap) {
    }
  }
}

namespace nsoftware.AlsaTro {
  // Declared here because nsoftware.AlsaTro.cs names it without the engine namespace.
  internal sealed class WebSocketConnectionEnumerator : global::WebSocketClient.WrappingEnumerator<WebSocketConnection> {
    internal WebSocketConnectionEnumerator(System.Collections.IEnumerator items, global::WebSocketClient.WrapFunction wrap) : base(items, wrap) {
    }
  }
}
