/*
 * Exposes an untyped IList of QueryParameter objects as a typed list of AzureParam wrappers,
 * through both the generic and the non-generic list interfaces. Values going in pass through
 * UnwrapHelper, which stores the inner QueryParameter, and values coming out pass through
 * WrapHelper, which builds a fresh AzureParam around the stored object; nulls pass both ways
 * unchanged. Every mutating member checks readOnly first and throws NotSupportedException when it
 * is set. AzureParamEnumerator applies the same wrapping during foreach, and Clone and AddRange
 * copy elements through AzureParam.Clone.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Security;
using App.Caching.Responses;

namespace nsoftware.InAzure {
  /// <summary>
  ///   Implements strongly typed access to a weakly-typed non generic list of objects.
  /// </summary>
  public sealed class AzureParamList: ICloneable, IList<AzureParam>, IList {
	  /// <summary>
	  /// The list is a view over list, not a copy; the inner list holds unwrapped QueryParameter
	  /// objects.
	  /// </summary>
	  internal AzureParamList(IList list, bool readOnly) {
      m_List = list;
      // The flag is set only here, and it gates only this class's own mutators.
      this.readOnly = readOnly;
    }

    public void Add(AzureParam value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      // The inner list receives the QueryParameter, not the wrapper, so later reads return a
      // different AzureParam over the same object.
      m_List.Add(UnwrapHelper(value));
    }

    public bool Contains(AzureParam value) {
      // The lookup runs on the unwrapped object, so a wrapper obtained from the indexer still
      // finds its entry although it is a new AzureParam instance.
      return m_List.Contains(UnwrapHelper(value));
    }

    public int IndexOf(AzureParam value) {
      return m_List.IndexOf(UnwrapHelper(value));
    }

    public void Insert(int index, AzureParam value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Insert(index, UnwrapHelper(value));
    }

    public bool Remove(AzureParam value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      // IList.Remove returns nothing, so presence is checked first to produce the bool result.
      bool contains = m_List.Contains(UnwrapHelper(value));
      m_List.Remove(UnwrapHelper(value) );
      return contains;
    }

    public void CopyTo(AzureParam[] array, int index) {
      IEnumerator enumerator = GetEnumerator();
      // Copying stops at the end of the array without an error: with 5 items, an array of length 4
      // and index 2, items 0 and 1 land in slots 2 and 3 and the rest are skipped.
      while (enumerator.MoveNext() && index < array.Length)
        array.SetValue(WrapHelper(enumerator.Current), index++);
    }

    public IEnumerator<AzureParam> GetEnumerator() {
      // Wrap is passed as a delegate, so the enumerator builds an AzureParam each time Current is
      // read.
      return new AzureParamEnumerator(m_List.GetEnumerator(), Wrap);
    }

    public int Add(Object value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      // Returns whatever index the inner list's Add reports.
      return m_List.Add(UnwrapHelper(value));
    }

    public bool Contains(Object value) {
      return m_List.Contains(UnwrapHelper(value));
    }

    public int IndexOf(Object value) {
      return m_List.IndexOf(UnwrapHelper(value));
    }

    public void Insert(int index, Object value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Insert(index, UnwrapHelper(value));
    }

    Object IList.this[int index] {
      get {
        // A new wrapper is built on every read, so two reads of the same index give two distinct
        // AzureParam objects sharing one QueryParameter.
        return WrapHelper(m_List[index]);
      }
      set {
        if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
        m_List[index] = UnwrapHelper(value);
      }
    }

    public void Remove(Object value) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Remove( UnwrapHelper(value) );
    }

    public void CopyTo(Array array, int index) {
      // Reads the inner list directly and wraps each item, with the same stop-at-array-end rule as
      // the typed CopyTo.
      IEnumerator enumerator = m_List.GetEnumerator();
      while (enumerator.MoveNext() && index < array.Length)
        array.SetValue(WrapHelper(enumerator.Current), index++);
    }
    /// <summary>
    /// Anything not already wrapped must be QueryParameter, or the cast throws.
    /// </summary>
    private static object Wrap(object o) {
      if (o is AzureParam)
        return o;
      return new AzureParam((QueryParameter)o);
    }

    private static object Unwrap(object o) {
      if (o is QueryParameter)
        return o;
      // An object that is neither QueryParameter nor AzureParam fails this cast with
      // InvalidCastException.
      return ((AzureParam) o).Unwrap();
    }

    private object WrapHelper(object o) {
      // null maps to null in both directions, so null entries survive a round trip through the
      // list.
      return o == null ? null : Wrap(o);
    }

    private object UnwrapHelper(object o) {
      return o == null ? null : Unwrap(o);
    }

    public int Count {
      get {
        return m_List.Count;
      }
    }

    public bool IsSynchronized {
      get {
        return m_List.IsSynchronized;
      }
    }

    public object SyncRoot {
      get {
        return m_List.SyncRoot;
      }
    }

    public void AddRange(AzureParamList coll) {
      // Each element goes through AzureParam.Clone rather than being added as the same wrapper,
      // and Add applies the read-only check.
      foreach(AzureParam obj in coll) 
        Add((AzureParam)obj.Clone());
    }

    public void Clear() {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Clear();
    }

    public bool IsFixedSize {
      get {
        return m_List.IsFixedSize;
      }
    }

    public bool IsReadOnly {
      get {
        // Reports only this view's flag; the inner list's own read-only state is not consulted.
        return readOnly;
      }
    }

    public void RemoveAt(int index) {
      if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
      // The index is passed straight through, so range checking comes from the inner list.
      m_List.RemoveAt(index);
    }

    public AzureParam this[int index] {
      get {
        return (AzureParam)WrapHelper(m_List[index]);
      }
      set {
        if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
        m_List[index] = UnwrapHelper(value);
      }
    }

    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() {
      // The non-generic path uses WrappingEnumerator with the same Wrap function, so a non-generic
      // foreach also yields AzureParam objects.
      return new WrappingEnumerator(m_List.GetEnumerator(),Wrap);
    }

    public object Clone() {
      // The copy gets a new backing ItemList holding unwrapped clones and keeps the readOnly flag,
      // so a clone of a read-only list is read-only too.
      ItemList clist = new ItemList();
      for (int i = 0; i < Count; i++) {
        clist.Add(UnwrapHelper(((ICloneable)this[i]).Clone()));
      }
      return new AzureParamList(clist, readOnly);
    }

    private IList m_List = null;
    private bool readOnly = false;

  }

  public class AzureParamEnumerator: IEnumerator<AzureParam> {
    internal AzureParamEnumerator(IEnumerator enumerator, WrapFunc wrap) {
      // Position is kept entirely by the inner enumerator; this class only converts items.
      m_Enumerator = enumerator;
      Wrap = wrap;
    }
    protected object WrapHelper(object o) {
      return o == null ? null : Wrap(o);
    }

    public AzureParam Current {
      get {
        // Wraps on each read, so calling Current twice at the same position returns two different
        // objects.
        return (AzureParam)WrapHelper(m_Enumerator.Current);
      }
    }
    object IEnumerator.Current {
      get {
        return WrapHelper(m_Enumerator.Current);
      }
    }

    public bool MoveNext() {
      return m_Enumerator.MoveNext();
    }

    public void Reset() {
      m_Enumerator.Reset();
    }
    public void Dispose() {
      // Only drops the reference without disposing the inner enumerator, so any later MoveNext,
      // Current or Reset throws NullReferenceException.
      m_Enumerator = null;
    }

    private IEnumerator m_Enumerator = null;
    private WrapFunc Wrap;
  }
}
