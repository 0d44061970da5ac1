/*
 * Adapts an untyped enumerator to a typed AzureQueue enumerator. Each current item goes through a
 * wrap delegate supplied by the creator, and MoveNext and Reset are forwarded.
 */
using System;

namespace nsoftware.InAzure {
	public class AzureQueueEnumerator : System.Collections.Generic.IEnumerator<AzureQueue>, System.IDisposable, System.Collections.IEnumerator {
		private System.Collections.IEnumerator m_Enumerator = null;
		private App.Caching.Responses.WrapFunc Wrap;

		internal AzureQueueEnumerator(System.Collections.IEnumerator enumerator, App.Caching.Responses.WrapFunc wrap) {
			m_Enumerator = enumerator;
			Wrap = wrap;
		}

        protected object WrapHelper(object o) {
            // Nulls are returned as null without calling the delegate.
            return o == null ? null : Wrap(o);
        }

		public AzureQueue Current
		{
			// The delegate runs on each read, so repeated reads may give different wrapper
			// instances.
			get { return (AzureQueue)WrapHelper(m_Enumerator.Current); }
		}

		object System.Collections.IEnumerator.Current
		{
			get { return WrapHelper(m_Enumerator.Current); }
		}

		public bool MoveNext() {
			return m_Enumerator.MoveNext();
		}

		public void Reset() {
			m_Enumerator.Reset();
		}
		public void Dispose() {
			// Only drops the reference and does not dispose the inner enumerator. Later calls
			// throw NullReferenceException.
			m_Enumerator = null;
		}
	}
}
