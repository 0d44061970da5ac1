/*
 * Presents an untyped list of internal entity property objects as a typed list of
 * AzureEntityProperty. Items go in through UnwrapHelper, which stores the inner object, and come
 * out through WrapHelper, which builds a wrapper around it, so the stored list never holds
 * wrappers. A readOnly flag set at construction makes each mutating member throw
 * NotSupportedException. Reads, searches and enumeration are always allowed.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace nsoftware.InAzure {
	public sealed class AzureEntityPropertyList : ICollection, ICloneable, IList, IEnumerable<AzureEntityProperty>, ICollection<AzureEntityProperty>, IList<AzureEntityProperty> {
		private IList m_List = null;
		private bool readOnly = false;

		/// <summary>
		/// The given list is kept, not copied, so it stays shared with the code that created this
		/// view.
		/// </summary>
		internal AzureEntityPropertyList(IList list, bool readOnly) {
			m_List = list;
			this.readOnly = readOnly;
		}

		private static object Wrap(object o) {
			// An item that is already a wrapper is returned unchanged. This lets CopyTo pass on
			// items that the typed enumerator has already wrapped.
			if (o is AzureEntityProperty)
				return o;
			return new AzureEntityProperty((App.Caching.Responses.EntityProperty)o);
		}

		private static object Unwrap(object o) {
			// Any value that is neither an inner object nor a wrapper fails the cast with
			// InvalidCastException.
			if (o is App.Caching.Responses.EntityProperty)
				return o;
			return ((AzureEntityProperty)o).Unwrap();
		}

		private object WrapHelper(object o) {
            return o == null ? null : Wrap(o);
        }

        private object UnwrapHelper(object o) {
            return o == null ? null : Unwrap(o);
        }

		public void Add(AzureEntityProperty value) {
			if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
			m_List.Add(UnwrapHelper(value));
		}

		public bool Contains(AzureEntityProperty value) {
			// The comparison runs on the inner objects, so two different wrappers around the same
			// inner object both count as present.
			return m_List.Contains(UnwrapHelper(value));
		}

		public void CopyTo(AzureEntityProperty[] array, int index) {
			var enumerator = GetEnumerator();
			// Copying stops once index reaches array.Length. With a 3-slot array and index 1, at
			// most two items are written and the rest are skipped.
			while (enumerator.MoveNext() && index < array.Length)
				array.SetValue(WrapHelper(enumerator.Current), index++);
		}

		public int Count {
			get { return m_List.Count; }
		}

		public System.Collections.Generic.IEnumerator<AzureEntityProperty> GetEnumerator() {
			return new AzureEntityPropertyEnumerator(m_List.GetEnumerator(), Wrap);
		}

		public int IndexOf(AzureEntityProperty value) {
			return m_List.IndexOf(UnwrapHelper(value));
		}

		public void Insert(int index, AzureEntityProperty value) {
			if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
			m_List.Insert(index, UnwrapHelper(value));
		}

		public bool IsFixedSize {
			get { return m_List.IsFixedSize; }
		}

		/// <summary>
		/// Reports the flag given at construction, not the underlying list's own setting.
		/// </summary>
		public bool IsReadOnly {
			get { return readOnly; }
		}

		public bool IsSynchronized {
			get { return m_List.IsSynchronized; }
		}

		public bool Remove(AzureEntityProperty value) {
			if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
			// IList.Remove returns nothing, so Contains is checked first to produce the bool
			// result. For an item that is absent this returns false, and Remove leaves the list
			// unchanged.
			bool contained = m_List.Contains(UnwrapHelper(value));
			m_List.Remove(UnwrapHelper(value));
			return contained;
		}

		public void RemoveAt(int index) {
			if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
			m_List.RemoveAt(index);
		}

		public object SyncRoot {
			get { return m_List.SyncRoot; }
		}

		public AzureEntityProperty this[int index] {
			get {
				// Each read builds a fresh wrapper around the stored object. Reading list[0] twice
				// gives two instances that share one inner object.
				return (AzureEntityProperty)WrapHelper(m_List[index]);
			}
			set {
				if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
				m_List[index] = UnwrapHelper(value);
			}
		}

		IEnumerator IEnumerable.GetEnumerator() {
			// The non-generic enumerator is a separate wrapping enumerator driven by the same Wrap
			// function.
			return new App.Caching.Responses.WrappingEnumerator(m_List.GetEnumerator(), Wrap);
		}

		public int Add(object value) {
			if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
			// Returns the position that the underlying list reports for the new item.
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

		object IList.this[int index] {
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

		public void CopyTo(Array array, int index) {
			var enumerator = m_List.GetEnumerator();
			// Same stop rule as the typed CopyTo, but items come straight from the underlying
			// list, so each one is wrapped here.
			while (enumerator.MoveNext() && index < array.Length)
				array.SetValue(WrapHelper(enumerator.Current), index++);
		}

		public void AddRange(AzureEntityPropertyList coll) {
			System.Collections.Generic.IEnumerator<AzureEntityProperty> __en = coll.GetEnumerator();
			try {
				while (__en.MoveNext()) {
					// Each item is cloned, so this list and coll do not share inner objects. On a
					// read-only target the first Add throws and nothing is added.
					Add((AzureEntityProperty)__en.Current.Clone());
				}
			} finally {
				// Runs even when Add throws, so the enumerator is still released.
				if (__en != null) __en.Dispose();
			}
		}

		public void Clear() {
			if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
			m_List.Clear();
		}

		public object Clone() {
			App.Caching.Responses.ItemList cloned_list = new App.Caching.Responses.ItemList();
			int n = Count;
			for (int i = 0;i < n;i++) {
				// Each element is cloned before it is unwrapped, which makes a deep copy. The new
				// list keeps this list's readOnly flag.
				cloned_list.Add(Unwrap(this[i].Clone()));
			}
			return new AzureEntityPropertyList(cloned_list, this.readOnly);
		}
	}
}
