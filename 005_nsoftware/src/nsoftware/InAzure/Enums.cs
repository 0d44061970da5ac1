/*
 * Defines the public option enumerations for the Azure request, blob, queue and table components:
 * redirect policies, store and access kinds, certificate store sources, firewall and proxy
 * settings, block list kinds and entity property types.
 */
namespace nsoftware.InAzure {
	/// <summary>
	/// The four FollowRedirects enums share identical names and values, so casting one through int
	/// lands on its namesake in another.
	/// </summary>
	public enum AzurerequestFollowRedirects {
		frNever = 0,
		frAlways = 1,
		frSameScheme = 2
	}
	public enum AzurerequestStoreTypes {
		stBlobQueue = 0,
		stTable = 1
	}
	public enum BlobAccessPolicies {
		apFullPublic = 0,
		apBlobsOnly = 1,
		apPrivate = 2
	}
	public enum BlobFollowRedirects {
		frNever = 0,
		frAlways = 1,
		frSameScheme = 2
	}
	public enum CertStoreTypes {
		cstUser = 0,
		cstMachine = 1,
		cstPFXFile = 2,
		cstPFXBlob = 3,
		cstJKSFile = 4,
		cstJKSBlob = 5,
		cstPEMKeyFile = 6,
		cstPEMKeyBlob = 7,
		cstPublicKeyFile = 8,
		cstPublicKeyBlob = 9,
		cstSSHPublicKeyBlob = 10,
		cstP7BFile = 11,
		cstP7BBlob = 12,
		cstSSHPublicKeyFile = 13
	}
	public enum FirewallTypes {
		fwNone = 0,
		fwTunnel = 1,
		fwSOCKS4 = 2,
		fwSOCKS5 = 3
	}
	/// <summary>
	/// authNone is 3, not 0, so a default-initialized value of this type is authBasic.
	/// </summary>
	public enum ProxyAuthSchemes {
		authBasic = 0,
		authDigest = 1,
		authProprietary = 2,
		authNone = 3,
		authNtlm = 4,
		authNegotiate = 5
	}
	public enum ProxySSLTypes {
		psAutomatic = 0,
		psAlways = 1,
		psNever = 2,
		psTunnel = 3
	}
	public enum QueueFollowRedirects {
		frNever = 0,
		frAlways = 1,
		frSameScheme = 2
	}
	public enum TBlockTypes {
		btCommitted = 0,
		btUncommitted = 1,
		btLatest = 2
	}
	public enum TEntityTypes {
		etBinary = 0,
		etBoolean = 1,
		etDateTime = 2,
		etDouble = 3,
		etGuid = 4,
		etInt32 = 5,
		etInt64 = 6,
		etString = 7
	}
	public enum TableFollowRedirects {
		frNever = 0,
		frAlways = 1,
		frSameScheme = 2
	}
}
