/*
 * Extends an S3-compatible client base with an append request, reading and writing of bucket or
 * object compliance settings, and rename of buckets, folders and objects. The constructor creates
 * three object lists and two compliance holders, then calls Reset; ExecuteBaseAsync calls Reset
 * again after the base run, so overwrite-on-rename goes back to true and both holders are cleared.
 * GetComplianceAsync fills one holder depending on which root element the response has.
 * UpdateComplianceAsync serialises one holder depending on whether the path is empty. The
 * overwrite flag set through ExecuteBaseRequestAsync controls the Overwrite header that
 * RenameAsync sends.
 */
using System;
using System.Threading.Tasks;

namespace CloudStorage {
internal sealed class WasabiImpl : S3CompatibleClientBase<WasabiBucketEntry, WasabiObjectEntry, WasabiPartEntry> {
  // constructor
  public WasabiImpl(object owner, object context) : base(owner, context, 3) {
    firstList = new ObjectList2();
    this.secondList = new ObjectList2();
    thirdList = new ObjectList2();
    bucketCompliance = new BucketComplianceSettings();
    objectCompliance = new ObjectComplianceSettings();
    events = null;
    // Events are raised only when the owner is an IWasabiEventSink; otherwise the event overrides do nothing.
    if (owner is IWasabiEventSink)
      events = (IWasabiEventSink)owner;

    // Reset calls Clear on both compliance holders, so it must run after they are created above.
    Reset();
  }

  // default state
  private void Reset() {
    // With the default of true, every object or folder rename sends an Overwrite: true header.
    overwriteOnRename = true;
    bucketCompliance.Clear();
    objectCompliance.Clear();
  }

  /// <summary>
  /// These factory overrides return a new entry on every call.
  /// </summary>
  protected internal override WasabiBucketEntry Gf() {
    return new WasabiBucketEntry();
  }

  protected internal override WasabiObjectEntry Gm() {
    return new WasabiObjectEntry();
  }

  protected internal override WasabiPartEntry GQ() {
    return new WasabiPartEntry();
  }

  /// <summary>
  /// This and the next two overrides return the same list instance each time, created once in the
  /// constructor.
  /// </summary>
  protected internal override ObjectList2 GX() {
    return firstList;
  }

  protected internal override ObjectList2 Gc() {
    return secondList;
  }

  protected internal override ObjectList2 Gt() {
    return thirdList;
  }

  // configuration options
  public BucketComplianceSettings GetBucketCompliance() {
    return bucketCompliance;
  }

  public void SetBucketCompliance(BucketComplianceSettings value) {
    // This replaces the holder that GetComplianceAsync fills, UpdateComplianceAsync reads and
    // Reset clears.
    bucketCompliance = value;
  }

  // configuration options
  public ObjectComplianceSettings GetObjectCompliance() {
    return objectCompliance;
  }

  public void SetObjectCompliance(ObjectComplianceSettings value) {
    objectCompliance = value;
  }

  // methods
  public override async Task ExecuteBaseAsync() {
    await base.ExecuteBaseAsync();

    // Resetting after the base run returns the overwrite flag and both compliance holders to their
    // defaults for the next run.
    Reset();
  }

  protected internal override async Task<string> ExecuteBaseRequestAsync(CommandRequest request) {
    if (request.Matches("OverwriteOnRename")) {
      // A query returns bool.ToString, so "True" or "False"; a set stores the parsed bool and
      // returns an empty string.
      if (request.IsQuery())
        return overwriteOnRename.ToString();

      overwriteOnRename = request.GetBool();
      return "";
    }

    if (request.Matches("EnableTransferAcceleration") || request.Matches("UseTransferAcceleration") ||
        request.Matches("StorageClass") || request.Matches("ProductToken") || request.Matches("UserToken") ||
        request.Matches("UseServerSideEncryption")) {
      // These names throw here and never reach the base handler.
      throw new ApiException(202, "Unknown config property name \"" + request.GetName() + "\".");
    }

    // Any other property name is handled by the base class.
    return await base.ExecuteBaseRequestAsync(request);
  }

  public async Task AppendObjectAsync(string path) {
    qa();

    TextBuffer2 url = new TextBuffer2();

    e(bucket.GetText(), path, url); // build api url
    AddHeader("append", "");

    await C(url.GetText(), 5, A); // request
  }

  public async Task GetComplianceAsync(string path) {
    qa();

    TextBuffer2 url = new TextBuffer2();

    e(bucket.GetText(), path, url); // build api url
    AddHeader("compliance", "");

    // The body is empty; the response is parsed below.
    await SendCommandAsync(url.GetText(), 1, ""); // request

    // parse xml and set state variable
    if (await b("/BucketComplianceConfiguration")) {
      // this is a bucket data object (bucket compliance)
      bucketCompliance.Clear();

      // Each element is optional: the holder was cleared first, so any element missing from the
      // response stays at its cleared value.
      if (await T("/BucketComplianceConfiguration/Status"))
        bucketCompliance.SetStatus(I());

      if (await T("/BucketComplianceConfiguration/LockTime"))
        bucketCompliance.SetLockTime(I());

      if (await T("/BucketComplianceConfiguration/IsLocked"))
        bucketCompliance.SetIsLocked(I());

      if (await T("/BucketComplianceConfiguration/RetentionDays"))
        bucketCompliance.SetRetentionDays(g());

      if (await T("/BucketComplianceConfiguration/ConditionalHold"))
        bucketCompliance.SetConditionalHold(I());

      if (await T("/BucketComplianceConfiguration/DeleteAfterRetention"))
        bucketCompliance.SetDeleteAfterRetention(I());
    }
    else if (await b("/ObjectComplianceConfiguration")) {
      // this is an object data object (object compliance)
      objectCompliance.Clear();

      if (await T("/ObjectComplianceConfiguration/RetentionTime"))
        objectCompliance.SetRetentionTime(I());

      if (await T("/ObjectComplianceConfiguration/ConditionalHold"))
        objectCompliance.SetConditionalHold(I());

      if (await T("/ObjectComplianceConfiguration/LegalHold"))
        objectCompliance.SetLegalHold(I());

      // SHA256 and the bucket IsLocked value are read here, but UpdateComplianceAsync never writes
      // them back.
      if (await T("/ObjectComplianceConfiguration/SHA256"))
        objectCompliance.SetSha256(I());
    }
  }

  /// <summary>
  /// The bucket comes from the parameter with an empty path, not from the bucket field, and no
  /// Overwrite header is added whatever the flag holds.
  /// </summary>
  public async Task RenameBucketAsync(string bucket, string newName) {
    TextBuffer2 url = new TextBuffer2();

    e(bucket, "", url); // build api url
    AddRequestHeader("Destination", newName);

    await SendCommandAsync(url.GetText(), 8, ""); // request
  }

  public async Task RenameFolderAsync(string path, string destination) {
    await RenameAsync(path, destination, true);
  }

  public async Task RenameObjectAsync(string path, string destination) {
    await RenameAsync(path, destination, false);
  }

  public async Task UpdateComplianceAsync(string path) {
    qa();

    TextBuffer2 url = new TextBuffer2();

    SimpleXmlWriter xml = new SimpleXmlWriter();

    e(bucket.GetText(), path, url); // build api url
    AddHeader("compliance", "");

    // generate xml from state
    xml.Start(false);

    // An empty path gives bucket-level settings: "" writes BucketComplianceConfiguration, while
    // "a/b.txt" writes ObjectComplianceConfiguration.
    if (GetLength(path) == 0) {
      // this is a bucket data object (bucket compliance)
      xml.Open("BucketComplianceConfiguration");
      xml.TextElement("Status", this.bucketCompliance.GetStatus());

      // The check runs right after Status is written, so a "disabled" status sends Status alone
      // inside the element.
      if (!xml.LastValueIs("disabled")) {
        xml.TextElement("LockTime", this.bucketCompliance.GetLockTime());

        // A negative value leaves RetentionDays out: -1 omits it, while 0 sends 0.
        if (this.bucketCompliance.GetRetentionDays() > -1)
          xml.NumberElement("RetentionDays", this.bucketCompliance.GetRetentionDays());

        xml.TextElement("ConditionalHold", this.bucketCompliance.GetConditionalHold());
        xml.TextElement("DeleteAfterRetention", this.bucketCompliance.GetDeleteAfterRetention());
      }

      xml.Close("BucketComplianceConfiguration");
    }
    else {
      // this is an object data object (object compliance)
      xml.Open("ObjectComplianceConfiguration");
      // The object case always writes all three elements, whatever their values.
      xml.TextElement("RetentionTime", this.objectCompliance.GetRetentionTime());
      xml.TextElement("ConditionalHold", objectCompliance.GetConditionalHold());
      xml.TextElement("LegalHold", objectCompliance.GetLegalHold());
      xml.Close("ObjectComplianceConfiguration");
    }

    await SendCommandAsync(url.GetText(), 5, xml.GetText()); // request
  }

  private async Task RenameAsync(string path, string destination, bool prefix) {
    qa();

    TextBuffer2 url = new TextBuffer2();

    e(bucket.GetText(), path, url); // build api url
    AddRequestHeader("Destination", destination);

    // When the flag is false, no Overwrite header is sent at all, rather than one set to false.
    if (overwriteOnRename)
      AddRequestHeader("Overwrite", "true");

    // Only RenameFolderAsync passes prefix as true, which adds the X-Wasabi-Prefix header.
    if (prefix)
      AddRequestHeader("X-Wasabi-Prefix", "true");

    await SendCommandAsync(url.GetText(), 8, ""); // request
  }

  // events
  public override void FireFragmentComplete(int fragment, int fragmentCount, bool[] cancel) {
    // events is set only when the owner implements IWasabiEventSink, so otherwise the notification
    // is dropped.
    if (events != null) {
      events.FireFragmentComplete(fragment, fragmentCount, cancel);
    }
  }

  /// <summary>
  /// This override passes the part details on as FirePartList when a sink is present.
  /// </summary>
  public override void k(int partNumber, string eTag, string lastModified, long size, string uploadId, string key, string storageClass) {
    if (events != null) {
      events.FirePartList(partNumber, eTag, lastModified, size, uploadId, key, storageClass);
    }
  }

  private ObjectList2 firstList, secondList, thirdList;

  // subscriptions
  private IWasabiEventSink events;

  // customizable state
  private BucketComplianceSettings bucketCompliance;
  private ObjectComplianceSettings objectCompliance;
}

}  // namespace
