using System;
using System.ComponentModel.Design;
using System.Windows.Forms;
using System.Collections;
using System.Collections.Generic;
using WebSocketClient;


namespace nsoftware.AlsaTro{
#pragma warning disable
/// <summary>
///   Represents a list of instances of type <see cref="Proxy" /> in the component.
///   
/// </summary>
public sealed class ProxyList: ICloneable, IList<Proxy>, System.Collections.IList {
  /// <summary>
  /// Backing list of unwrapped ProxyHandle objects; wrappers are created on each read, so the list
  /// never stores Proxy instances itself.
  /// </summary>
  private IList  m_List = null;
  private bool readOnly = false;
  
  /// <summary>
  /// The list is shared rather than copied, so changes made through this wrapper reach the caller's
  /// list and the reverse.
  /// </summary>
  internal ProxyList(IList list, bool readOnly) {
    m_List = list;
    this.readOnly = readOnly;
  }
  
  public void Add(Proxy value) {
    if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
    
    m_List.Add(UnwrapHelper(value));
  }
  public bool Contains(Proxy value) {
    return m_List.Contains(UnwrapHelper(value));
  }
  public int IndexOf(Proxy value) {
    return m_List.IndexOf(UnwrapHelper(value));
  }
  public void Insert(int index, Proxy value) {
    if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
    
    m_List.Insert(index, UnwrapHelper(value));
  }
  /// <summary>
  /// Contains is checked first because IList.Remove returns nothing; this gives the bool that
  /// ICollection requires. Removing a value that is not present leaves the list unchanged and
  /// returns false.
  /// </summary>
  public bool Remove(Proxy value) {
    if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
    bool had = m_List.Contains(UnwrapHelper(value));
    m_List.Remove(UnwrapHelper(value));
    return had;
  }
  /// <summary>
  /// Copying stops when the array is full rather than throwing, so a short array gets a partial
  /// copy. A null array throws when its Length is read.
  /// </summary>
  public void CopyTo(Proxy[] array, int index) {
    System.Collections.IEnumerator e = GetEnumerator();
    while (e.MoveNext() && index < array.Length)
      array.SetValue(WrapHelper(e.Current), index++);
    
  }
  public IEnumerator<Proxy> GetEnumerator() {
    return new ProxyEnumerator(m_List.GetEnumerator(), Wrap);
  }
  public int Add(object value) {
    if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
    return m_List.Add(UnwrapHelper(value));
  }
  public bool Contains(object value) {
    return m_List.Contains(UnwrapHelper(value));
  }
  public int IndexOf(object value) {
    return m_List.IndexOf(UnwrapHelper(value));
  }
  public void Insert(int index, object value) {
    if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
    
    m_List.Insert(index, UnwrapHelper(value));
  }
  object System.Collections.IList.this[int index] {
    get {
      
      return WrapHelper(m_List[index]);
    }
    set {
      if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
      
      m_List[index] = UnwrapHelper(value);
    }
  }

  public void Remove(object value) {
    if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
    
    m_List.Remove(UnwrapHelper(value));
  }

  /// <summary>
  /// Unlike the typed overload, this enumerates the backing list directly and wraps each element.
  /// An array of the wrong element type makes SetValue throw.
  /// </summary>
  public void CopyTo(Array array, int index) {
    System.Collections.IEnumerator e = m_List.GetEnumerator();
    while (e.MoveNext() && index < array.Length)
      array.SetValue(WrapHelper(e.Current), index++);
  }
  
  /// <summary>
  /// A new Proxy is built on every read, so two reads of the same index give different wrapper
  /// objects around the same handle.
  /// </summary>
  private static object Wrap(object o) {
    
    
    if (o is Proxy) return o;
    
    return new Proxy((ProxyHandle)o);
  }
  
  
  /// <summary>
  /// Any value that is neither a ProxyHandle nor a Proxy fails the cast with InvalidCastException.
  /// </summary>
  private static object Unwrap(object o) {
    if (o is ProxyHandle) return o;
    return ((Proxy)o).Unwrap();
  }
  
  /// <summary>
  /// Nulls pass through in both directions, so the list can hold null entries.
  /// </summary>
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
  
  /// <summary>Gets a value indicating whether access to the list is synchronized (thread safe).</summary>
  public bool IsSynchronized {
    get { return m_List.IsSynchronized;}
  }
  
  /// <summary>Gets an object that can be used to synchronize access to the list.</summary>
  public object SyncRoot {
    get { return m_List.SyncRoot;}
  }
  
  /// <summary>Adds a range of items from an existing ProxyList to the list.</summary>
  /// <param name="coll">The ProxyList containing the items to be added to the list.</param>
  public void AddRange(ProxyList coll) {
    foreach (Proxy start in coll) {
      this.Add((Proxy)start.Clone());
    }
  }
  
  /// <summary>Removes all elements from the list.</summary>
  public void Clear() {
    if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
    m_List.Clear();
  }
  
  /// <summary>Gets a value indicating whether the list has a fixed size.</summary>
  public bool IsFixedSize {
    get { return m_List.IsFixedSize;}
  }
  
  /// <summary>Gets a value indicating whether the list is read-only.</summary>
  public bool IsReadOnly {
    get { return readOnly;}
  }

  /// <summary>Removes the element at the specified index.</summary>
  /// <param name="index">The zero-based index of the list element to be removed.</param>
  public void RemoveAt(int index) {
    if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
    m_List.RemoveAt(index);
  }
    /// <summary>Allows you to index the list object.</summary>
  /// <param name="index">The zero-based index of the list element to get or set.</param>
  public Proxy this[int index] {
    get { return (Proxy) WrapHelper(m_List[index]); }
    set {
      if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
      m_List[index] = UnwrapHelper(value);
    }
  }
  
  System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() {
    return new WrappingEnumerator(m_List.GetEnumerator(), new WrapFunction(Wrap));
  }

  /// <summary>
  /// The copy is deep and keeps the read-only flag. The new list is backed by an ObjectCollection
  /// rather than by the original list type.
  /// </summary>
  public object Clone() {
    ObjectCollection items = new ObjectCollection();
    for (int i = 0; i < this.Count; i++) {
      items.Add(UnwrapHelper(this[i] == null ? null : (this[i]).Clone()));
    }
    return new ProxyList(items, this.readOnly);
  }
}

}
#pragma warning restore
