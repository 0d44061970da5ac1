/*
 * Wraps an internal table entry and exposes its name, URL and last-modified value as read-only
 * strings. Each getter forwards to the inner entry and rethrows its storage exception as
 * InAzureException. Public constructors create a new entry, while the internal one wraps an
 * existing entry without copying it. Clone copies the entry, and Dispose releases it.
 */
using System;
using System.ComponentModel;

using System.ComponentModel.Design.Serialization;

namespace nsoftware.InAzure {
	[TypeConverter(typeof(ExpandableObjectConverter))]
	public class AzureTable : ICloneable, App.Caching.Responses.IDescriptiveObject, IDisposable {
		/// <summary>
		/// Every property reads from this entry. Dispose sets it to null, after which getters and
		/// Clone throw NullReferenceException.
		/// </summary>
		private App.Caching.Responses.TableEntry obj = null;

		internal App.Caching.Responses.TableEntry Unwrap() {
			return this.obj;
		}

		[DefaultValue("")]
		public string LastModified {
			get {
				try {
					// Returned as a string in the entry's own form, with no date parsing here.
					return obj.GetLastModified();
				} catch (App.Caching.Responses.StorageException e) {
					throw new InAzureException(e);
				}
			}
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
					return obj.GetUrl();
				} catch (App.Caching.Responses.StorageException e) {
					throw new InAzureException(e);
				}
			}
		}

		public AzureTable() {
			obj = new App.Caching.Responses.TableEntry();
		}

		public AzureTable(string name, string URL, string lastModified) {
			// The values go to the entry in the order name, URL, lastModified, and none of them is
			// checked here.
			obj = new App.Caching.Responses.TableEntry(name, URL, lastModified);
		}

		/// <summary>
		/// The wrapper shares the given entry, so changes to that entry show through these
		/// properties.
		/// </summary>
		internal AzureTable(App.Caching.Responses.TableEntry obj) {
			this.obj = obj;
		}

		public void Dispose() {
			// Disposal is passed on only when the entry's type implements IDisposable.
			if (!(obj == null) && (obj is IDisposable)) {
				((IDisposable)obj).Dispose();
			}
			obj = null;
		}

		public object Clone() {
			// Clones the entry, so the returned table is independent of this one.
			return new AzureTable((App.Caching.Responses.TableEntry)obj.Clone());
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		public string[] GetDescriptiveProps() {
			// Returns an empty array when the entry lacks the interface, and GetShouldSerialize
			// below then returns false.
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
