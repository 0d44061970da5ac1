/*
 * Shows an untyped list of internal queue messages as a typed list of AzureMessage. Writes store
 * the unwrapped inner message, and reads wrap the stored object in a new AzureMessage, so the
 * stored list holds only inner objects. When the readOnly flag is set at construction, each member
 * that changes the list throws NotSupportedException, while reading and searching still work.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace nsoftware.InAzure {
	public sealed class AzureMessageList : ICollection, ICloneable, IList, IEnumerable<AzureMessage>, ICollection<AzureMessage>, IList<AzureMessage> {
		private IList m_List = null;
		private bool readOnly = false;

		/// <summary>
		/// The list is shared, not copied. Changes made through it elsewhere show up here, even
		/// when readOnly is set.
		/// </summary>
		internal AzureMessageList(IList list, bool readOnly) {
			m_List = list;
			this.readOnly = readOnly;
		}

		private static object Wrap(object o) {
			// Items that are already wrappers pass through unchanged, which CopyTo relies on after
			// the typed enumerator has wrapped them.
			if (o is AzureMessage)
				return o;
			return new AzureMessage((App.Caching.Responses.QueueMessage)o);
		}

		private static object Unwrap(object o) {
			// A value of any other type fails the cast with InvalidCastException.
			if (o is App.Caching.Responses.QueueMessage)
				return o;
			return ((AzureMessage)o).Unwrap();
		}

		private object WrapHelper(object o) {
            return o == null ? null : Wrap(o);
        }

        private object UnwrapHelper(object o) {
            return o == null ? null : Unwrap(o);
        }

		public void Add(AzureMessage value) {
			if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
			m_List.Add(UnwrapHelper(value));
		}

		public bool Contains(AzureMessage value) {
			// Searches compare inner messages, so any wrapper around a stored message is found.
			return m_List.Contains(UnwrapHelper(value));
		}

		public void CopyTo(AzureMessage[] array, int index) {
			var enumerator = GetEnumerator();
			// The loop ends when either the items or the array run out. Starting at index 2 of a
			// 4-slot array, at most two messages are copied.
			while (enumerator.MoveNext() && index < array.Length)
				array.SetValue(WrapHelper(enumerator.Current), index++);
		}

		public int Count {
			get { return m_List.Count; }
		}

		public System.Collections.Generic.IEnumerator<AzureMessage> GetEnumerator() {
			return new AzureMessageEnumerator(m_List.GetEnumerator(), Wrap);
		}

		public int IndexOf(AzureMessage value) {
			return m_List.IndexOf(UnwrapHelper(value));
		}

		public void Insert(int index, AzureMessage value) {
			if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
			m_List.Insert(index, UnwrapHelper(value));
		}

		public bool IsFixedSize {
			get { return m_List.IsFixedSize; }
		}

		/// <summary>
		/// Reports this view's flag, which can differ from the underlying list's IsReadOnly.
		/// </summary>
		public bool IsReadOnly {
			get { return readOnly; }
		}

		public bool IsSynchronized {
			get { return m_List.IsSynchronized; }
		}

		public bool Remove(AzureMessage value) {
			if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
			// Contains supplies the bool result that IList.Remove does not return. A missing
			// message yields false, and the list is left as it was.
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

		public AzureMessage this[int index] {
			get {
				// Reading an index wraps the stored message anew each time, so the results are
				// distinct instances over the same inner message.
				return (AzureMessage)WrapHelper(m_List[index]);
			}
			set {
				if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
				m_List[index] = UnwrapHelper(value);
			}
		}

		IEnumerator IEnumerable.GetEnumerator() {
			// The non-generic path uses a separate wrapping enumerator with the same Wrap
			// function.
			return new App.Caching.Responses.WrappingEnumerator(m_List.GetEnumerator(), Wrap);
		}

		public int Add(object value) {
			if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
			// Passes back the index that the underlying list assigns.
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
			// Items here come unwrapped from the underlying list, so each is wrapped before it is
			// stored, with the same bound on index as above.
			while (enumerator.MoveNext() && index < array.Length)
				array.SetValue(WrapHelper(enumerator.Current), index++);
		}

		public void AddRange(AzureMessageList coll) {
			System.Collections.Generic.IEnumerator<AzureMessage> __en = coll.GetEnumerator();
			try {
				while (__en.MoveNext()) {
					// Clones every message from coll before adding it, so the two lists hold
					// separate inner objects. A read-only target throws on the first Add.
					Add((AzureMessage)__en.Current.Clone());
				}
			} finally {
				// Releases the enumerator whether or not an Add failed.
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
				// Clones each message, then stores its inner object in a new list, giving a deep
				// copy with the same readOnly flag.
				cloned_list.Add(UnwrapHelper(this[i].Clone()));
			}
			return new AzureMessageList(cloned_list, this.readOnly);
		}
	}
}
