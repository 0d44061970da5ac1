/*
 * Presents an untyped inner list as a typed list of AzureTable by converting at the boundary:
 * reads and enumeration wrap stored items, writes unwrap their argument first. Each mutating
 * member checks the read-only flag set at construction and throws NotSupportedException before
 * touching the inner list. Both enumerators receive the same static Wrap delegate, and Clone
 * copies item by item into a new ItemList that keeps the flag.
 */
using System;
using System.Collections;
namespace nsoftware.InAzure {
	/// <summary>
	/// Public list of AzureTable that stores the unwrapped TableEntry items in m_List. Values
	/// are wrapped on the way out and unwrapped on the way in, so the inner list never holds
	/// AzureTable objects.
	/// </summary>
	public sealed class AzureTableList : ICloneable, System.Collections.Generic.IList<AzureTable>, System.Collections.IList {
		/// <summary>
		/// Stored by reference as given, so this list reads and writes the caller's list directly.
		/// </summary>
		private IList m_List = null;
		/// <summary>
		/// Set only by the constructor; checked by every mutator and carried over by Clone.
		/// </summary>
		private bool readOnly = false;
		internal AzureTableList(IList list, bool readOnly) {
			m_List = list;
			this.readOnly = readOnly;
		}
		#region IList<AzureTable> Members
		public void Add(AzureTable value) {
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
			m_List.Add(UnwrapHelper(value));
		}
		/// <summary>
		/// The argument is unwrapped before lookup, so membership and position depend on how the
		/// inner list compares the unwrapped TableEntry values.
		/// </summary>
		public bool Contains(AzureTable value) {
			return m_List.Contains(UnwrapHelper(value));
		}
		public int IndexOf(AzureTable value) {
			return m_List.IndexOf(UnwrapHelper(value));
		}
		public void Insert(int index, AzureTable value) {
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
			m_List.Insert(index, UnwrapHelper(value));
		}
		public bool Remove(AzureTable value) {
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
			// Checked before removing because the inner Remove returns nothing; the result reports
			// whether the item was present.
			bool ret = m_List.Contains(UnwrapHelper(value));
			m_List.Remove(UnwrapHelper(value));
			return ret;
		}
		/// <summary>
		/// Stops quietly when the array runs out instead of throwing; WrapHelper passes items
		/// through, since this enumerator already yields AzureTable.
		/// </summary>
		public void CopyTo(AzureTable[] array, int index) {
			System.Collections.IEnumerator e = GetEnumerator();
			while (e.MoveNext() && index < array.Length) array.SetValue(WrapHelper(e.Current), index++);
		}
		public new System.Collections.Generic.IEnumerator<AzureTable> GetEnumerator() {
			// Each step wraps the current inner item with Wrap.
			return	new AzureTableEnumerator(m_List.GetEnumerator(), new App.Caching.Responses.WrapFunc(Wrap));
		}
		#endregion
		#region IList Members
		/// <summary>
		/// Returns the inner list's index for the new item, as IList.Add requires.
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
		object System.Collections.IList.this[int index] {
			get {
				return WrapHelper(m_List[index]);
			}
			set {
				if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
				m_List[index] = UnwrapHelper(value);
			}
		}
		public void Remove(object value) {
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
			m_List.Remove(UnwrapHelper(value));
		}
		/// <summary>
		/// Walks the inner list directly and wraps each item, again stopping silently at the end of
		/// the array.
		/// </summary>
		public void CopyTo(Array array, int index) {
			System.Collections.IEnumerator e = m_List.GetEnumerator();
			while (e.MoveNext() && index < array.Length) array.SetValue(WrapHelper(e.Current), index++);
		}
		#endregion
		#region Wrap/Unwrap methods
		/// <summary>
		/// Items already wrapped pass through unchanged. Anything else must be a TableEntry,
		/// or the cast throws InvalidCastException.
		/// </summary>
		private static object Wrap(object o) {
			if (o is AzureTable) return o;
			else return new AzureTable((App.Caching.Responses.TableEntry)o);
		}
		/// <summary>
		/// Accepts either form, so a raw TableEntry can be added directly. Any other type
		/// throws InvalidCastException.
		/// </summary>
		private static object Unwrap(object o) {
			if (o is App.Caching.Responses.TableEntry) return o;
			else return ((AzureTable)o).Unwrap();
		}
		/// <summary>
		/// Null passes through both helpers unchanged, so null items can be stored and read back as
		/// null without reaching a cast.
		/// </summary>
		private object WrapHelper(object o) {
			if (o == null) return null;
			return Wrap(o);
		}
		private object UnwrapHelper(object o) {
			if (o == null) return null;
			return Unwrap(o);
		}
		#endregion
		#region ICollection Members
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
		#endregion
		/// <summary>
		/// Clones each source item before adding it, so the added items are copies; on a read-only
		/// target the first Add throws.
		/// </summary>
		public void AddRange(AzureTableList coll) {
			foreach(AzureTable e in coll)
				Add((AzureTable)e.Clone());
		}
		public void Clear() {
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
			m_List.Clear();
		}
		#region List<AzureTable> Members
		public bool IsFixedSize {
			get {
				return m_List.IsFixedSize;
			}
		}
		public bool IsReadOnly {
			get {
				return readOnly;
			}
		}
		public void RemoveAt(int index) {
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
			m_List.RemoveAt(index);
		}
		public new AzureTable this[int index] {
			get {
				// For a stored TableEntry, each get builds a new wrapper, so two reads of one
				// index return different AzureTable objects over the same entry.
				return (AzureTable)WrapHelper(m_List[index]);
			}
			set {
				if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
				m_List[index] = UnwrapHelper(value);
			}
		}
		IEnumerator IEnumerable.GetEnumerator() {
			return	new App.Caching.Responses.WrappingEnumerator(m_List.GetEnumerator(), new App.Caching.Responses.WrapFunc(Wrap));
		}
		#endregion
		#region ICloneable Members
		/// <summary>
		/// Adds to the new ItemList directly rather than through Add, so a read-only source still
		/// yields a read-only copy without tripping the flag check.
		/// </summary>
		public object Clone() {
			App.Caching.Responses.ItemList newList = new App.Caching.Responses.ItemList();
			for (int i = 0; i < Count ; i++) {
				newList.Add(UnwrapHelper(this[i].Clone()));
			}
			return new AzureTableList(newList, readOnly);
		}
		#endregion
	}
	/// <summary>This class is an enumerator for AzureTableList.</summary>
	public class AzureTableEnumerator : System.Collections.Generic.IEnumerator<AzureTable> {
		/// <summary>
		/// Supplied by the list, so this enumerator only applies the conversion it is given.
		/// </summary>
		private App.Caching.Responses.WrapFunc Wrap;
		private IEnumerator m_Enumerator = null;
		internal AzureTableEnumerator(IEnumerator enumerator, App.Caching.Responses.WrapFunc wrap) {
			m_Enumerator = enumerator;
			Wrap = wrap;
		}
		protected object WrapHelper(object o) {
			return (o == null ? null : Wrap(o));
		}
		new public AzureTable Current {
			get {
				return (AzureTable)WrapHelper(m_Enumerator.Current);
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
		#region IDisposable Members
		public void Dispose() {
			// Releases only the inner enumerator reference; after this, MoveNext, Reset and
			// Current can no longer be used.
			m_Enumerator = null;
		}
		#endregion
	}
}
