/*
 * Wraps a block entry with an id, block type and size in the public AzureBlock type, and exposes
 * lists of such entries as AzureBlockList. AzureBlock holds one BlockInfo and forwards each
 * property get and set to it. A StorageException from the entry is rethrown as InAzureException.
 * AzureBlockList stores raw BlockInfo entries: it unwraps on every write or lookup and wraps on
 * every read, and refuses writes when created read-only. AzureBlockEnumerator walks the inner list
 * and wraps each item as it is read.
 */
using System;
using System.Collections;
using System.Collections.Generic;
namespace nsoftware.InAzure {  
  [System.ComponentModel.TypeConverterAttribute(typeof(System.ComponentModel.ExpandableObjectConverter))]
  public class AzureBlock : System.ICloneable, System.IDisposable, App.Caching.Responses.IDescriptiveObject {
    /// <summary>
    /// This is the single backing entry. It is set by each constructor and cleared by Dispose, and
    /// every member reads it.
    /// </summary>
    private App.Caching.Responses.BlockInfo obj = null;

    public AzureBlock() 
    {
      obj = new App.Caching.Responses.BlockInfo();
    }
    
    public AzureBlock(string id, int blockType, int size) 
    {
      obj = new App.Caching.Responses.BlockInfo(id, blockType, size);
    }
    /// <summary>
    /// Used by the list wrapper. The given entry is kept by reference, so setting a property here
    /// changes the entry that the list holds.
    /// </summary>
    internal AzureBlock(App.Caching.Responses.BlockInfo obj) 
    {
      this.obj = obj;
    }
    
    internal App.Caching.Responses.BlockInfo Unwrap() 
    {
      return obj;
    }    

    /// <summary>
    /// DefaultValue only informs designers and serializers; the real starting value comes from the
    /// entry's own constructor. The enum and the entry's integer are converted by plain casts, so
    /// the numbers in TBlockTypes must match those the entry uses.
    /// </summary>
    [System.ComponentModel.DefaultValue(TBlockTypes.btUncommitted)]
    public TBlockTypes BlockType
    {
      get {
        // A storage failure is rethrown as InAzureException carrying the original, so callers deal
        // with one public exception type. Other exceptions pass through unchanged.
        try {
          return (TBlockTypes)obj.GetBlockType();
        }catch(App.Caching.Responses.StorageException e) { 
          throw new InAzureException(e); 
        }
      }
      set {
        try {
          obj.SetBlockType((int)value);
        }catch(App.Caching.Responses.StorageException e) { 
          throw new InAzureException(e); 
        }
      }
    }

    /// <summary>
    /// Id is kept in the entry's name slot.
    /// </summary>
    [System.ComponentModel.DefaultValue("")]
    public string Id
    {
      get {
        try {
          return obj.GetName();
        }catch(App.Caching.Responses.StorageException e) { 
          throw new InAzureException(e); 
        }
      }
      set {
        try {
          obj.SetName(value);
        }catch(App.Caching.Responses.StorageException e) { 
          throw new InAzureException(e); 
        }
      }
    }

    [System.ComponentModel.DefaultValue(0)]
    public int Size
    {
      get {
        try {
          return obj.GetSize();
        }catch(App.Caching.Responses.StorageException e) { 
          throw new InAzureException(e); 
        }
      }
      set {
        try {
          obj.SetSize(value);
        }catch(App.Caching.Responses.StorageException e) { 
          throw new InAzureException(e); 
        }
      }
    }

    /// <summary>
    /// The entry is disposed only if it is disposable, and then set to null. A block read from a
    /// list shares its entry, so disposing that block also disposes the entry the list still holds.
    /// </summary>
    public void Dispose() 
    {
      if (obj != null && obj is System.IDisposable)
        ((System.IDisposable)obj).Dispose();
      obj = null;
    }

    /// <summary>
    /// The entry is cloned and the copy wrapped, so property sets on the clone leave this block
    /// unchanged.
    /// </summary>
    public object Clone() 
    {
      return new AzureBlock((App.Caching.Responses.BlockInfo)obj.Clone());
    }

    /// <summary>
    /// Hidden from editors. Returns the entry's descriptive property names when the entry supports
    /// that, and an empty array otherwise.
    /// </summary>
    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public string[] GetDescriptiveProps() 
    {
      if (obj is App.Caching.Responses.IDescriptiveObject) 
        return (((App.Caching.Responses.IDescriptiveObject)obj).GetDescriptiveProps());
      return new string[0];
    }

    /// <summary>
    /// Forwards to the entry the same way, and returns false when the entry cannot answer.
    /// </summary>
    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public bool GetShouldSerialize() 
    {
      if (obj is App.Caching.Responses.IDescriptiveObject) 
        return (((App.Caching.Responses.IDescriptiveObject)obj).GetShouldSerialize());
      return false;
    }
  }

  /// <summary>
  /// Keeps raw BlockInfo entries and converts to and from AzureBlock at every call that crosses the
  /// public surface.
  /// </summary>
  public sealed class AzureBlockList : System.ICloneable, IList<AzureBlock>, ICollection<AzureBlock>, IEnumerable<AzureBlock>, IList, ICollection, IEnumerable {
    private IList m_List = null;

    internal AzureBlockList(IList list, bool readOnly) {
      m_List = list;
      this.readOnly = readOnly;
    }

    public void Add(AzureBlock value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Add(UnwrapHelper(value));
    }
      
    public bool Contains(AzureBlock value) {
      return m_List.Contains(UnwrapHelper(value));
    }

    public int IndexOf(AzureBlock value) {
      return m_List.IndexOf(UnwrapHelper(value));
    }

    public void Insert(int index, AzureBlock value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Insert(index, UnwrapHelper(value));
    }

    /// <summary>
    /// The result tells whether a matching entry existed before the removal. The inner Remove is a
    /// no-op when none did.
    /// </summary>
    public bool Remove(AzureBlock value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      bool b = m_List.Contains(UnwrapHelper(value));
      m_List.Remove(UnwrapHelper(value));
      return b;
    }

    /// <summary>
    /// Copying stops at the end of either side. Three entries copied into a five-slot array from
    /// index 4 fill only slot 4.
    /// </summary>
    public void CopyTo(AzureBlock[] array, int index) {
      IEnumerator e = GetEnumerator();
      while (e.MoveNext() && index < array.Length)
        array.SetValue(WrapHelper(e.Current), index++);
    }

    public IEnumerator<AzureBlock> GetEnumerator() {
      return new AzureBlockEnumerator(m_List.GetEnumerator(), new App.Caching.Responses.WrapFunc(Wrap));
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
    /// Returns a wrapper unchanged and wraps a BlockInfo. An element of any other type fails the
    /// cast.
    /// </summary>
    private static object Wrap(object o) {
      if (o is AzureBlock) return o;
      return new AzureBlock((App.Caching.Responses.BlockInfo)o);
    }

    /// <summary>
    /// Unwrapping lets typed and non-generic callers store the same kind of entry, whichever form
    /// they pass in.
    /// </summary>
    private static object Unwrap(object o) {
      if (o is App.Caching.Responses.BlockInfo) return o;
      return ((AzureBlock)o).Unwrap();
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
    /// Each block is cloned before it is added, so later edits to the source list's blocks do not
    /// reach this list.
    /// </summary>
    public void AddRange(AzureBlockList coll) {
      foreach (AzureBlock t in coll)
		Add((AzureBlock)t.Clone());
    }
    
    public void Clear() {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Clear();
    }

    public bool IsFixedSize { get { return m_List.IsFixedSize; } }
    public bool IsReadOnly { get { return readOnly; } }

		private bool readOnly = false;

    /// <summary>
    /// The read-only check comes first, so a read-only list is never changed even if the index is
    /// valid.
    /// </summary>
    public void RemoveAt(int index) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
       m_List.RemoveAt(index);
    }

    public AzureBlock this[int index] {
      // Each read builds a new AzureBlock over the stored entry, so reference comparison between
      // two reads fails even for the same index.
      get { return (AzureBlock)WrapHelper(m_List[index]); }
      set {
        if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
        m_List[index] = UnwrapHelper(value);
      }
    }

    IEnumerator IEnumerable.GetEnumerator() {
      return new App.Caching.Responses.WrappingEnumerator(m_List.GetEnumerator(), new App.Caching.Responses.WrapFunc(Wrap));
    }

    /// <summary>
    /// The copy is built from cloned blocks and keeps the read-only flag. Its own ItemList means
    /// adding or removing in one list does not affect the other.
    /// </summary>
    public object Clone() {
      App.Caching.Responses.ItemList iList = new App.Caching.Responses.ItemList();
      for(int i = 0; i < this.Count; i++) {
        iList.Add(((AzureBlock)this[i].Clone()).Unwrap());
      }
      return new AzureBlockList(iList, this.readOnly);
    }
  }

  /// <summary>
  /// Adapts the inner enumerator to typed results. MoveNext and Reset are forwarded, and Current
  /// wraps the item at the current position on each read.
  /// </summary>
  public class AzureBlockEnumerator : IEnumerator<AzureBlock>, System.IDisposable, System.Collections.IEnumerator {
    private IEnumerator m_Enumerator = null;
		private App.Caching.Responses.WrapFunc Wrap;
    
    internal AzureBlockEnumerator(IEnumerator enumerator, App.Caching.Responses.WrapFunc wrap) {
      m_Enumerator = enumerator;
      Wrap = wrap;
    }

    protected object WrapHelper(object o) { 
      return (o == null) ? null : Wrap(o);
    }

    public AzureBlock Current { get { return (AzureBlock)WrapHelper(m_Enumerator.Current); } }
    object IEnumerator.Current { get { return WrapHelper(m_Enumerator.Current); } }
    public bool MoveNext() { return m_Enumerator.MoveNext(); }
    public void Reset() { m_Enumerator.Reset(); }
    /// <summary>
    /// Only the reference is cleared; the inner enumerator itself is not disposed.
    /// </summary>
    public void Dispose() { m_Enumerator = null; }
  }
}
