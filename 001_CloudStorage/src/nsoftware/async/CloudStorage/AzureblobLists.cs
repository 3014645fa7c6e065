/*
 * Public wrappers over the library's internal item objects. Each wrapper holds one item and maps
 * its properties onto that item's getters and setters. Each wrapper type has a Collection<T> that
 * exposes an ObjectList2 through ListView. A list builds a new wrapper around the stored item on
 * every read, and stores the wrapper's item field on every write. The readOnly flag given to each
 * list decides whether it can be changed.
 */
using System.Collections.ObjectModel;
using global::CloudStorage;

namespace nsoftware.async.CloudStorage {
	/// <summary>A stored access policy of a container (SetContainerACL / GetContainerACL).</summary>
	public class AzureAccessPolicy {
		/// <summary>
		/// Properties map to the item's slots: Id to second, Start to fourth, Expiry to first,
		/// Permission to third. The public constructor fills the same slots, so its arguments read
		/// back through the matching properties.
		/// </summary>
		internal readonly TextBundle item;
		internal AzureAccessPolicy(TextBundle item) { this.item = item; }
		public AzureAccessPolicy(string id, string start, string expiry, string permission) : this(new TextBundle()) {
			item.SetSecond(id);
			item.SetFourth(start);
			item.SetFirst(expiry);
			item.SetThird(permission);
		}
		public string Id { get { return item.GetSecond(); } set { item.SetSecond(value); } }
		public string Start { get { return item.GetFourth(); } set { item.SetFourth(value); } }
		public string Expiry { get { return item.GetFirst(); } set { item.SetFirst(value); } }
		public string Permission { get { return item.GetThird(); } set { item.SetThird(value); } }
	}

	public class AzureAccessPolicyList : Collection<AzureAccessPolicy> {
		internal AzureAccessPolicyList(ObjectList2 items, bool readOnly)
			: base(new ListView<AzureAccessPolicy>(items, readOnly, o => new AzureAccessPolicy((TextBundle)o), p => p.item)) { }
	}

	/// <summary>A blob of a listing or of GetBlob, with its properties.</summary>
	public class AzureBlob {
		internal readonly RequestContext item;
		internal AzureBlob(RequestContext item) { this.item = item; }
		/// <summary>
		/// Builds a blob over an empty RequestContext. Only the cache and content headers are
		/// settable; name, size, tag, dates and tier are read-only.
		/// </summary>
		public AzureBlob() : this(new RequestContext()) { }
		public string Name { get { return item.GetTag(); } }
		public string Snapshot { get { return item.GetPrefix(); } }
		public int BlobType { get { return item.GetLevel(); } }
		public long ContentLength { get { return item.GetTimestamp(); } }
		public string ETag { get { return item.GetNote(); } }
		public string LastModified { get { return item.GetAlias(); } }
		public string CreationTime { get { return item.GetSubject(); } }
		public string AccessTier { get { return item.C(); } }
		public string CacheControl { get { return item.GetCategory(); } set { item.SetCategory(value); } }
		public string ContentDisposition { get { return item.GetVersion(); } set { item.SetVersion(value); } }
		public string ContentEncoding { get { return item.GetSource(); } set { item.SetSource(value); } }
		public string ContentLanguage { get { return item.GetLocale(); } set { item.SetLocale(value); } }
		public string ContentMD5 { get { return item.GetToken(); } set { item.SetToken(value); } }
		public string ContentType { get { return item.GetCulture(); } set { item.SetCulture(value); } }
	}

	public class AzureBlobBlobList : Collection<AzureBlob> {
		internal AzureBlobBlobList(ObjectList2 items, bool readOnly)
			: base(new ListView<AzureBlob>(items, readOnly, o => new AzureBlob((RequestContext)o), b => b.item)) { }
	}

	/// <summary>A block of a block blob's block list: its id and type (0 committed, 1 uncommitted, 2 latest).</summary>
	public class AzureBlock {
		internal readonly ServiceFault item;
		internal AzureBlock(ServiceFault item) { this.item = item; }
		/// <summary>
		/// Stores id as the item's message and blockType as its code, the same pair that Id and
		/// BlockType read and write.
		/// </summary>
		public AzureBlock(string id, int blockType) : this(new ServiceFault()) {
			item.SetMessage(id);
			item.SetCode(blockType);
		}
		public string Id { get { return item.GetMessage(); } set { item.SetMessage(value); } }
		public int BlockType { get { return item.GetCode(); } set { item.SetCode(value); } }
	}

	public class AzureBlobBlockList : Collection<AzureBlock> {
		internal AzureBlobBlockList(ObjectList2 items, bool readOnly)
			: base(new ListView<AzureBlock>(items, readOnly, o => new AzureBlock((ServiceFault)o), b => b.item)) { }
	}

	/// <summary>A container of a ListContainers answer.</summary>
	public class AzureContainer {
		internal readonly ResponseDetails item;
		/// <summary>
		/// The only constructor is internal and every property is read-only, so user code gets
		/// containers only from a list the library fills.
		/// </summary>
		internal AzureContainer(ResponseDetails item) { this.item = item; }
		public string Name { get { return item.GetSummary(); } }
		public string ETag { get { return item.GetBody(); } }
		public string LastModified { get { return item.GetDetail(); } }
		public bool HasImmutabilityPolicy { get { return item.IsEnabled(); } }
		public bool HasLegalHold { get { return item.IsVisible(); } }
		public bool Locked { get { return item.IsLocked(); } }
		public bool InfiniteLease { get { return item.IsDirty(); } }
		public int LeaseState { get { return item.GetPriority(); } }
		/// <summary>0 none, 1 blob, 2 container.</summary>
		public int PublicAccess { get { return item.GetWeight(); } }
	}

	public class AzureBlobContainerList : Collection<AzureContainer> {
		internal AzureBlobContainerList(ObjectList2 items, bool readOnly)
			: base(new ListView<AzureContainer>(items, readOnly, o => new AzureContainer((ResponseDetails)o), c => c.item)) { }
	}

	/// <summary>A metadata name and value, sent with the calls that create or change a container or blob.</summary>
	public class AzureMetadata {
		internal readonly HeaderEntry item;
		internal AzureMetadata(HeaderEntry item) { this.item = item; }
		/// <summary>
		/// Creates a new HeaderEntry holding name and value. Name and Value then read and write
		/// that same entry.
		/// </summary>
		public AzureMetadata(string name, string value) : this(new HeaderEntry()) {
			item.SetName(name);
			item.SetValue(value);
		}
		public string Name { get { return item.GetName(); } set { item.SetName(value); } }
		public string Value { get { return item.GetValue(); } set { item.SetValue(value); } }
	}

	public class AzureMetadataList : Collection<AzureMetadata> {
		/// <summary>
		/// Each stored object is cast to HeaderEntry on read, and m.item is stored on write, as
		/// with the other lists here.
		/// </summary>
		internal AzureMetadataList(ObjectList2 items, bool readOnly)
			: base(new ListView<AzureMetadata>(items, readOnly, o => new AzureMetadata((HeaderEntry)o), m => m.item)) { }
	}
}
