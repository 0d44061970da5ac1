/*
 * Presents a name and value metadata pair as AzureMetadata, and lists of such pairs as
 * AzureMetadataList. AzureMetadata forwards Name and Value, in both directions, to one
 * KeyValueItem and turns a StorageException into InAzureException. The list stores raw
 * KeyValueItem entries: it unwraps arguments on every add, insert, set and lookup, wraps entries
 * on every read, copy and enumeration, and refuses any change when built read-only.
 */
using System;
using System.Collections;
using System.Collections.Generic;
namespace nsoftware.InAzure {  
  [System.ComponentModel.TypeConverterAttribute(typeof(System.ComponentModel.ExpandableObjectConverter))]
  public class AzureMetadata : System.ICloneable, System.IDisposable, App.Caching.Responses.IDescriptiveObject {
    /// <summary>
    /// This is the single backing pair. Constructors set it and Dispose clears it.
    /// </summary>
    private App.Caching.Responses.KeyValueItem obj = null;

    public AzureMetadata() 
    {
      obj = new App.Caching.Responses.KeyValueItem();
    }
    
    public AzureMetadata(string name, string value) 
    {
      obj = new App.Caching.Responses.KeyValueItem(name, value);
    }
    /// <summary>
    /// Used by the list wrapper. The pair is kept by reference, so setting Name or Value here edits
    /// the pair stored in the list.
    /// </summary>
    internal AzureMetadata(App.Caching.Responses.KeyValueItem obj) 
    {
      this.obj = obj;
    }
    
    internal App.Caching.Responses.KeyValueItem Unwrap() 
    {
      return obj;
    }    

    /// <summary>
    /// DefaultValue only tells designers what counts as unchanged; the initial text comes from the
    /// pair's constructor.
    /// </summary>
    [System.ComponentModel.DefaultValue("")]
    public string Name
    {
      get {
        try {
          return obj.GetName();
        }catch(App.Caching.Responses.StorageException e) { 
          throw new InAzureException(e); 
        }
      }
      // The setter forwards to the pair unchanged, and only a StorageException is converted.
      set {
        try {
          obj.SetName(value);
        }catch(App.Caching.Responses.StorageException e) { 
          throw new InAzureException(e); 
        }
      }
    }

    [System.ComponentModel.DefaultValue("")]
    public string Value
    {
      get {
        try {
          return obj.GetValue();
        }catch(App.Caching.Responses.StorageException e) { 
          throw new InAzureException(e); 
        }
      }
      set {
        try {
          obj.SetValue(value);
        }catch(App.Caching.Responses.StorageException e) { 
          throw new InAzureException(e); 
        }
      }
    }

    /// <summary>
    /// A metadata object read from a list shares that list's pair, so disposing it disposes the
    /// stored pair if the pair is disposable.
    /// </summary>
    public void Dispose() 
    {
      if (obj != null && obj is System.IDisposable)
        ((System.IDisposable)obj).Dispose();
      obj = null;
    }

    /// <summary>
    /// The pair is cloned before wrapping, so changing Name or Value on the copy leaves this object
    /// unchanged.
    /// </summary>
    public object Clone() 
    {
      return new AzureMetadata((App.Caching.Responses.KeyValueItem)obj.Clone());
    }

    /// <summary>
    /// Hidden from editors. Returns the pair's descriptive property names, or an empty array when
    /// the pair does not provide them.
    /// </summary>
    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public string[] GetDescriptiveProps() 
    {
      if (obj is App.Caching.Responses.IDescriptiveObject) 
        return (((App.Caching.Responses.IDescriptiveObject)obj).GetDescriptiveProps());
      return new string[0];
    }

    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public bool GetShouldSerialize() 
    {
      if (obj is App.Caching.Responses.IDescriptiveObject) 
        return (((App.Caching.Responses.IDescriptiveObject)obj).GetShouldSerialize());
      return false;
    }
  }

  /// <summary>
  /// Keeps raw KeyValueItem entries in the given list and converts to and from AzureMetadata at
  /// each public call.
  /// </summary>
  public sealed class AzureMetadataList : System.ICloneable, IList<AzureMetadata>, ICollection<AzureMetadata>, IEnumerable<AzureMetadata>, IList, ICollection, IEnumerable {
    private IList m_List = null;

    internal AzureMetadataList(IList list, bool readOnly) {
      m_List = list;
      this.readOnly = readOnly;
    }

    public void Add(AzureMetadata value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Add(UnwrapHelper(value));
    }
      
    public bool Contains(AzureMetadata value) {
      return m_List.Contains(UnwrapHelper(value));
    }

    public int IndexOf(AzureMetadata value) {
      return m_List.IndexOf(UnwrapHelper(value));
    }

    public void Insert(int index, AzureMetadata value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Insert(index, UnwrapHelper(value));
    }

    /// <summary>
    /// For pairs [p, q], Remove(q) finds q, removes it, and returns true. A second Remove(q)
    /// returns false.
    /// </summary>
    public bool Remove(AzureMetadata value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      bool b = m_List.Contains(UnwrapHelper(value));
      m_List.Remove(UnwrapHelper(value));
      return b;
    }

    /// <summary>
    /// Copying ends when the list is exhausted or the array is full, whichever comes first; no
    /// exception is thrown for a short array.
    /// </summary>
    public void CopyTo(AzureMetadata[] array, int index) {
      IEnumerator e = GetEnumerator();
      while (e.MoveNext() && index < array.Length)
        array.SetValue(WrapHelper(e.Current), index++);
    }

    public IEnumerator<AzureMetadata> GetEnumerator() {
      return new AzureMetadataEnumerator(m_List.GetEnumerator(), new App.Caching.Responses.WrapFunc(Wrap));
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
    /// A wrapper is returned as is, and a KeyValueItem gets a new wrapper. Any other element type
    /// fails the cast.
    /// </summary>
    private static object Wrap(object o) {
      if (o is AzureMetadata) return o;
      return new AzureMetadata((App.Caching.Responses.KeyValueItem)o);
    }

    /// <summary>
    /// Both forms are accepted, so a stored pair is always the raw KeyValueItem, whichever form the
    /// caller passed.
    /// </summary>
    private static object Unwrap(object o) {
      if (o is App.Caching.Responses.KeyValueItem) return o;
      return ((AzureMetadata)o).Unwrap();
    }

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
    /// Each pair is cloned before it is added, so the lists never share wrapper objects.
    /// </summary>
    public void AddRange(AzureMetadataList coll) {
      foreach (AzureMetadata t in coll)
		Add((AzureMetadata)t.Clone());
    }
    
    public void Clear() {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Clear();
    }

    public bool IsFixedSize { get { return m_List.IsFixedSize; } }
    public bool IsReadOnly { get { return readOnly; } }

		private bool readOnly = false;

    /// <summary>
    /// The read-only flag is checked before the index, so a read-only list reports
    /// NotSupportedException even for a bad index.
    /// </summary>
    public void RemoveAt(int index) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
       m_List.RemoveAt(index);
    }

    public AzureMetadata this[int index] {
      // Each get returns a new wrapper over the stored pair, so wrappers from separate reads are
      // not the same object.
      get { return (AzureMetadata)WrapHelper(m_List[index]); }
      set {
        if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
        m_List[index] = UnwrapHelper(value);
      }
    }

    IEnumerator IEnumerable.GetEnumerator() {
      return new App.Caching.Responses.WrappingEnumerator(m_List.GetEnumerator(), new App.Caching.Responses.WrapFunc(Wrap));
    }

    /// <summary>
    /// The copy holds cloned pairs in its own ItemList and keeps this list's read-only flag.
    /// </summary>
    public object Clone() {
      App.Caching.Responses.ItemList iList = new App.Caching.Responses.ItemList();
      for(int i = 0; i < this.Count; i++) {
        iList.Add(UnwrapHelper(this[i].Clone()));
      }
      return new AzureMetadataList(iList, this.readOnly);
    }
  }
}
