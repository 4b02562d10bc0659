/*
 * Holds a snapshot of proxy connections as underlying ForwardingConnection objects and hands them
 * out as WebSocketProxyConnection wrappers. Each mutator checks readOnly first and throws
 * NotSupportedException when it is set. Values enter through UnwrapHelper and leave through
 * WrapHelper or the enumerators, so lookups compare underlying objects, and null stays null both
 * ways.
 */
using System;
using System.ComponentModel.Design;
using System.Windows.Forms;
using System.Collections;
using System.Collections.Generic;
using WebSocketClient;


namespace nsoftware.AlsaTro{
#pragma warning disable
/// <summary>
///   Represents a list of instances of type <see cref="WebSocketProxyConnection" /> in the component.
///   
/// </summary>
public sealed class WebSocketProxyConnectionList: ICollection<WebSocketProxyConnection> {
  private IList  m_List = null;
  private bool readOnly = false;
  
  internal WebSocketProxyConnectionList(ICollection list, bool readOnly) {
    // Copying into a new ArrayList means later changes to the passed collection do not show here.
    m_List = new ArrayList(list);
    this.readOnly = readOnly;
  }
  
  public void Add(WebSocketProxyConnection value) {
    if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
    
    m_List.Add(UnwrapHelper(value));
  }
  public bool Contains(WebSocketProxyConnection value) {
    return m_List.Contains(UnwrapHelper(value));
  }
  public bool Remove(WebSocketProxyConnection value) {
    if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
    // Membership is checked first because IList.Remove returns nothing; the result reports whether
    // the item was present.
    bool had = m_List.Contains(UnwrapHelper(value));
    m_List.Remove(UnwrapHelper(value));
    return had;
  }
  public void CopyTo(WebSocketProxyConnection[] array, int index) {
    System.Collections.IEnumerator e = GetEnumerator();
    // Copying stops silently at the array's end, dropping any remaining items.
    while (e.MoveNext() && index < array.Length)
      array.SetValue(WrapHelper(e.Current), index++);
    
  }
  public IEnumerator<WebSocketProxyConnection> GetEnumerator() {
    return new WebSocketProxyConnectionEnumerator(m_List.GetEnumerator(), Wrap);
  }
  private static object Wrap(object o) {
    
    
    // Already-wrapped items pass through, so CopyTo can re-wrap values the enumerator already
    // wrapped.
    if (o is WebSocketProxyConnection) return o;
    
    // A new wrapper is built on every read, so two reads of one item give distinct wrapper
    // objects.
    return new WebSocketProxyConnection((ForwardingConnection)o);
  }
  
  
  private static object Unwrap(object o) {
    if (o is ForwardingConnection) return o;
    return ((WebSocketProxyConnection)o).Unwrap();
  }
  
  private object WrapHelper(object o) {
    return o == null ? null : Wrap(o);
  }
  
  private object UnwrapHelper(object o) {
    return o == null ? null : Unwrap(o);
  }
  
  /// <summary>Gets the number of elements contained in the list.</summary>
  public int Count {
    get { return m_List.Count;}
  }
  
  /// <summary>Removes all elements from the list.</summary>
  public void Clear() {
    if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
    m_List.Clear();
  }
  
  /// <summary>Gets a value indicating whether the list is read-only.</summary>
  public bool IsReadOnly {
    get { return readOnly;}
  }

  System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() {
    return new WrappingEnumerator(m_List.GetEnumerator(), new WrapFunction(Wrap));
  }
}

}
#pragma warning restore
