/*
 * Wraps one certificate together with the store it came from. A store type, store bytes, password
 * and subject choose and open an ICertificateStore provider, and that provider then loads a
 * CertificateInfo entity. Loading happens either in one step through a constructor, or in order:
 * SetStoreType and SetStoreData, then SetStorePassword, which picks and opens the provider, then
 * SetSubject or SetCertificateBytes, which load the entity and lock the store settings. Most
 * getters forward to the entity or the provider and return empty defaults when either is missing.
 * Only the parameterless constructor leaves the object editable, so the attribute, key usage,
 * policy and issuer setters work only on a certificate being built.
 */
using System;
using App.Caching.Responses;

namespace App.Caching.Responses
{

	/// <summary>
	/// Implements IDescriptiveObject to name its store-related properties, and IDisposable so that
	/// the opened store provider can be closed.
	/// </summary>
	internal sealed class Certificate2 : DescriptiveObjectBase, IDescriptiveObject, IDisposable
	{
		/// <summary>
		/// Names the four settings that together say where the certificate came from, in the order
		/// store type, store, password, subject.
		/// </summary>
		string[] IDescriptiveObject.GetDescriptiveProps() 
		{
			string[] props = new String[4];
			props[0] = "StoreType";
			props[1] = "Store";
			props[2] = "StorePassword";
			props[3] = "Subject";
			return props;
		}
		bool IDescriptiveObject.GetShouldSerialize() 
		{
			return true;
		}

		/// <summary>
		/// Closes only the provider; the entity, cached attributes and fields stay set, and a
		/// second call calls Close on the same provider again.
		/// </summary>
		public void Dispose()
		{
			if (storeProvider != null) {
				storeProvider.Close();
			}
		}


		/// <summary>
		/// Shared body of the loading constructors: copies the inputs, chooses a provider by store
		/// type, opens it, loads the entity and sets loaded so later store setters throw. Branch
		/// order matters: types 11 and 12 take the bundle provider even when the alternate-store
		/// setting is on, and that setting wins over all other types. Example: type 9 with
		/// non-empty store bytes picks KeyFileStoreProvider and uses the store bytes as
		/// certificateData; type 5 with the alternate store off throws error 271.
		/// </summary>
		private void LoadCertificate(int storeType, byte[] store, string storePassword, string subject, byte[] certificateData) 
		{
			this.storeType = storeType;
			storeData = Base64Helper.Copy(store);
			this.storePassword = storePassword;
			this.subject = subject;
			this.certificateData = Base64Helper.Copy(certificateData);
			// accessPassword starts equal to the store password; it is what the friendly-name and
			// public-key lookups pass to the provider.
			accessPassword = storePassword;
			if (storeType == 11 || storeType == 12) {
				storeProvider = new BundleStoreProvider();
			} else if (ConfigurationProvider.UseAlternateStore) {
				storeProvider = new AlternateStoreProvider();
			} else if (storeType == 0 || storeType == 1) {
				storeProvider = new SystemStoreProvider();
			} else if (storeType >= 6) {
				storeProvider = new KeyFileStoreProvider();
				// For key-file types other than 6 and 8, non-empty store bytes are taken as the
				// certificate itself, replacing any certificateData passed in.
				if (store.Length > 0 && storeType != 6 && storeType != 8) {
					this.certificateData = Base64Helper.Copy(store);
				}
			} else if (storeType == 3 || storeType == 2) {
				storeProvider = new PfxStoreProvider();
			} else {
				throw new StorageException(271, "Store type not supported.");
			}
			// Open runs before Load, so the provider has the store before it is asked for the
			// subject or bytes.
			storeProvider.Open(storeType, store, storePassword);
			entity = storeProvider.Load(subject, this.certificateData);
			requestedSubject = subject;
			loaded = true;
		}

		/// <summary>
		/// Starts editable with an empty CertificateInfo, so setters such as SetIssuerName and
		/// SetAttribute have an entity to work on; the loading constructors chain here and then
		/// turn editing off.
		/// </summary>
		public Certificate2() 
		{
			editable = true;
			entity = new CertificateInfo();
		}

		/// <summary>
		/// Wraps an existing entity as read-only with no provider, so provider-backed getters such
		/// as HasPrivateKey and GetChain return their empty defaults.
		/// </summary>
		public Certificate2(CertificateInfo entity) 
		{
			this.entity = entity;
			editable = false;
		}

		/// <summary>
		/// editable is reset to false after this() set it to true, so a loaded certificate cannot
		/// have its attributes, policies or key usage changed.
		/// </summary>
		public Certificate2(int storeType, byte[] store, string storePassword, string subject, byte[] certificateData) : this() 
		{
			editable = false;
			this.LoadCertificate(storeType, store, storePassword, subject, certificateData);
		}

		public Certificate2(int storeType, byte[]  store, string storePassword, string subject) : this(storeType, store, storePassword, subject, Defaults.EmptyBytes) 
		{
		}

		/// <summary>
		/// String stores are turned into bytes with Base64Helper.GetBytes; the certificate bytes
		/// are empty, so the provider loads by subject alone.
		/// </summary>
		public Certificate2(int storeType, string store, string storePassword, string subject) : this(storeType, Base64Helper.GetBytes(store), storePassword, subject, Defaults.EmptyBytes) 
		{
		}

		/// <summary>
		/// Loads by certificate bytes with an empty subject.
		/// </summary>
		public Certificate2(int storeType, string store, string storePassword, byte[] certificateData) : this(storeType, Base64Helper.GetBytes(store), storePassword, Defaults.EmptyString, certificateData) 
		{
		}

		public Certificate2(int storeType, byte[] store, string storePassword, byte[] certificateData) : this(storeType, store, storePassword, Defaults.EmptyString, certificateData) 
		{
		}

		/// <summary>
		/// Shortcut for store type 9 with an empty password and subject "*"; GetSshPublicKey uses
		/// it to load a key from the decoded store secret.
		/// </summary>
		public Certificate2(byte[] store) : this(9, store, Defaults.EmptyString, "*", Defaults.EmptyBytes) 
		{
		}

		/// <summary>
		/// Same shortcut with store type 8, taking the store as a string.
		/// </summary>
		public Certificate2(string store) : this(8, Base64Helper.GetBytes(store), Defaults.EmptyString, "*", Defaults.EmptyBytes) 
		{
		}

		public ICertificateStore GetProvider() 
		{
			return storeProvider;
		}

		public byte[] GetStoreData() 
		{
			return storeData;
		}

		public string GetStorePassword() 
		{
			return storePassword;
		}

		public int GetStoreType() 
		{
			return storeType;
		}

		/// <summary>
		/// Like the other store setters, allowed only before SetSubject, SetCertificateBytes or a
		/// loading constructor has set loaded.
		/// </summary>
		public void SetStoreType(int value) 
		{
			if (loaded) {
				throw new StorageException(290, "This field cannot be set if a certificate is already loaded.");
			}
			storeType = value;
		}

		public void SetStoreData(byte[] store) 
		{
			if (loaded) {
				throw new StorageException(290, "This field cannot be set if a certificate is already loaded.");
			}
			storeData = Base64Helper.Copy(store);
		}

		/// <summary>
		/// Keeps a slice of the caller's buffer, made by CopyRange from offset for length bytes,
		/// instead of the array itself.
		/// </summary>
		public void SetStoreDataRange(byte[] buffer, int offset, int length) 
		{
			if (loaded) {
				throw new StorageException(290, "This field cannot be set if a certificate is already loaded.");
			}
			storeData = Base64Helper.CopyRange(buffer, offset, length);
		}

		/// <summary>
		/// Besides storing the password, picks and opens the provider from the store type and data
		/// already set, so SetStoreType and SetStoreData must come first. The selection matches
		/// LoadCertificate but reads storeData. It does not set loaded, so a repeat call replaces
		/// the provider.
		/// </summary>
		public void SetStorePassword(string password) 
		{
			if (loaded) {
				throw new StorageException(290, "This field cannot be set if a certificate is already loaded.");
			}
			storePassword = password;
			accessPassword = password;
			if (storeType == 11 || storeType == 12) {
				storeProvider = new BundleStoreProvider();
			} else if (ConfigurationProvider.UseAlternateStore) {
				storeProvider = new AlternateStoreProvider();
			} else if (storeType == 0 || storeType == 1) {
				storeProvider = new SystemStoreProvider();
			} else if (storeType >= 6) {
				storeProvider = new KeyFileStoreProvider();
				if (storeData.Length > 0 && storeType != 6 && storeType != 8) {
					certificateData = Base64Helper.Copy(storeData);
				}
			} else if (storeType == 3 || storeType == 2) {
				storeProvider = new PfxStoreProvider();
			} else {
				throw new StorageException(271, "Store type not supported.");
			}
			storeProvider.Open(storeType, storeData, password);
		}

		/// <summary>
		/// Needs SetStorePassword first, because it calls Load on storeProvider; the current
		/// certificateData is passed too and may hold store bytes copied by the key-file branch.
		/// </summary>
		public void SetSubject(string subject) 
		{
			if (loaded) {
				throw new StorageException(290, "This field cannot be set if a certificate is already loaded.");
			}
			this.subject = subject;
			entity = storeProvider.Load(subject, certificateData);
			loaded = true;
		}

		/// <summary>
		/// Loads from the caller's array while keeping a copy in certificateData, then locks the
		/// store settings.
		/// </summary>
		public void SetCertificateBytes(byte[] data) 
		{
			if (loaded) {
				throw new StorageException(290, "This field cannot be set if a certificate is already loaded.");
			}
			certificateData = Base64Helper.Copy(data);
			entity = storeProvider.Load(subject, data);
			loaded = true;
		}

		public void SetCertificateBytesRange(byte[] buffer, int offset, int length) 
		{
			if (loaded) {
				throw new StorageException(290, "This field cannot be set if a certificate is already loaded.");
			}
			certificateData = Base64Helper.CopyRange(buffer, offset, length);
			entity = storeProvider.Load(subject, certificateData);
			loaded = true;
		}

		/// <summary>
		/// Returns null, not an empty array, when no provider is set; a provider failure is
		/// rethrown as error 274 with the inner message appended.
		/// </summary>
		public Certificate2[] GetChain() 
		{
			if (storeProvider == null) {
				return null;
			}
			try {
				return storeProvider.GetChain(entity.GetHandle());
			} catch (Exception ex) {
				throw new StorageException(274, "Unable to retrieve certificate chain: " + StorageException.GetMessage(ex));
			}
		}
		/// <summary>
		/// KeyUsageBits and KeyUsageNames are parallel: index i pairs a single bit, from 128 down
		/// to 1, with its display name, so both must keep the same length and order.
		/// </summary>
		protected internal static int[] KeyUsageBits = (new int[]{128, 64, 32, 16, 8, 4, 2, 1});
		protected internal static string[] KeyUsageNames = (new string[]{"Digital Signatures", "Key Authentication", "Key Encryption", "Data Encryption", "Key Agreement", "Certificate Signing", "Key Signing", "Encryption Only"});
		public static string RsaAlgorithmName = "RSA_RSA";
		/// <summary>
		/// Filled lazily by GetEncoded, and may be replaced by store bytes in the key-file branch.
		/// </summary>
		private byte[] certificateData = Defaults.EmptyBytes;
		private byte[] storeData = Base64Helper.GetBytes("MY");
		private string accessPassword = Defaults.EmptyString;
		private string requestedSubject = Defaults.EmptyString;
		private string storePassword = "";
		private string subject = Defaults.EmptyString;
		/// <summary>
		/// -1 means the key algorithm has not been worked out yet; GetKeyAlgorithmCode caches its
		/// answer here.
		/// </summary>
		private int keyAlgorithmCode = -1;
		private int storeType = 0;
		private CertificateInfo entity = null;
		/// <summary>
		/// Attribute list fetched from the entity on first use, then edited in place by the
		/// attribute setters.
		/// </summary>
		private ItemList attributes = null;
		private ICertificateStore storeProvider = null;
		/// <summary>
		/// editable gates the attribute, issuer, policy and key usage setters, while loaded gates
		/// the store setters; the two flags are set independently.
		/// </summary>
		private bool editable = false;
		private bool loaded = false;
		public static string DsaAlgorithmName = "X957_DSA";
		/// <summary>
		/// Returns the stored certificate bytes if there are any. Otherwise it takes the entity's
		/// raw data and caches it, as is for store types 13 and 10, or wrapped as PEM with the
		/// CERTIFICATE label for other types. Empty raw data for other types leaves the cache
		/// empty.
		/// </summary>
		public byte[] GetEncoded() 
		{
			byte[] data = certificateData;
			if (data == null || data.Length == 0) {
				data = GetRawData();
				if (storeType == 13 || storeType == 10) {
					certificateData = data;
				} else if (data.Length > 0) {
					certificateData = Base64Helper.ToPem(data, "CERTIFICATE");
				}
			}
			return certificateData;
		}

		public byte[] GetRawData() 
		{
			if (entity == null) {
				return Defaults.EmptyBytes;
			}
			return entity.GetRawData();
		}

		/// <summary>
		/// Decodes the extended key usage extension and joins its entry names with commas, skipping
		/// null names; a missing extension gives an empty string.
		/// </summary>
		public string GetExtendedKeyUsage() 
		{
			string names = Defaults.EmptyString;
			byte[] value = this.FindAttributeValue(ExtensionOids.ExtendedKeyUsage);
			if (value != null && value.Length > 0) {
				ExtendedKeyUsageList list = new ExtendedKeyUsageList();
				list.Decode(value);
				for (int i = 0; i < list.Count(); i++) {
					ExtendedKeyUsageEntry entry = (ExtendedKeyUsageEntry) list.Get(i);
					if (entry.Name != null) {
						if (names.Length > 0) {
							names += ", ";
						}
						names += entry.Name;
					}
				}
			}
			return names;
		}

		/// <summary>
		/// Fills the attribute cache if needed and returns the value of the first attribute whose
		/// OID matches, or an empty array if none matches or there is no entity; oid must be
		/// non-null because Equals is called on it.
		/// </summary>
		public byte[] FindAttributeValue(string oid) 
		{
			byte[] value = Defaults.EmptyBytes;
			if (attributes == null) {
				GetAttributes();
			}
			if (attributes != null) {
				for (int i = 0; i < attributes.Count(); i++) {
					CertificateAttribute attribute = (CertificateAttribute) attributes.Get(i);
					if (oid.Equals(attribute.GetOid())) {
						value = attribute.GetValue();
						break;
					}
				}
			}
			return value;
		}

		/// <summary>
		/// Updates the first matching attribute in place with value as given, or appends a new one
		/// holding a copy of value. With no entity the list stays null and nothing happens.
		/// </summary>
		public void SetAttribute(string oid, byte[] value) 
		{
			if (!editable) {
				throw new StorageException(202, "This property may not be set when a certificate is loaded.");
			}
			if (attributes == null) {
				GetAttributes();
			}
			if (attributes != null) {
				for (int i = 0; i < attributes.Count(); i++) {
					CertificateAttribute attribute = (CertificateAttribute) attributes.Get(i);
					if (oid.Equals(attribute.GetOid())) {
						attribute.SetValue(value);
						return;
					}
				}
				attributes.Add((object) (new CertificateAttribute(oid, Base64Helper.Copy(value), false)));
			}
		}

		/// <summary>
		/// Asks the entity once and reuses the list afterwards, so edits made through the setters
		/// show up in later reads.
		/// </summary>
		public ItemList GetAttributes() 
		{
			if (attributes == null && entity != null) {
				attributes = entity.GetAttributes();
			}
			return attributes;
		}

		/// <summary>
		/// Decodes the certificate policies extension and joins its entry names with commas, or
		/// returns empty if the extension is absent.
		/// </summary>
		public string GetPolicyNames() 
		{
			byte[] value = FindAttributeValue(ExtensionOids.CertificatePolicies);
			if (value != null && value.Length > 0) {
				string names = Defaults.EmptyString;
				PolicyList list = new PolicyList();
				list.Decode(value);
				for (int i = 0; i < list.Count(); i++) {
					names += (names.Length > 0 ? ", " : Defaults.EmptyString) + ((PolicyEntry) list.Get(i)).Name;
				}
				return names;
			} else {
				return Defaults.EmptyString;
			}
		}

		/// <summary>
		/// Splits on commas and trims each name into a PolicyEntry; the encoded list replaces any
		/// existing policies attribute through SetAttribute.
		/// </summary>
		public void SetPolicies(string policies) 
		{
			if (!editable) {
				throw new StorageException(202, "This property may not be set when a certificate is loaded.");
			}
			PolicyList list = new PolicyList();
			string[] parts = Base64Helper.Split(policies, ",");
			for (int i = 0; i < parts.Length; i++) {
				string name = parts[i].Trim();
				PolicyEntry entry = new PolicyEntry();
				entry.Name = name;
				list.Add(entry);
			}
			SetAttribute(ExtensionOids.CertificatePolicies, list.Encode());
		}

		public string GetIssuer() 
		{
			if (entity == null) {
				return Defaults.EmptyString;
			}
			return entity.GetIssuer();
		}

		public string GetNotBeforeText() 
		{
			if (entity == null) {
				return Defaults.EmptyString;
			}
			return entity.GetNotBefore();
		}

		public string GetNotAfterText() 
		{
			if (entity == null) {
				return Defaults.EmptyString;
			}
			return entity.GetNotAfter();
		}

		/// <summary>
		/// Formats the current time to whole seconds and parses it with the same parser used for
		/// the entity's dates. Returns -1 before the start date, 1 after the end date and 0
		/// otherwise, so both bounds count as valid.
		/// </summary>
		public int CheckValidity() 
		{
			System.DateTime now = DateHelper.Parse(DateHelper.FormatNow("dd-MMM-yyyy HH:mm:ss"));
			System.DateTime notBefore = DateHelper.Parse(GetNotBeforeText());
			System.DateTime notAfter = DateHelper.Parse(GetNotAfterText());
			if (now.CompareTo(notBefore) < 0) {
				return -1;
			}
			if (now.CompareTo(notAfter) > 0) {
				return 1;
			}
			return 0;
		}

		/// <summary>
		/// Falls back to the stored subject text when there is no entity.
		/// </summary>
		public string GetSubjectName() 
		{
			if (entity == null) {
				return subject;
			}
			return entity.GetSubject();
		}

		public string GetSerialNumber() 
		{
			if (entity == null) {
				return "";
			}
			return entity.GetSerialNumber();
		}

		/// <summary>
		/// These provider-backed getters return empty defaults when no provider exists, as after
		/// the CertificateInfo constructor.
		/// </summary>
		public string GetKeyUsageDescription() 
		{
			if (storeProvider == null) {
				return "";
			}
			return storeProvider.GetKeyUsageDescription(entity.GetHandle());
		}

		public bool HasPrivateKey() 
		{
			if (storeProvider == null) {
				return false;
			}
			return storeProvider.HasPrivateKey(entity.GetHandle());
		}

		public string GetFriendlyName() 
		{
			if (storeProvider == null) {
				return "";
			}
			return storeProvider.GetFriendlyName(entity.GetHandle(), accessPassword);
		}

		/// <summary>
		/// The secret is looked up by subject and certificate bytes rather than by handle.
		/// </summary>
		public string GetStoreSecret() 
		{
			if (storeProvider == null) {
				return "";
			}
			return storeProvider.GetStoreSecret(subject, certificateData);
		}

		/// <summary>
		/// Asks the provider once; if it also answers -1, the code comes from the signature
		/// algorithm name: empty gives 0, RsaAlgorithmName gives 1, DsaAlgorithmName gives 2,
		/// anything else 255. The result is cached; without a provider 0 is returned and nothing is
		/// cached.
		/// </summary>
		public int GetKeyAlgorithmCode() 
		{
			if (storeProvider == null) {
				return 0;
			}
			if (keyAlgorithmCode == -1) {
				keyAlgorithmCode = storeProvider.GetKeyAlgorithmCode();
				if (keyAlgorithmCode == -1) {
					string algorithm = GetSignatureAlgorithm();
					if (algorithm == null || algorithm.Length == 0) {
						keyAlgorithmCode = 0;
					} else if (algorithm.Equals(RsaAlgorithmName)) {
						keyAlgorithmCode = 1;
					} else if (algorithm.Equals(DsaAlgorithmName)) {
						keyAlgorithmCode = 2;
					} else {
						keyAlgorithmCode = 255;
					}
				}
			}
			return keyAlgorithmCode;
		}

		public string GetSignatureAlgorithm() 
		{
			if (entity == null) {
				return Defaults.EmptyString;
			}
			return entity.GetSignatureAlgorithm();
		}

		/// <summary>
		/// Changes the issuer only on an editable certificate that has an entity; otherwise the
		/// call does nothing.
		/// </summary>
		public void SetIssuerName(string issuer) 
		{
			if (!editable) {
				throw new StorageException(202, "This property may not be set when a certificate is loaded.");
			}
			if (entity != null) {
				entity.SetIssuer(issuer);
			}
		}

		public int GetVersion() 
		{
			if (entity == null) {
				return 0;
			}
			return entity.GetVersion();
		}

		public string GetThumbprint() 
		{
			if (entity == null) {
				return Defaults.EmptyString;
			}
			return entity.GetThumbprint();
		}

		public string GetPublicKeyText() 
		{
			if (entity == null) {
				return Defaults.EmptyString;
			}
			return entity.GetPublicKeyText();
		}

		public string GetIssuerText() 
		{
			return entity.GetIssuerText();
		}

		public string GetKeyUsageBitsText() 
		{
			return entity.GetKeyUsageBitsText();
		}

		/// <summary>
		/// Walks the bits from 128 down to 1, appending the name of each set bit and clearing it;
		/// any bits left over are listed as Other Purposes in hex. Example: flags 0xA0 (128 and 32)
		/// gives "Digital Signatures, Key Encryption".
		/// </summary>
		public string GetKeyUsagePurposes() 
		{
			int flags = GetKeyUsageFlags();
			string purposes = Defaults.EmptyString;
			if (flags != 0) {
				for (int i = 0; i < Certificate2.KeyUsageBits.Length; i++) {
					if ((flags & Certificate2.KeyUsageBits[i]) == Certificate2.KeyUsageBits[i]) {
						if (purposes.Length > 0) {
							purposes += ", ";
						}
						purposes += KeyUsageNames[i];
					}
					flags &= ~Certificate2.KeyUsageBits[i];
				}
			}
			if (flags != 0) {
				if (purposes.Length > 0) {
					purposes += ", ";
				}
				purposes = purposes + "Other Purposes: " + Base64Helper.ToHex((long) flags, 4);
			}
			return purposes;
		}

		/// <summary>
		/// Matches each trimmed, comma-separated name to KeyUsageNames without regard to case and
		/// ORs in its bit; unknown names are ignored. Example: "key agreement, Certificate Signing"
		/// gives 8 | 4 = 12. No known names give 0, which removes the attribute.
		/// </summary>
		public void SetKeyUsageNames(string names) 
		{
			if (!editable) {
				throw new StorageException(202, "This property may not be set when a certificate is loaded.");
			}
			int flags = 0;
			string[] parts = Base64Helper.Split(names, ",");
			for (int i = 0; i < parts.Length; i++) {
				string name = parts[i].Trim();
				int j = 0;
				while (j < KeyUsageNames.Length) {
					if (Base64Helper.EqualsIgnoreCase(name, KeyUsageNames[j])) {
						flags |= Certificate2.KeyUsageBits[j];
					}
					j++;
				}
			}
			SetKeyUsageFlags(flags);
		}

		/// <summary>
		/// Decodes the key usage extension, turns all its bit bytes into an integer and keeps only
		/// the low eight bits.
		/// </summary>
		public int GetKeyUsageFlags() 
		{
			byte[] value = this.FindAttributeValue(ExtensionOids.KeyUsage);
			if (value == null || value.Length == 0) {
				return 0;
			}
			KeyUsageExtension extension = new KeyUsageExtension();
			extension.Decode(value);
			int flags = Base64Helper.ToInt(extension.Bits, 0, extension.Bits.Length);
			return flags & 0xff;
		}

		/// <summary>
		/// Positive flags are written as two bytes into a key usage extension and stored through
		/// SetAttribute; zero or negative flags remove the first key usage attribute instead.
		/// </summary>
		public void SetKeyUsageFlags(int flags) 
		{
			if (!editable) {
				throw new StorageException(202, "This property may not be set when a certificate is loaded.");
			}
			if (flags > 0) {
				KeyUsageExtension extension = new KeyUsageExtension();
				extension.Bits = Base64Helper.FromInt(flags, 2);
				SetAttribute(ExtensionOids.KeyUsage, extension.Encode());
			} else {
				if (attributes == null) {
					GetAttributes();
				}
				if (attributes != null) {
					for (int i = 0; i < attributes.Count(); i++) {
						CertificateAttribute attribute = (CertificateAttribute) attributes.Get(i);
						if (ExtensionOids.KeyUsage.Equals(attribute.GetOid())) {
							attributes.RemoveAt(i);
							break;
						}
					}
				}
			}
		}

		public string GetOid() 
		{
			if (entity == null) {
				return Defaults.EmptyString;
			}
			return entity.GetOid();
		}

		/// <summary>
		/// The public key is looked up by handle and access password, while the private key below
		/// is looked up by subject and certificate bytes.
		/// </summary>
		public IPublicKey GetPublicKey() 
		{
			if (storeProvider == null) {
				return null;
			}
			return storeProvider.GetPublicKey(entity.GetHandle(), accessPassword);
		}

		public IPrivateKey GetPrivateKey() 
		{
			if (storeProvider == null) {
				return null;
			}
			return storeProvider.GetPrivateKey(subject, certificateData);
		}

		public System.IntPtr GetHandlePointer() 
		{
			if (storeProvider == null) {
				return System.IntPtr.Zero;
			}
			return storeProvider.GetHandlePointer();
		}

		/// <summary>
		/// Builds an SSH-style key blob from the private key, falling back to a certificate loaded
		/// from the decoded store secret when none is found. RSA writes the name, exponent, then
		/// modulus; DSA writes the name, then P, Q, G and Y. The blob goes through two Base64Helper
		/// transforms and is written two characters at a time joined by colons. A StorageException,
		/// or a code other than 1 or 2, gives an empty string.
		/// </summary>
		public string GetSshPublicKey() 
		{
			string fingerprint = Defaults.EmptyString;
			try {
				BlobWriter writer = new BlobWriter();
				IPrivateKey key = GetPrivateKey();
				if (key == null && GetStoreSecret().Length > 0) {
					Certificate2 secretCertificate = new Certificate2(Base64Helper.Decode(GetStoreSecret()));
					key = secretCertificate.GetPrivateKey();
				}
				if (key != null) {
					if (GetKeyAlgorithmCode() == 1) {
						IRsaKey rsaKey = (IRsaKey) ((IPrivateKey) key);
						if (rsaKey == null && GetStoreSecret().Length > 0) {
							Certificate2 fallback = new Certificate2(Base64Helper.Decode(GetStoreSecret()));
							rsaKey = (IRsaKey) fallback.GetPrivateKey();
						}
						if (rsaKey != null) {
							writer.WriteString("ssh-rsa");
							writer.WriteMpint(rsaKey.GetExponent());
							writer.WriteMpint(rsaKey.GetModulus());
						}
					} else if (GetKeyAlgorithmCode() == 2) {
						IDsaKey dsaKey = (IDsaKey) ((IPrivateKey) key);
						if (dsaKey != null) {
							writer.WriteString("ssh-dss");
							writer.WriteMpint(dsaKey.GetParameters().GetP());
							writer.WriteMpint(dsaKey.GetParameters().GetQ());
							writer.WriteMpint(dsaKey.GetParameters().GetG());
							writer.WriteMpint(dsaKey.GetY());
						}
					}
				}
				if (writer.Length() > 0) {
					byte[] blob = writer.ToArray();
					byte[] hex = Base64Helper.Transform(8, Base64Helper.Transform(6, blob));
					for (int i = 0; i < hex.Length; ) {
						fingerprint += (char) hex[i++];
						fingerprint += (char) hex[i++];
						if (i < hex.Length) {
							fingerprint += ":";
						}
					}
				}
			} catch (StorageException) {
			}
			return fingerprint;
		}

		/// <summary>
		/// The copy is shallow: both objects share the provider, entity and attribute list, so
		/// disposing or editing one affects the other.
		/// </summary>
		public override object Clone()
		{
			return this.MemberwiseClone();
		}
	}
}
