/*
 * Presents a list of raw storage-object entries as a typed list of AzureBlob objects, optionally
 * read-only. Only the inner IList is kept. Writes and lookups pass their argument through
 * UnwrapHelper, so the stored entry is what gets added or compared. Reads, copies and enumeration
 * pass through WrapHelper, which builds an AzureBlob around each entry. AzureBlobEnumerator wraps
 * each item only when Current is read.
 */
using System;
using System.Collections;
using System.Collections.Generic;
namespace nsoftware.InAzure {  
  public sealed class AzureBlobList : System.ICloneable, IList<AzureBlob>, ICollection<AzureBlob>, IEnumerable<AzureBlob>, IList, ICollection, IEnumerable {
    private IList m_List = null;

    /// <summary>
    /// Only the reference is kept, so changes made directly to the given list show through here,
    /// and readOnly guards only calls made through this wrapper.
    /// </summary>
    internal AzureBlobList(IList list, bool readOnly) {
      m_List = list;
      this.readOnly = readOnly;
    }

    public void Add(AzureBlob value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Add(UnwrapHelper(value));
    }
      
    public bool Contains(AzureBlob value) {
      return m_List.Contains(UnwrapHelper(value));
    }

    public int IndexOf(AzureBlob value) {
      return m_List.IndexOf(UnwrapHelper(value));
    }

    public void Insert(int index, AzureBlob value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Insert(index, UnwrapHelper(value));
    }

    /// <summary>
    /// The presence check is needed because the non-generic Remove returns nothing. For entries [a,
    /// b], Remove(c) finds no match, the inner Remove does nothing, and false is returned.
    /// </summary>
    public bool Remove(AzureBlob value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      bool b = m_List.Contains(UnwrapHelper(value));
      m_List.Remove(UnwrapHelper(value));
      return b;
    }

    /// <summary>
    /// Copying stops when either the list or the array runs out, with no error. With four entries,
    /// a three-slot array and index 1, the first two entries land in slots 1 and 2.
    /// </summary>
    public void CopyTo(AzureBlob[] array, int index) {
      IEnumerator e = GetEnumerator();
      while (e.MoveNext() && index < array.Length)
        array.SetValue(WrapHelper(e.Current), index++);
    }

    public IEnumerator<AzureBlob> GetEnumerator() {
      // Wrap is handed over as a delegate, so each item is wrapped only when the caller reads it.
      return new AzureBlobEnumerator(m_List.GetEnumerator(), new App.Caching.Responses.WrapFunc(Wrap));
    }

    public int Add(object value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      return m_List.Add(UnwrapHelper(value));
    }
      
    public bool Contains(object value) {
      return m_List.Contains(UnwrapHelper(value));
    }

    public int IndexOf(object value) {
      return m_List.IndexOf(UnwrapHelper(value));
    }

    public void Insert(int index, object value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Insert(index, UnwrapHelper(value));
    }

    object IList.this[int index] {
      get { return WrapHelper(m_List[index]); }
      set {
        if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
        m_List[index] = UnwrapHelper(value);
      }
    }

    public void Remove(object value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Remove(UnwrapHelper(value));
    }

    public void CopyTo(System.Array array, int index) {
      IEnumerator e = m_List.GetEnumerator();
      while (e.MoveNext() && index < array.Length)
        array.SetValue(WrapHelper(e.Current), index++);
    }

    /// <summary>
    /// A wrapper is returned unchanged. Anything else is cast to StorageObjectInfo, so an element
    /// of another type fails here.
    /// </summary>
    private static object Wrap(object o) {
      if (o is AzureBlob) return o;
      return new AzureBlob((App.Caching.Responses.StorageObjectInfo)o);
    }

    /// <summary>
    /// Both raw entries and wrappers are accepted, so Add(object) can take either form.
    /// </summary>
    private static object Unwrap(object o) {
      if (o is App.Caching.Responses.StorageObjectInfo) return o;
      return ((AzureBlob)o).Unwrap();
    }

    /// <summary>
    /// Null passes through both helpers untouched, so null elements can be stored and read back.
    /// </summary>
    private object WrapHelper(object o) {
      return (o == null) ? null : Wrap(o);
    }

    private object UnwrapHelper(object o) {
      return (o == null) ? null : Unwrap(o);
    }

    public int Count { get { return m_List.Count; } }
    public bool IsSynchronized { get { return m_List.IsSynchronized; } }
    public object SyncRoot { get { return m_List.SyncRoot; } }

    /// <summary>
    /// Each item is cloned before it is added, so the two lists do not share wrappers. Because
    /// adding goes through Add, a read-only target throws on the first item, but an empty source
    /// adds nothing and does not throw.
    /// </summary>
    public void AddRange(AzureBlobList coll) {
      foreach (AzureBlob t in coll)
		Add((AzureBlob)t.Clone());
    }
    
    public void Clear() {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Clear();
    }

    public bool IsFixedSize { get { return m_List.IsFixedSize; } }
    public bool IsReadOnly { get { return readOnly; } }

		private bool readOnly = false;

    public void RemoveAt(int index) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
       m_List.RemoveAt(index);
    }

    public AzureBlob this[int index] {
      // Every read builds a fresh wrapper, so two reads of the same index give distinct AzureBlob
      // objects over one stored entry.
      get { return (AzureBlob)WrapHelper(m_List[index]); }
      set {
        if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
        m_List[index] = UnwrapHelper(value);
      }
    }

    IEnumerator IEnumerable.GetEnumerator() {
      return new App.Caching.Responses.WrappingEnumerator(m_List.GetEnumerator(), new App.Caching.Responses.WrapFunc(Wrap));
    }

    /// <summary>
    /// The copy gets its own ItemList of cloned items and the same read-only flag, so adding or
    /// removing in one list leaves the other unchanged.
    /// </summary>
    public object Clone() {
      App.Caching.Responses.ItemList iList = new App.Caching.Responses.ItemList();
      for(int i = 0; i < this.Count; i++) {
        iList.Add(UnwrapHelper(this[i].Clone()));
      }
      return new AzureBlobList(iList, this.readOnly);
    }
  }

  public class AzureBlobEnumerator : IEnumerator<AzureBlob>, System.IDisposable, System.Collections.IEnumerator {
    private IEnumerator m_Enumerator = null;
		private App.Caching.Responses.WrapFunc Wrap;
    
    internal AzureBlobEnumerator(IEnumerator enumerator, App.Caching.Responses.WrapFunc wrap) {
      m_Enumerator = enumerator;
      Wrap = wrap;
    }

    protected object WrapHelper(object o) { 
      return (o == null) ? null : Wrap(o);
    }

    public AzureBlob Current { get { return (AzureBlob)WrapHelper(m_Enumerator.Current); } }
    object IEnumerator.Current { get { return WrapHelper(m_Enumerator.Current); } }
    public bool MoveNext() { return m_Enumerator.MoveNext(); }
    public void Reset() { m_Enumerator.Reset(); }
    /// <summary>
    /// Only the reference is dropped; the inner enumerator is not disposed, and this enumerator
    /// cannot be used afterwards.
    /// </summary>
    public void Dispose() { m_Enumerator = null; }
  }
}
