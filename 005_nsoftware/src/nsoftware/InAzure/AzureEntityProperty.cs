/*
 * Wraps an internal entity property object and exposes its name, type code and data through public
 * properties. Every accessor rethrows the internal storage exception as InAzureException. The data
 * can be read or written as raw bytes (ValueB), as text decoded with the inner object's charset
 * (Value), or as a slice of a caller's buffer (SetValue), and all three act on the same stored
 * bytes. Lists build instances around inner objects they already hold through the internal
 * constructor, and get those objects back with Unwrap.
 */
using System;
using System.ComponentModel;

using System.ComponentModel.Design.Serialization;

namespace nsoftware.InAzure {
	/// <summary>
	/// ExpandableObjectConverter lets a property grid expand an instance and show its properties.
	/// </summary>
	[TypeConverter(typeof(ExpandableObjectConverter))]
	public class AzureEntityProperty : ICloneable, App.Caching.Responses.IDescriptiveObject, IDisposable {
		/// <summary>
		/// Every member forwards to this object. Dispose sets it to null, after which any property
		/// access or Clone throws NullReferenceException.
		/// </summary>
		private App.Caching.Responses.EntityProperty obj = null;

		/// <summary>
		/// Hands out the inner object itself, so lists can store it in place of the wrapper.
		/// </summary>
		internal App.Caching.Responses.EntityProperty Unwrap() {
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
			set {
				try {
					obj.SetName(value);
				} catch (App.Caching.Responses.StorageException e) {
					throw new InAzureException(e);
				}
			}
		}

		[DefaultValue(TEntityTypes.etString)]
		public TEntityTypes Type {
			get {
				try {
					// The integer from the inner object is cast with no range check. A code that
					// matches no TEntityTypes member comes back as an unnamed enum value.
					return (TEntityTypes)(obj.GetValueType());
				} catch (App.Caching.Responses.StorageException e) {
					throw new InAzureException(e);
				}
			}
			set {
				try {
					obj.SetValueType((int)value);
				} catch (App.Caching.Responses.StorageException e) {
					throw new InAzureException(e);
				}
			}
		}

		public byte[] ValueB {
			get {
				try {
					return obj.GetData();
				} catch (App.Caching.Responses.StorageException e) {
					throw new InAzureException(e);
				}
			}
			set {
				try {
					// The caller's array is cloned first, so changing it after assignment does not
					// alter the stored data. Null is passed through as null.
					obj.SetData(value != null ? (byte[])value.Clone() : null);
				} catch (App.Caching.Responses.StorageException e) {
					throw new InAzureException(e);
				}
			}
		}

		public string Value {
			get {
				try {
					// Decoding uses the inner object's charset, and the setter encodes with the
					// same charset, so Value and ValueB read and write the same bytes.
					return App.Caching.Responses.TextCodec.Decode(obj.GetData(), obj.GetCharset());
				} catch (App.Caching.Responses.StorageException e) {
					throw new InAzureException(e);
				}
			}
			set {
				try {
					obj.SetData(App.Caching.Responses.TextCodec.Encode(value, obj.GetCharset()));
				} catch (App.Caching.Responses.StorageException e) {
					throw new InAzureException(e);
				}
			}
		}

		public AzureEntityProperty() {
			obj = new App.Caching.Responses.EntityProperty();
		}

		public AzureEntityProperty(string name, int type, string value) {
			obj = new App.Caching.Responses.EntityProperty(name, type, value);
		}

		public AzureEntityProperty(string name, int type, byte[] value) {
			// As in the ValueB setter, the array is cloned so the caller keeps no handle on the
			// stored bytes.
			obj = new App.Caching.Responses.EntityProperty(name, type, value != null ? (byte[])value.Clone() : null);
		}

		/// <summary>
		/// Keeps the given object without copying. List code uses this to wrap items it already
		/// stores, so this wrapper shares state with that list entry.
		/// </summary>
		internal AzureEntityProperty(App.Caching.Responses.EntityProperty obj) {
			this.obj = obj;
		}

		/// <summary>
		/// Replaces the value with a slice of the caller's buffer, for example offset 2 and length 3
		/// taking bytes 2 to 4.
		/// </summary>
		public void SetValue(byte[] value, int offset, int length) {
			try {
				obj.SetDataRange(value, offset, length);
			} catch (App.Caching.Responses.StorageException e) {
				throw new InAzureException(e);
			}
		}

		public void Dispose() {
			// Disposal is passed on only when the inner type implements IDisposable. The reference
			// is dropped either way.
			if (!(obj == null) && (obj is IDisposable)) {
				((IDisposable)obj).Dispose();
			}
			obj = null;
		}

		public object Clone() {
			// Clones the inner object, so the copy and the original no longer share data.
			return new AzureEntityProperty((App.Caching.Responses.EntityProperty)obj.Clone());
		}

		[EditorBrowsable(EditorBrowsableState.Never)]
		public string[] GetDescriptiveProps() {
			// Delegates when the inner object supports the interface. Otherwise it returns an
			// empty array, and GetShouldSerialize below returns false.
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
