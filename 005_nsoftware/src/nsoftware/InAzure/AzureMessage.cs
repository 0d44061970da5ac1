/*
 * Wraps an internal queue message object and exposes its id, times, pop receipt, dequeue count and
 * text as read-only properties. Each getter forwards to the inner object and rethrows its storage
 * exception as InAzureException. The public constructors build a new inner message, while the
 * internal constructor wraps a message that a list already holds.
 */
using System;
using System.ComponentModel;

using System.ComponentModel.Design.Serialization;

namespace nsoftware.InAzure {
	[TypeConverter(typeof(ExpandableObjectConverter))]
	public class AzureMessage : ICloneable, App.Caching.Responses.IDescriptiveObject, IDisposable {
		/// <summary>
		/// All properties read from this object. Dispose sets it to null, after which any property
		/// access or Clone throws NullReferenceException.
		/// </summary>
		private App.Caching.Responses.QueueMessage obj = null;

		/// <summary>
		/// Returns the inner object itself, which list code stores in place of the wrapper.
		/// </summary>
		internal App.Caching.Responses.QueueMessage Unwrap() {
			return this.obj;
		}

		[DefaultValue(0)]
		public int DequeueCount {
			get {
				try {
					// None of these properties has a setter, so the values are fixed by the
					// constructor or by code that holds the inner object.
					return obj.GetDequeueCount();
				} catch (App.Caching.Responses.StorageException e) {
					throw new InAzureException(e);
				}
			}
		}

		[DefaultValue("")]
		public string ExpirationTime {
			get {
				try {
					// Times are returned as strings in whatever form the inner object holds them,
					// with no parsing here.
					return obj.GetExpirationTime();
				} catch (App.Caching.Responses.StorageException e) {
					throw new InAzureException(e);
				}
			}
		}

		[DefaultValue("")]
		public string Id {
			get {
				try {
					return obj.GetMessageId();
				} catch (App.Caching.Responses.StorageException e) {
					throw new InAzureException(e);
				}
			}
		}

		[DefaultValue("")]
		public string InsertionTime {
			get {
				try {
					return obj.GetInsertionTime();
				} catch (App.Caching.Responses.StorageException e) {
					throw new InAzureException(e);
				}
			}
		}

		[DefaultValue("")]
		public string PopReceipt {
			get {
				try {
					return obj.GetPopReceipt();
				} catch (App.Caching.Responses.StorageException e) {
					throw new InAzureException(e);
				}
			}
		}

		[DefaultValue("")]
		public string Text {
			get {
				try {
					return obj.GetMessageText();
				} catch (App.Caching.Responses.StorageException e) {
					throw new InAzureException(e);
				}
			}
		}

		[DefaultValue("")]
		public string TimeNextVisible {
			get {
				try {
					return obj.GetTimeNextVisible();
				} catch (App.Caching.Responses.StorageException e) {
					throw new InAzureException(e);
				}
			}
		}

		public AzureMessage() {
			obj = new App.Caching.Responses.QueueMessage();
		}

		public AzureMessage(string id, string insertionTime, string expirationTime, string popReceipt, string timeNextVisible, int dequeueCount, string text) {
			// The arguments go to the inner message in the same order, and none of them is checked
			// here.
			obj = new App.Caching.Responses.QueueMessage(id, insertionTime, expirationTime, popReceipt, timeNextVisible, dequeueCount, text);
		}

		/// <summary>
		/// Keeps the given object without copying, so this wrapper and its source share state.
		/// </summary>
		internal AzureMessage(App.Caching.Responses.QueueMessage obj) {
			this.obj = obj;
		}

		public void Dispose() {
			// Disposal is passed on only when the inner type implements IDisposable.
			if (!(obj == null) && (obj is IDisposable)) {
				((IDisposable)obj).Dispose();
			}
			obj = null;
		}

		public object Clone() {
			// Clones the inner message, so the copy is independent of this instance.
			return new AzureMessage((App.Caching.Responses.QueueMessage)obj.Clone());
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		public string[] GetDescriptiveProps() {
			// Falls back to an empty array when the inner object lacks the interface, and
			// GetShouldSerialize below then falls back to false.
			if (obj is App.Caching.Responses.IDescriptiveObject) {
				return ((App.Caching.Responses.IDescriptiveObject)obj).GetDescriptiveProps();
			}
			return new string[] {  };
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		public bool GetShouldSerialize() {
			if (obj is App.Caching.Responses.IDescriptiveObject) {
				return ((App.Caching.Responses.IDescriptiveObject)obj).GetShouldSerialize();
			}
			return false;
		}
	}
}
