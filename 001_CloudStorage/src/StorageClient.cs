/*
 * Holds the settings and helper conversions for a client of a cloud file API. Setters check the
 * range of numeric options, and getters expose text and byte buffers. Private helpers convert
 * between resource ids prefixed "f:" or "d:" and request URLs, and between integer codes and the
 * strings the API uses. The constructor attaches a host listener, a progress reporter and an OAuth
 * authorizer, then blocks on InitializeAsync. ReadEntriesMetadata walks the selected JSON entries
 * through ReadEntryMetadata, which stores an ItemFilter in metadataItems and fires
 * FireMetadataList for each one.
 */
using System;

namespace CloudStorage
{
    internal partial class StorageClient : ClientBase, IFileResource, ICertificateHolder, ICloudClient
    {
        // Constructors...
        public StorageClient(Object host, Object config)
            : base(host, config)
        {
            // The host is kept as listener only when it implements IFileResource; otherwise
            // listener stays null.
            if (host is IFileResource)
                listener = (IFileResource)host;
            oauthContext = new ProgressReporter(host, config);
            // The authorizer gets this client as its third argument and null as its first.
            tokenManager = new OAuthAuthorizer(null, config, this);
            tokenManager.g("https://app.box.com/api/oauth2/authorize", "https://api.box.com/oauth2/token", "");

            // InitializeAsync runs to completion here, so the constructor blocks until it
            // finishes, after the authorizer has been set up.
            AsyncHelper.RunSync(InitializeAsync());
        }

        public TransferState GetAccountInfo()
        {
            return accountInfo;
        }

        public override void SetUserAgent(string value)
        {
            // The value is kept locally before it goes to the base class, because GetUserAgent
            // reads it back from userAgentBuilder and not from the base.
            userAgentBuilder.Set(value);
            base.SetUserAgent(value);
        }

        public override string GetUserAgent()
        {
            return userAgentBuilder.GetText();
        }

        public Int32 GetCreateLinkAccess()
        {
            return createLinkAccess;
        }

        public void SetCreateLinkAccess(Int32 value)
        {
            // Only 0, 1 and 2 pass; for example 3 or -1 throws ApiException with code 202 and
            // leaves the old value.
            if (value < 0 || value > 2)
            {
                throw new ApiException(202, "CreateLinkAccess must be set to 0, 1, or 2.");
            }

            createLinkAccess = value;
        }

        public Int32 GetDownloadType()
        {
            return downloadType;
        }

        public void SetDownloadType(Int32 value)
        {
            if (value < 0 || value > 1)
                throw new ApiException(202, "DownloadType must be set to 0 or 1.");

            downloadType = value;
        }

        public Int32 GetMaxResults()
        {
            return maxResults;
        }

        public void SetMaxResults(Int32 value)
        {
            // -1 is the only value below 1 that passes: -1, 1 and 1000 are accepted, while 0, -2
            // and 1001 throw code 202.
            if ((value != -1 && value < 1) || value > 1000)
            {
                throw new ApiException(202, "Valid values for MaxResults are -1 or 1-1000 (inclusive).");
            }

            maxResults = value;
        }

        public Int32 GetMaxSearchResults()
        {
            return maxSearchResults;
        }

        public void SetMaxSearchResults(Int32 value)
        {
            // Same rule as MaxResults with a ceiling of 200: 200 passes and 201 throws.
            if ((value != -1 && value < 1) || value > 200)
            {
                throw new ApiException(202, "Valid values for MaxSearchResults are -1 or 1-200 (inclusive).");
            }

            maxSearchResults = value;
        }

        public ObjectList2 GetMetadataItems()
        {
            return metadataItems;
        }

        public ObjectList2 GetFolderItems()
        {
            return folderItems;
        }

        public byte[] GetThumbnailBytes()
        {
            return thumbnailBytes.GetBytes();
        }

        public void SetThumbnailBytes(byte[] value)
        {
            thumbnailBytes.Load(value);
        }

        public string GetFileName()
        {
            return fileName.GetText();
        }

        public void SetFileName(string value)
        {
            fileName.Set(value);
        }

        public ObjectList2 GetWebhooks()
        {
            return webhookList;
        }

        public String GetSessionEndpointsStatus()
        {
            return sessionEndpointsStatus.GetText();
        }

        public void SetSessionEndpointsStatus(string value)
        {
            sessionEndpointsStatus.Set(value);
        }

        public String GetDescription()
        {
            return description.GetText();
        }

        public void SetDescription(string value)
        {
            description.Set(value);
        }

        public Int32 GetThumbnailFormat()
        {
            return thumbnailFormat;
        }

        public void SetThumbnailFormat(Int32 value)
        {
            // AppendImageFormat turns 1 into "png" and 0 into "jpg".
            if (value < 0 || value > 1)
            {
                throw new ApiException(202, "ThumbnailFormat must be set to 0 or 1");
            }

            thumbnailFormat = value;
        }

        public Int32 GetThumbnailSize()
        {
            return thumbnailSize;
        }

        public void SetThumbnailSize(Int32 value)
        {
            // AppendImageSize turns these codes into pixel text, for example 0 gives "32" and 3
            // gives "128".
            if (value < 0 || value > 6)
            {
                throw new ApiException(202, "ThumbnailSize must be set to a value in the range 0-6 (inclusive).");
            }

            thumbnailSize = value;
        }

        public string GetFieldList()
        {
            return fieldList.GetText();
        }

        public void SetFieldList(string value)
        {
            fieldList.Set(value);
        }

        public OAuthConfig GetAuthToken()
        {
            return tokenManager.H();
        }

        /// <summary>
        /// Replaces the content of target with a collection URL picked by the id prefix, then adds
        /// "/", the id without its prefix, and the suffix. For example "f:123" with suffix
        /// "/content" ends in "/files/123/content". An id with neither prefix throws code 604
        /// before target is changed.
        /// </summary>
        private void AppendResourcePath(string suffix, string resourceId, TextBuffer2 target)
        {
            if (this.IsFileId(resourceId))
            {
                target.Set("https://api.box.com/2.0/files");
            }
            else if (this.IsFolderId(resourceId))
            {
                target.Set("https://api.box.com/2.0/folders");
            }
            else
            {
                throw new ApiException(604, "Invalid resource Id; missing resource type prefix (\"f:\" or \"d:\").");
            }

            target.Append('/');
            // StripResourcePrefix overwrites the shared ExtraBuffer, and its text is appended
            // right away.
            target.Append(this.StripResourcePrefix(resourceId));
            target.Append(suffix);
        }

        private void ValidateParameter(string parameterName, string value, bool allowFile, bool allowFolder, bool allowEmpty)
        {
            // The value passes if any allowed kind matches: empty text when allowEmpty is set, or
            // a file or folder id when that kind is allowed. For example "d:5" with only allowFile
            // set fails.
            bool valid = (allowEmpty && base.GetLength(value) == 0)
                    || (allowFile && this.IsFileId(value))
                    || (allowFolder && this.IsFolderId(value));
            if (valid)
                return;

            TextBuffer2 message = new TextBuffer2();
            message.Format("Invalid value \"%s\" provided for the '%s' parameter.", new object[] { value, parameterName });
            // The message names both the rejected value and the parameter, and the code is 604,
            // the same as for bad ids in AppendResourcePath.
            throw new ApiException(604, message.GetText());
        }

        /// <summary>
        /// Searches webhookList in order and returns the first webhook whose I() compares equal to
        /// id. An empty id returns null without searching, and no match also gives null.
        /// </summary>
        private FileRequestOptions FindWebhook(string id)
        {
            if (base.GetLength(id) == 0)
                return null;

            for (int i = 0; i < webhookList.Count; i++)
            {
                // Each element is cast, so an item in webhookList that is not a FileRequestOptions
                // throws InvalidCastException.
                FileRequestOptions webhook = (FileRequestOptions)webhookList[i];
                if (CompareNames(id, webhook.I()) == 0)
                    return webhook;
            }

            return null;
        }

        /// <summary>
        /// Maps "admin" to 2 and "coadmin" to 1; any other text, empty included, gives 0.
        /// </summary>
        private int GetAdminRole(string value)
        {
            if (CompareNames(value, "admin") == 0)
                return 2;
            if (CompareNames(value, "coadmin") == 0)
                return 1;
            return 0;
        }

        /// <summary>
        /// Maps the restriction names to 3, 2 and 1; any unrecognised value gives 0.
        /// </summary>
        private int GetDeleteRestriction(string value)
        {
            if (CompareNames(value, "cannot_delete_edit_upload") == 0)
                return 3;
            if (CompareNames(value, "cannot_delete_edit") == 0)
                return 2;
            if (CompareNames(value, "inactive") == 0)
                return 1;
            return 0;
        }

        /// <summary>
        /// The inverse of AppendCollaborationRole: "collaborators" gives 2 and "company" gives 1.
        /// "open" and anything else give 0, which AppendCollaborationRole writes back as "open".
        /// </summary>
        private int GetCollaborationRole(string value)
        {
            if (CompareNames(value, "collaborators") == 0)
                return 2;
            if (CompareNames(value, "company") == 0)
                return 1;
            return 0;
        }

        private void AppendCollaborationRole(int role, TextBuffer2 target)
        {
            switch (role)
            {
                case 1:
                    target.Set("company");
                    break;
                case 2:
                    target.Set("collaborators");
                    break;
                default:
                    target.Set("open");
                    break;
            }
        }

        /// <summary>
        /// Returns the metadata item at index only if the index is in range, the mode test passes
        /// and item.Matches accepts parent, scope and template. Mode 1 always passes, and a higher
        /// positive mode passes only with allowAnyMode. For example a mode-2 item with allowAnyMode
        /// false gives null.
        /// </summary>
        private ItemFilter FindMetadataItem(int index, string parent, string scope, string template, bool allowAnyMode)
        {
            if (index < 0 || index >= metadataItems.Count)
                return null;

            ItemFilter item = (ItemFilter)metadataItems[index];
            bool modeMatches = (allowAnyMode && item.GetMode() > 0) || item.GetMode() == 1;
            return (modeMatches && item.Matches(parent, scope, template)) ? item : null;
        }

        /// <summary>
        /// Writes the patch operation name for codes 1 to 6; any other code clears target, so the
        /// caller gets empty text rather than the previous content.
        /// </summary>
        private void AppendPatchOperation(int operation, TextBuffer2 target)
        {
            switch (operation)
            {
                case 1:
                    target.Set("add");
                    break;
                case 2:
                    target.Set("replace");
                    break;
                case 3:
                    target.Set("copy");
                    break;
                case 4:
                    target.Set("move");
                    break;
                case 5:
                    target.Set("remove");
                    break;
                case 6:
                    target.Set("test");
                    break;
                default:
                    target.Clear();
                    break;
            }
        }

        /// <summary>
        /// Parses three sync names into 3, 2 and 1; unknown text gives 0.
        /// </summary>
        private int GetSyncState(string value)
        {
            if (CompareNames(value, "partially_synced") == 0)
                return 3;
            if (CompareNames(value, "not_synced") == 0)
                return 2;
            if (CompareNames(value, "synced") == 0)
                return 1;
            return 0;
        }

        /// <summary>
        /// Writes names only for states 1 and 2; any other state, 0 and 3 included, leaves target
        /// empty.
        /// </summary>
        private void AppendSyncState(int state, TextBuffer2 target)
        {
            switch (state)
            {
                case 1:
                    target.Set("synced");
                    break;
                case 2:
                    target.Set("not_synced");
                    break;
                default:
                    target.Clear();
                    break;
            }
        }

        /// <summary>
        /// Any code other than 1, out-of-range values included, gives "jpg".
        /// </summary>
        private void AppendImageFormat(int format, TextBuffer2 target)
        {
            if (format == 1)
                target.Set("png");
            else
                target.Set("jpg");
        }

        /// <summary>
        /// Codes 1 to 6 map to increasing sizes; 0 and any out-of-range code fall back to "32".
        /// </summary>
        private void AppendImageSize(int size, TextBuffer2 target)
        {
            switch (size)
            {
                case 1:
                    target.Set("64");
                    break;
                case 2:
                    target.Set("94");
                    break;
                case 3:
                    target.Set("128");
                    break;
                case 4:
                    target.Set("160");
                    break;
                case 5:
                    target.Set("256");
                    break;
                case 6:
                    target.Set("320");
                    break;
                default:
                    target.Set("32");
                    break;
            }
        }

        private void AppendHashedContent(ByteBuffer2 source, string localPath, bool firstOption, bool secondOption, TextBuffer2 result)
        {
            // Passes through to ComputeFileHash with "sha1" and thumbnailBytes as the extra
            // buffer; both option flags are forwarded unchanged.
            ComputeFileHash("sha1", localPath, source, thumbnailBytes, firstOption, secondOption, result);
        }

        private bool IsFolderId(string id)
        {
            // The length must be above 2, so the id has text after the prefix: "d:" alone is not a
            // folder id, while "d:7" is.
            return base.GetLength(id) > 2 && CompareStart("d:", id, 2) == 0;
        }

        private bool IsFileId(string id)
        {
            return base.GetLength(id) > 2 && CompareStart("f:", id, 2) == 0;
        }

        /// <summary>
        /// "~" must be escaped before "/", or the "~1" written for a slash would become "~01". For
        /// example "a/b~c" becomes "a~1b~0c". The result comes from the shared ExtraBuffer.
        /// </summary>
        private string EscapeJsonPointer(string value)
        {
            ExtraBuffer.Set(value);
            ExtraBuffer.Replace("~", "~0");
            ExtraBuffer.Replace("/", "~1");
            return ExtraBuffer.GetText();
        }

        private string StripResourcePrefix(string id)
        {
            ExtraBuffer.Set(id);
            // Two characters are removed only when the second one is ':', so "f:12" becomes "12"
            // while "123" comes back unchanged.
            if (ExtraBuffer.CharAt(1) == ':')
                ExtraBuffer.RemoveStart(2);
            return ExtraBuffer.GetText();
        }

        /// <summary>
        /// Reads the upload session fields from the current JSON response. FragmentBufferSize must
        /// be set first because StartByte is derived from it: a part size of 8388608 with 3 parts
        /// processed gives a StartByte of 25165824.
        /// </summary>
        void ReadSessionInfo()
        {
            this.SelectPath("/json/session_endpoints/status");
            sessionEndpointsStatus.Set(base.GetResponseText());
            this.SelectPath("/json/session_expires_at");
            sessionExpiresAt.Set(base.GetResponseText());
            this.SelectPath("/json/part_size");
            FragmentBufferSize = GetResponseInt();
            this.SelectPath("/json/num_parts_processed");
            StartByte = FragmentBufferSize * base.GetResponseLong();
        }

        /// <summary>
        /// The inverse of StripResourcePrefix: "42" with isFile true gives "f:42". It overwrites
        /// the shared ExtraBuffer.
        /// </summary>
        private string BuildResourceId(string id, bool isFile)
        {
            ExtraBuffer.Set(isFile ? "f:" : "d:");
            ExtraBuffer.Append(id);
            return ExtraBuffer.GetText();
        }

        void ReadEntriesMetadata()
        {
            TextBuffer2 path = new TextBuffer2();
            this.SelectPath("/json/entries");
            int count = base.GetChildCount();

            // Entry indexes in the path are 1-based here, so the loop runs from 1 to count
            // inclusive. Each path is built in full because ReadEntryMetadata changes the
            // selection.
            for (int index = 1; index <= count; index++)
            {
                path.Format("/json/entries/[%d]", new object[] { index });
                ReadEntryMetadata(path.GetText());
            }
        }

        /// <summary>
        /// Reads the entry's $parent, $scope and $template once. Parent type names are rewritten
        /// into prefixed ids, for example "file_42" becomes "f:42" and "folder_7" becomes "d:7".
        /// Each child field not starting with "$" then becomes its own ItemFilter sharing those
        /// three values.
        /// </summary>
        void ReadEntryMetadata(string path)
        {
            TextBuffer2 parent = new TextBuffer2();
            TextBuffer2 scope = new TextBuffer2();
            TextBuffer2 template = new TextBuffer2();

            this.Q(path, "/$parent");
            parent.Set(base.GetResponseText());
            parent.Replace("file_", "f:");
            parent.Replace("folder_", "d:");

            this.Q(path, "/$scope");
            scope.Set(base.GetResponseText());

            this.Q(path, "/$template");
            template.Set(base.GetResponseText());

            // Re-selects the entry node before walking its children, because the field reads above
            // went through Q.
            this.SelectPath(path);
            for (JsonNode node = JsonDocument.GetNode().GetFirstChild(); null != node; node = node.GetNext())
            {
                if (CompareStart("$", node.GetName(), 1) != 0)
                {
                    ItemFilter item = new ItemFilter();
                    item.e(parent.GetText());
                    item.SetIncludePattern(scope.GetText());
                    item.SetExcludePattern(template.GetText());
                    item.K(node.GetName());
                    ApplyMetadataType(node, item);
                    metadataItems.Add(item);
                    // The listener event fires once per stored item, right after the item is added
                    // to metadataItems.
                    FireMetadataList(item.C(), item.p(), item.T(), item.GetIncludePattern(), item.GetExcludePattern(), item.K());
                }
            }
        }

        /// <summary>
        /// Handles the item by JSON node kind. Kinds 2 and 4 store the node value unchanged, and
        /// kind 3 also passes 1 to item.C. Kind 1 passes 2 to item.C and stores the non-empty child
        /// values joined by commas, so children "a", "" and "b" give "a,b". Kind 5 returns without
        /// setting a value, and any other kind throws code 600.
        /// </summary>
        void ApplyMetadataType(JsonNode node, ItemFilter item)
        {
            switch (node.GetKind())
            {
                case 2:
                case 4:
                    break;
                case 5:
                    return;
                case 3:
                    item.C(1);
                    break;
                case 1:
                    item.C(2);
                    TextBuffer2 values = new TextBuffer2();
                    for (JsonNode child = node.GetFirstChild(); null != child; child = child.GetNext())
                    {
                        if (base.GetLength(child.GetValue()) > 0)
                        {
                            // The comma is added only between values, so the result has no leading
                            // or trailing comma.
                            if (values.Length() > 0) values.Append(',');
                            values.Append(child.GetValue());
                        }
                    }
                    item.J(values.GetText());
                    return;
                default:
                    throw new ApiException(600, "Could not parse metadata item type.");
            }

            item.J(node.GetValue());
        }

        TextBuffer2 clientCreatedTime = new TextBuffer2();
        TextBuffer2 clientModifiedTime = new TextBuffer2();
        TextBuffer2 sessionExpiresAt = new TextBuffer2();
        TextBuffer2 versionId = new TextBuffer2();
        TextBuffer2 fieldList = new TextBuffer2();

        /// <summary>
        /// Stays null unless the constructor's host implements IFileResource.
        /// </summary>
        IFileResource listener = null;
        TextBuffer2 uploadTempFile = new TextBuffer2();

        TransferState accountInfo = new TransferState();
        /// <summary>
        /// Filled by ReadEntryMetadata and read by index in FindMetadataItem.
        /// </summary>
        ObjectList2 metadataItems = new ObjectList2();
        ObjectList2 folderItems = new ObjectList2();
        /// <summary>
        /// Holds FileRequestOptions objects that FindWebhook searches in order.
        /// </summary>
        ObjectList2 webhookList = new ObjectList2();
        TextBuffer2 userAgentBuilder = new TextBuffer2();
        TextBuffer2 createLinkExpiration = new TextBuffer2();
        TextBuffer2 createLinkPassword = new TextBuffer2();
        TextBuffer2 defaultAccountFields = new TextBuffer2();
        TextBuffer2 defaultResourceFields = new TextBuffer2();
        TextBuffer2 metadataUpdateOrder = new TextBuffer2();
        /// <summary>
        /// Also passed to ComputeFileHash by AppendHashedContent, as well as read and written
        /// through the thumbnail accessors.
        /// </summary>
        ByteBuffer2 thumbnailBytes = new ByteBuffer2();
        TextBuffer2 fileName = new TextBuffer2();
        TextBuffer2 sessionEndpointsStatus = new TextBuffer2();
        TextBuffer2 retryAfter = new TextBuffer2();
        TextBuffer2 description = new TextBuffer2();

        /// <summary>
        /// Kept in the range 0 to 2 by SetCreateLinkAccess.
        /// </summary>
        int createLinkAccess;
        bool createLinkAllowDownloads;
        int downloadType;
        bool hashSimpleUploads;
        /// <summary>
        /// Kept at -1 or 1 to 1000 by SetMaxResults; maxSearchResults below is kept at -1 or 1 to
        /// 200.
        /// </summary>
        int maxResults;
        int maxSearchResults;
        /// <summary>
        /// Format and size codes are kept at 0 to 1 and 0 to 6 by their setters, ready for
        /// AppendImageFormat and AppendImageSize.
        /// </summary>
        int thumbnailFormat;
        int thumbnailSize;
        ProgressReporter oauthContext;
        OAuthAuthorizer tokenManager;
        bool isAuthorized;
        /// <summary>The request goes without the client's query items (folderItems).</summary>
        bool skipQueryParameters;
        int pendingCount;
        bool isDisposed;
    }
}
