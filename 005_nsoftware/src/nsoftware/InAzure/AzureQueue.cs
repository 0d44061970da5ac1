/*
 * Wraps an internal name/value entry as a queue descriptor, exposing the entry's name as Name and
 * its value as URL, both read-only. The getters forward to the inner entry and rethrow its storage
 * exception as InAzureException. Clone copies the inner entry, and Dispose releases it and drops
 * the reference.
 */
using System;
using System.ComponentModel;

using System.ComponentModel.Design.Serialization;

namespace nsoftware.InAzure {
	[TypeConverter(typeof(ExpandableObjectConverter))]
	public class AzureQueue : ICloneable, App.Caching.Responses.IDescriptiveObject, IDisposable {
		private App.Caching.Responses.NameValueEntry obj = null;

		internal App.Caching.Responses.NameValueEntry Unwrap() {
			return this.obj;
		}

		[DefaultValue("")]
		public string Name {
			get {
				try {
					return obj.GetName();
				} catch (App.Caching.Responses.StorageException e) {
					throw new InAzureException(e);
				}
			}
		}

		[DefaultValue("")]
		public string URL {
			get {
				try {
					// The URL is the value half of the entry, so a queue built with (name, URL)
					// stores the URL as that value.
					return obj.GetValue();
				} catch (App.Caching.Responses.StorageException e) {
					throw new InAzureException(e);
				}
			}
		}

		public AzureQueue() {
			obj = new App.Caching.Responses.NameValueEntry();
		}

		public AzureQueue(string name, string URL) {
			obj = new App.Caching.Responses.NameValueEntry(name, URL);
		}

		/// <summary>
		/// Shares the given entry without copying. Lists use this to wrap the items they store.
		/// </summary>
		internal AzureQueue(App.Caching.Responses.NameValueEntry obj) {
			this.obj = obj;
		}

		public void Dispose() {
			// After Dispose, obj is null and any getter or Clone throws NullReferenceException.
			if (!(obj == null) && (obj is IDisposable)) {
				((IDisposable)obj).Dispose();
			}
			obj = null;
		}

		public object Clone() {
			return new AzureQueue((App.Caching.Responses.NameValueEntry)obj.Clone());
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		public string[] GetDescriptiveProps() {
			// Gives an empty array when the inner entry lacks the interface, and
			// GetShouldSerialize then gives false.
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
