/*
 * Presents a container entry, with a name, ETag, URL and last-modified text, as AzureContainer,
 * and lists of such entries as AzureContainerList. Each getter reads the wrapped ContainerInfo and
 * turns a StorageException into InAzureException. There are no setters, so values can be given
 * only through a constructor. The list keeps raw ContainerInfo entries: it unwraps arguments
 * before storing or searching, wraps entries when they are read, copied or enumerated, and checks
 * its read-only flag before any change. AzureContainerEnumerator provides the typed enumeration.
 */
using System;
using System.Collections;
using System.Collections.Generic;
namespace nsoftware.InAzure {  
  [System.ComponentModel.TypeConverterAttribute(typeof(System.ComponentModel.ExpandableObjectConverter))]
  public class AzureContainer : System.ICloneable, System.IDisposable, App.Caching.Responses.IDescriptiveObject {
    /// <summary>
    /// This is the only state the object has. Every getter, Clone and the descriptive calls read
    /// it, and Dispose sets it to null.
    /// </summary>
    private App.Caching.Responses.ContainerInfo obj = null;

    public AzureContainer() 
    {
      obj = new App.Caching.Responses.ContainerInfo();
    }
    
    /// <summary>
    /// The four strings are handed to the entry constructor in the entry's own order (ETag, last
    /// modified, name, URL), so each fills its own slot.
    /// </summary>
    public AzureContainer(string name, string ETag, string URL, string lastModified) 
    {
      obj = new App.Caching.Responses.ContainerInfo(ETag, lastModified, name, URL);
    }
    /// <summary>
    /// Used when wrapping list entries. The entry is kept by reference, so this object and the list
    /// see the same data.
    /// </summary>
    internal AzureContainer(App.Caching.Responses.ContainerInfo obj) 
    {
      this.obj = obj;
    }
    
    internal App.Caching.Responses.ContainerInfo Unwrap() 
    {
      return obj;
    }    

    /// <summary>
    /// ETag is read-only here, like every other property of this class. The value comes from the
    /// entry exactly as it holds it.
    /// </summary>
    [System.ComponentModel.DefaultValue("")]
    public string ETag
    {
      get {
        try {
          return obj.GetEtag();
        }catch(App.Caching.Responses.StorageException e) { 
          throw new InAzureException(e); 
        }
      }
    }

    /// <summary>
    /// Last-modified is returned as the entry's string, with no date parsing, so its format is
    /// whatever the entry stores.
    /// </summary>
    [System.ComponentModel.DefaultValue("")]
    public string LastModified
    {
      get {
        try {
          return obj.GetLastModified();
        }catch(App.Caching.Responses.StorageException e) { 
          throw new InAzureException(e); 
        }
      }
    }

    [System.ComponentModel.DefaultValue("")]
    public string Name
    {
      get {
        try {
          return obj.GetContainerName();
        }catch(App.Caching.Responses.StorageException e) { 
          throw new InAzureException(e); 
        }
      }
    }

    /// <summary>
    /// A StorageException from the entry is rethrown as InAzureException with the original kept
    /// inside. Other exceptions are not caught.
    /// </summary>
    [System.ComponentModel.DefaultValue("")]
    public string URL
    {
      get {
        try {
          return obj.GetUrl();
        }catch(App.Caching.Responses.StorageException e) { 
          throw new InAzureException(e); 
        }
      }
    }

    /// <summary>
    /// The entry is disposed only when it implements IDisposable. The field is cleared either way,
    /// and later reads of any property then fail.
    /// </summary>
    public void Dispose() 
    {
      if (obj != null && obj is System.IDisposable)
        ((System.IDisposable)obj).Dispose();
      obj = null;
    }

    /// <summary>
    /// The copy wraps a cloned entry, so disposing the copy does not dispose this container's
    /// entry.
    /// </summary>
    public object Clone() 
    {
      return new AzureContainer((App.Caching.Responses.ContainerInfo)obj.Clone());
    }

    /// <summary>
    /// Hidden from editors. Forwards the descriptive property names when the entry supplies them,
    /// and otherwise returns an empty array.
    /// </summary>
    [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
    public string[] GetDescriptiveProps() 
    {
      if (obj is App.Caching.Responses.IDescriptiveObject) 
        return (((App.Caching.Responses.IDescriptiveObject)obj).GetDescriptiveProps());
      return new string[0];
    }

    /// <summary>
    /// Returns false whenever the entry does not implement the descriptive interface.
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
  /// Stores ContainerInfo entries and hands out AzureContainer wrappers. Every change first checks
  /// the read-only flag set at construction.
  /// </summary>
  public sealed class AzureContainerList : System.ICloneable, IList<AzureContainer>, ICollection<AzureContainer>, IEnumerable<AzureContainer>, IList, ICollection, IEnumerable {
    private IList m_List = null;

    internal AzureContainerList(IList list, bool readOnly) {
      m_List = list;
      this.readOnly = readOnly;
    }

    public void Add(AzureContainer value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Add(UnwrapHelper(value));
    }
      
    public bool Contains(AzureContainer value) {
      return m_List.Contains(UnwrapHelper(value));
    }

    public int IndexOf(AzureContainer value) {
      return m_List.IndexOf(UnwrapHelper(value));
    }

    public void Insert(int index, AzureContainer value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Insert(index, UnwrapHelper(value));
    }

    /// <summary>
    /// The entry is looked up before removal so the bool result can be returned. When nothing
    /// matches, the list stays as it was and false is returned.
    /// </summary>
    public bool Remove(AzureContainer value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      bool b = m_List.Contains(UnwrapHelper(value));
      m_List.Remove(UnwrapHelper(value));
      return b;
    }

    /// <summary>
    /// Items from the typed enumerator are already wrappers, so WrapHelper returns them unchanged.
    /// Copying ends silently once index reaches array.Length.
    /// </summary>
    public void CopyTo(AzureContainer[] array, int index) {
      IEnumerator e = GetEnumerator();
      while (e.MoveNext() && index < array.Length)
        array.SetValue(WrapHelper(e.Current), index++);
    }

    public IEnumerator<AzureContainer> GetEnumerator() {
      return new AzureContainerEnumerator(m_List.GetEnumerator(), new App.Caching.Responses.WrapFunc(Wrap));
    }

    /// <summary>
    /// Returns the position reported by the inner list for the newly stored entry.
    /// </summary>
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

    /// <summary>
    /// The non-generic indexer wraps and unwraps the same way as the typed one. It accepts either a
    /// ContainerInfo or an AzureContainer on set.
    /// </summary>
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
    /// A wrapper passes through unchanged, and a raw entry gets a new wrapper. Any other type
    /// throws on the cast.
    /// </summary>
    private static object Wrap(object o) {
      if (o is AzureContainer) return o;
      return new AzureContainer((App.Caching.Responses.ContainerInfo)o);
    }

    private static object Unwrap(object o) {
      if (o is App.Caching.Responses.ContainerInfo) return o;
      return ((AzureContainer)o).Unwrap();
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
    /// Containers are cloned one by one through Add. With a read-only target the first Add throws,
    /// so nothing is copied.
    /// </summary>
    public void AddRange(AzureContainerList coll) {
      foreach (AzureContainer t in coll)
		Add((AzureContainer)t.Clone());
    }
    
    public void Clear() {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Clear();
    }

    /// <summary>
    /// IsFixedSize comes from the inner list, while IsReadOnly reports only this wrapper's own
    /// flag.
    /// </summary>
    public bool IsFixedSize { get { return m_List.IsFixedSize; } }
    public bool IsReadOnly { get { return readOnly; } }

		private bool readOnly = false;

    public void RemoveAt(int index) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
       m_List.RemoveAt(index);
    }

    public AzureContainer this[int index] {
      get { return (AzureContainer)WrapHelper(m_List[index]); }
      set {
        if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
        m_List[index] = UnwrapHelper(value);
      }
    }

    IEnumerator IEnumerable.GetEnumerator() {
      return new App.Caching.Responses.WrappingEnumerator(m_List.GetEnumerator(), new App.Caching.Responses.WrapFunc(Wrap));
    }

    /// <summary>
    /// Each container is cloned and unwrapped into a new ItemList. The copy keeps the same
    /// read-only setting.
    /// </summary>
    public object Clone() {
      App.Caching.Responses.ItemList iList = new App.Caching.Responses.ItemList();
      for(int i = 0; i < this.Count; i++) {
        iList.Add(UnwrapHelper(this[i].Clone()));
      }
      return new AzureContainerList(iList, this.readOnly);
    }
  }

  /// <summary>
  /// Wraps items lazily during enumeration; no list of wrappers is built up front.
  /// </summary>
  public class AzureContainerEnumerator : IEnumerator<AzureContainer>, System.IDisposable, System.Collections.IEnumerator {
    private IEnumerator m_Enumerator = null;
		private App.Caching.Responses.WrapFunc Wrap;
    
    internal AzureContainerEnumerator(IEnumerator enumerator, App.Caching.Responses.WrapFunc wrap) {
      m_Enumerator = enumerator;
      Wrap = wrap;
    }

    protected object WrapHelper(object o) { 
      return (o == null) ? null : Wrap(o);
    }

    /// <summary>
    /// Every read of Current wraps the item again, so repeated reads at one position give distinct
    /// objects.
    /// </summary>
    public AzureContainer Current { get { return (AzureContainer)WrapHelper(m_Enumerator.Current); } }
    object IEnumerator.Current { get { return WrapHelper(m_Enumerator.Current); } }
    public bool MoveNext() { return m_Enumerator.MoveNext(); }
    public void Reset() { m_Enumerator.Reset(); }
    public void Dispose() { m_Enumerator = null; }
  }
}
