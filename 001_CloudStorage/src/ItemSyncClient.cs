/*
 * Keeps the request and response state for a cloud file-sharing client in fields: items, links,
 * permissions, users, upload progress, search paging and message text. The constructor creates
 * each buffer and list, keeps the first argument as a listener when it implements IItemOperations,
 * builds an OAuth helper, and then calls ResetState so that every field starts at its default.
 * Getters and setters expose the fields. The private helpers look up ids in the item and link
 * lists, map response strings to numeric codes, and clear the buffers tied to a status number.
 */
using CloudStorage;

namespace CloudStorage
{
	internal partial class ItemSyncClient : ClientBase, IItemOperations, ICertificateHolder, ICloudClient
	{
		/// <summary>
		/// SetCreateLinkOptions replaces this whole object, and ResetState clears only the instance
		/// held at that moment.
		/// </summary>
		private LinkOptionsData createLinkOptions;
		private PermissionOptionsData createPermissionOptions;
		private bool notifyOnPermission;
		private bool deletePermanently;
		private bool deleteUserCompletely;
		/// <summary>
		/// GetQueryParams returns this list. ResetState never clears it, so its entries persist
		/// across resets.
		/// </summary>
		private ObjectList2 extraParams;
		private ObjectList2 shareItems;
		private ObjectList2 shareLinks;
		private ObjectList2 permissionList;
		private ObjectList2 users;
		/// <summary>
		/// ResetState zeroes this, and so does status 28 in ResetBuffersForStatus.
		/// </summary>
		private long totalBytes;
		/// <summary>
		/// ResetState sets this to true, unlike the other flags it resets, which it sets to false.
		/// </summary>
		private bool forceSync;
		private bool uploadFinished;
		private int chunkIndex;
		private int uploadedParts;
		private bool includeDeleted;
		private bool includeExpiredLinks;
		private bool recursive;
		private int searchSkip;
		/// <summary>
		/// -1 means no page size is set. SetSearchPageSize accepts only -1 or a value of 1 or more.
		/// </summary>
		private int maxResults;
		private long fileSize;
		private OAuthAuthorizer oauthHelper;
		private TextBuffer2 permissionMessage;
		private ByteBuffer2 bodyBuffer;
		private TextBuffer2 userListType;
		private TextBuffer2 resumeUrl;
		private TextBuffer2 subdomain;
		private ByteBuffer2 shareBody;
		private ByteBuffer2 chunkData;
		private TextBuffer2 authorizationText;
		private TextBuffer2 fallbackItemId;
		private TextBuffer2 userFirstName;
		private TextBuffer2 emailAddress;
		private TextBuffer2 subject;
		private TextBuffer2 messageBody;
		private TextBuffer2 userCompany;
		private TextBuffer2 itemId;
		private TextBuffer2 folderId;
		private TextBuffer2 userLastName;
		private TextBuffer2 linkId;
		private TextBuffer2 newLinkUri;
		private TextBuffer2 userId;
		private TextBuffer2 responseId;
		private TextBuffer2 encryptedCopyPath;
		private TextBuffer2 fileName;
		private TextBuffer2 chunkHash;
		private TextBuffer2 fileHash;
		private TextBuffer2 customMethod;
		private TextBuffer2 itemPath;
		private TextBuffer2 searchQuery;
		private TextBuffer2 customPath;
		private TextBuffer2 newFolderName;
		private StringList2 itemIds;
		private StringList2 emails;
		private ContactFieldSink requestOptions;
		/// <summary>
		/// Stays null unless the first constructor argument implements IItemOperations.
		/// </summary>
		private IItemOperations eventListener;
		/// <summary>
		/// Both arguments go to the base class. ab is also passed to the OAuth helper, and aa may
		/// double as the listener.
		/// </summary>
		public ItemSyncClient(object aa, object ab)
			: base(aa, ab)
		{
			createLinkOptions = new LinkOptionsData();
			createPermissionOptions = new PermissionOptionsData();
			extraParams = new ObjectList2();
			shareItems = new ObjectList2();
			shareLinks = new ObjectList2();
			permissionList = new ObjectList2();
			users = new ObjectList2();
			permissionMessage = new TextBuffer2();
			bodyBuffer = new ByteBuffer2();
			userListType = new TextBuffer2();
			resumeUrl = new TextBuffer2();
			subdomain = new TextBuffer2();
			shareBody = new ByteBuffer2();
			chunkData = new ByteBuffer2();
			authorizationText = new TextBuffer2();
			fallbackItemId = new TextBuffer2();
			userFirstName = new TextBuffer2();
			emailAddress = new TextBuffer2();
			subject = new TextBuffer2();
			messageBody = new TextBuffer2();
			userCompany = new TextBuffer2();
			itemId = new TextBuffer2();
			folderId = new TextBuffer2();
			userLastName = new TextBuffer2();
			linkId = new TextBuffer2();
			newLinkUri = new TextBuffer2();
			userId = new TextBuffer2();
			responseId = new TextBuffer2();
			encryptedCopyPath = new TextBuffer2();
			fileName = new TextBuffer2();
			chunkHash = new TextBuffer2();
			fileHash = new TextBuffer2();
			customMethod = new TextBuffer2();
			itemPath = new TextBuffer2();
			searchQuery = new TextBuffer2();
			customPath = new TextBuffer2();
			newFolderName = new TextBuffer2();
			itemIds = new StringList2();
			emails = new StringList2();
			requestOptions = new ContactFieldSink();
			eventListener = null;
			if (aa is IItemOperations)
			{
				eventListener = (IItemOperations)aa;
			}
			// The helper takes this client as its third argument, so it must be built before
			// ResetState, which calls it again.
			oauthHelper = new OAuthAuthorizer(null, ab, this);
			oauthHelper.g("https://secure.sharefile.com/oauth/authorize", "", "");
			// Runs last because it calls Clear or Reset on every buffer and list created above,
			// except extraParams, which it leaves untouched.
			ResetState();
		}
		/// <summary>
		/// Puts the listed flags and counters back to their defaults, sets a redirect limit of 1
		/// and a JSON content type, and empties the text buffers, byte buffers and lists.
		/// extraParams keeps its contents.
		/// </summary>
		private void ResetState()
		{
			notifyOnPermission = false;
			deletePermanently = false;
			deleteUserCompletely = false;
			totalBytes = 0L;
			this.forceSync = true;
			uploadFinished = false;
			chunkIndex = 0;
			this.includeDeleted = false;
			includeExpiredLinks = false;
			recursive = false;
			searchSkip = 0;
			maxResults = -1;
			fileSize = 0L;
			SetRedirectLimit(1);
			this.SetRequestContentType("application/json");
			createLinkOptions.Clear();
			permissionMessage.Clear();
			createPermissionOptions.Clear();
			requestOptions.Clear();
			subdomain.Clear();
			shareItems.Clear();
			shareLinks.Clear();
			userListType.Clear();
			permissionList.Clear();
			resumeUrl.Clear();
			users.Clear();
			userFirstName.Clear();
			emailAddress.Clear();
			subject.Clear();
			this.messageBody.Clear();
			userCompany.Clear();
			itemId.Clear();
			folderId.Clear();
			userLastName.Clear();
			linkId.Clear();
			newLinkUri.Clear();
			userId.Clear();
			responseId.Clear();
			fallbackItemId.Clear();
			encryptedCopyPath.Clear();
			fileName.Clear();
			shareBody.Reset();
			bodyBuffer.Reset();
			chunkData.Reset();
			chunkHash.Clear();
			this.fileHash.Clear();
			this.customMethod.Clear();
			itemPath.Clear();
			searchQuery.Clear();
			customPath.Clear();
			newFolderName.Clear();
			authorizationText.Clear();
			oauthHelper.g("https://secure.sharefile.com/oauth/authorize", "", "");
			itemIds.Clear();
			emails.Clear();
		}
		public LinkOptionsData GetCreateLinkOptions()
		{
			return createLinkOptions;
		}
		public void SetCreateLinkOptions(LinkOptionsData aa)
		{
			createLinkOptions = aa;
		}
		public PermissionOptionsData GetCreatePermissionOptions()
		{
			return createPermissionOptions;
		}
		public void SetCreatePermissionOptions(PermissionOptionsData aa)
		{
			createPermissionOptions = aa;
		}
		public string GetAccountSubdomain()
		{
			return subdomain.GetText();
		}
		/// <summary>
		/// EnsureSubdomainSet checks this value and reports that it must be specified before the
		/// operation.
		/// </summary>
		public void SetAccountSubdomain(string aa)
		{
			subdomain.Set(aa);
		}
		public void SetAuthorizationText(string aa)
		{
			// SetAuthorizationValue receives the buffer after T() has run, not the raw argument. GetAuthorizationText returns
			// that same processed value.
			authorizationText.Set(aa);
			authorizationText.UrlDecode();
			SetAuthorizationValue(authorizationText.GetText());
		}
		public string GetAuthorizationText()
		{
			return authorizationText.GetText();
		}
		/// <summary>
		/// Returns the live list, not a copy, and FindShareItem scans this same instance, so a
		/// caller's edits change the id lookups.
		/// </summary>
		public ObjectList2 GetItems()
		{
			return shareItems;
		}
		/// <summary>
		/// Also the live list, scanned by FindShareLink.
		/// </summary>
		public ObjectList2 GetLinks()
		{
			return shareLinks;
		}
		public ObjectList2 GetPermissions()
		{
			return permissionList;
		}
		public ObjectList2 GetUsers()
		{
			return users;
		}
		public ObjectList2 GetQueryParams()
		{
			return extraParams;
		}
		public string GetResumeUrl()
		{
			// The value is held in resumeUrl, which status 7 and ResetState both clear.
			return resumeUrl.GetText();
		}
		public void SetResumeUrl(string aa)
		{
			resumeUrl.Set(aa);
		}
		public int GetSearchSkip()
		{
			return searchSkip;
		}
		public void SetSearchSkip(int aa)
		{
			searchSkip = aa;
		}
		public int GetSearchPageSize()
		{
			return maxResults;
		}
		public void SetSearchPageSize(int aa)
		{
			// Only -1 or a positive count passes. For example, 0 or -5 throws code 202, while 1 or
			// 50 is stored.
			if (aa != -1 && aa < 1)
				throw new ApiException(202, "Invalid values.");
			maxResults = aa;
		}
		/// <summary>
		/// bodyBuffer is loaded by SetItemData, emptied by status 9 and ResetState, and passed to
		/// the call in ComputeMd5.
		/// </summary>
		public byte[] GetItemData()
		{
			return bodyBuffer.GetBytes();
		}
		public void SetItemData(byte[] aa)
		{
			bodyBuffer.Load(aa);
		}
		public OAuthConfig GetOAuth()
		{
			return oauthHelper.H();
		}
		/// <summary>
		/// Returns quietly only when ab is 4 and the id is in shareItems, or when ab is 12 and the
		/// id is in shareLinks. Any other ab, an id that isn't found, or an empty id throws code
		/// 202 with the id quoted. For example, ab 4 with an id that is only in shareLinks still
		/// throws.
		/// </summary>
		private void ValidateItemId(string aa, int ab)
		{
			switch (ab)
			{
			case 4:
				if (FindShareItem(aa) != null)
				{
					return;
				}
				break;
			case 12:
				if (FindShareLink(aa) != null)
				{
					return;
				}
				break;
			}
			TextBuffer2 ad = new TextBuffer2();
			ad.Format("Can't find id: \"%s\" in the list.", new object[]
			{
				aa
			});
			throw new ApiException(202, ad.GetText());
		}
		/// <summary>
		/// Scans shareItems in order and compares ids with CompareNames, so if ids repeat, the
		/// first match wins. An empty id returns null at once, which ValidateItemId treats as not
		/// found.
		/// </summary>
		private ItemDetailWriter FindShareItem(string aa)
		{
			if (GetLength(aa) == 0)
			{
				return null;
			}
			for (int ad = 0; ad < shareItems.Count; ad++)
			{
				// Every entry must be an ItemDetailWriter, or this cast throws
				// InvalidCastException.
				ItemDetailWriter af = (ItemDetailWriter)shareItems[ad];
				if (base.CompareNames(aa, af.GetId()) == 0)
				{
					return af;
				}
			}
			return null;
		}
		/// <summary>
		/// Same scan as FindShareItem, but over shareLinks, whose entries must be LinkOptionsData.
		/// </summary>
		private LinkOptionsData FindShareLink(string aa)
		{
			if (GetLength(aa) == 0)
			{
				return null;
			}
			for (int ad = 0; ad < shareLinks.Count; ad++)
			{
				LinkOptionsData af = (LinkOptionsData)shareLinks[ad];
				if (base.CompareNames(aa, af.GetId()) == 0)
				{
					return af;
				}
			}
			return null;
		}
		private void EnsureSubdomainSet()
		{
			jy(subdomain.GetText(), "AccountSubdomain must be specified before performing this operation.");
		}
		private void ComputeMd5(ByteBuffer2 aa, string ab, TextBuffer2 ad)
		{
			K("md5", ab, aa, bodyBuffer, false, false, ad);
		}
		/// <summary>
		/// Clears the state tied to a status code. Codes 1, 2, 8 and 16 clear responseId; 7 clears
		/// fallbackItemId and resumeUrl; 9 empties bodyBuffer; 10, 29, 30 and 31 clear newLinkUri;
		/// 28 zeroes totalBytes. Any other code changes nothing.
		/// </summary>
		private void ResetBuffersForStatus(int aa)
		{
			switch (aa)
			{
			case 1:
			case 2:
			case 8:
			case 16:
				responseId.Clear();
				return;
			case 7:
				fallbackItemId.Clear();
				resumeUrl.Clear();
				return;
			case 9:
				bodyBuffer.Reset();
				return;
			case 10:
			case 29:
			case 30:
			case 31:
				newLinkUri.Clear();
				return;
			case 28:
				totalBytes = 0L;
				break;
			default:
				break;
			}
		}
		/// <summary>
		/// Accepts either the namespace-qualified model name or the short lowercase name, and maps
		/// them to 0 file, 1 folder, 2 link, 3 note and 4 symbolic link. An unknown name also
		/// returns 0, so it reads the same as a file.
		/// </summary>
		private int ParseItemType(string aa)
		{
			if (base.CompareNames(aa, "ShareFile.Api.Models.File") == 0 || base.CompareNames(aa, "file") == 0)
			{
				return 0;
			}
			if (base.CompareNames(aa, "ShareFile.Api.Models.Folder") == 0 || base.CompareNames(aa, "folder") == 0)
			{
				return 1;
			}
			if (base.CompareNames(aa, "ShareFile.Api.Models.Link") == 0 || base.CompareNames(aa, "link") == 0)
			{
				return 2;
			}
			if (base.CompareNames(aa, "ShareFile.Api.Models.Note") == 0 || base.CompareNames(aa, "note") == 0)
			{
				return 3;
			}
			if (base.CompareNames(aa, "ShareFile.Api.Models.SymbolicLink") == 0 || base.CompareNames(aa, "symboliclink") == 0)
			{
				return 4;
			}
			return 0;
		}
		/// <summary>
		/// "Send" gives 0 and "Request" gives 1. Any other text also gives 0, the same as Send.
		/// </summary>
		private int ParseRequestType(string aa)
		{
			if (base.CompareNames(aa, "Send") == 0)
			{
				return 0;
			}
			if (base.CompareNames(aa, "Request") == 0)
			{
				return 1;
			}
			return 0;
		}
		/// <summary>
		/// The four levels map to 0 through 3, from Anonymous to RequireLoginEmployeesOnly. Unknown
		/// text returns 0, the same as Anonymous.
		/// </summary>
		private int ParseAccessLevel(string aa)
		{
			if (base.CompareNames(aa, "Anonymous") == 0)
			{
				return 0;
			}
			if (base.CompareNames(aa, "RequireUserInfo") == 0)
			{
				return 1;
			}
			if (base.CompareNames(aa, "RequireLoginEmployeesAndClients") == 0)
			{
				return 2;
			}
			if (base.CompareNames(aa, "RequireLoginEmployeesOnly") == 0)
			{
				return 3;
			}
			return 0;
		}
		/// <summary>
		/// Turns the streamedUpload flag into the text "streamed" or "standard", with nothing in
		/// between.
		/// </summary>
		private string GetTransferMode()
		{
			if (streamedUpload)
			{
				return "streamed";
			}
			return "standard";
		}
	}
}
