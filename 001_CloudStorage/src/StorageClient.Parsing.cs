/*
 * Fills a request-options object from a storage API JSON response, pulls a resource id out of a
 * response, posts a JSON completion request, and pages through the fragments already uploaded in a
 * resumable session. Each response field is read with GetResponseText or a sibling getter straight
 * after a successful TrySelectAsync on its path, so a select must always come before its read.
 * ParseResourceAsync keeps the resource type in one buffer and later reuses that buffer for tags.
 * ListUploadedFragmentsAsync needs the session status URL to be set first.
 */
using System;
using System.Threading.Tasks;

namespace CloudStorage {
	internal partial class StorageClient : ClientBase, IFileResource, ICertificateHolder, ICloudClient {
		protected async Task ParseResourceAsync(string prefix, FileRequestOptions item)
		{
			// Holds the type text until the tags step overwrites it; the /id branch relies on it
			// still holding the type.
			TextBuffer2 buffer = new TextBuffer2();
			this.Q(prefix, "/type");
			buffer.Set(base.GetResponseText());
			// A type of "file_version", or any type starting with "file", gives ps(0) and "folder"
			// gives ps(1); any other type throws 600 before any field is read.
			if (buffer.EqualsIgnoreCase("file_version") || buffer.StartsWith("file"))
			{
				item.ps(0);
			}
			else
			{
				if (!buffer.EqualsIgnoreCase("folder"))
				{
					throw new ApiException(600, "Couldn't parse resource; unsupported type.");
				}
				item.ps(1);
			}
			// Timestamp and similar fields are skipped when present but JSON null, so null never
			// reaches the setter.
			if (await this.TrySelectAsync(prefix, "/content_created_at") && !this.IsSelectedNull())
			{
				item.p(base.GetResponseText());
			}
			if (await this.TrySelectAsync(prefix, "/content_modified_at") && !this.IsSelectedNull())
			{
				item.v(base.GetResponseText());
			}
			if (await this.TrySelectAsync(prefix, "/created_by/login"))
			{
				item.a(base.GetResponseText());
			}
			if (await this.TrySelectAsync(prefix, "/created_at") && !this.IsSelectedNull())
			{
				item.q(base.GetResponseText());
			}
			if (await this.TrySelectAsync(prefix, "/description"))
			{
				item.l(base.GetResponseText());
			}
			if (await this.TrySelectAsync(prefix, "/etag") && !this.IsSelectedNull())
			{
				item.D(base.GetResponseText());
			}
			if (await this.TrySelectAsync(prefix, "/expires_at") && !this.IsSelectedNull())
			{
				item.U(base.GetResponseText());
			}
			if (await this.TrySelectAsync(prefix, "/sha1"))
			{
				item.o(base.GetResponseText());
			}
			if (await this.TrySelectAsync(prefix, "/id"))
			{
				// The buffer still holds the type here, so a file_version id is stored raw rather
				// than passed to BuildResourceId.
				if (buffer.EqualsIgnoreCase("file_version"))
				{
					item.py(base.GetResponseText());
				}
				else
				{
					// Passes whether item.bl() is zero as the file flag to BuildResourceId.
					item.F(this.BuildResourceId(base.GetResponseText(), item.bl() == 0));
				}
			}
			if (await this.TrySelectAsync(prefix, "/modified_by/login"))
			{
				item.T(base.GetResponseText());
			}
			if (await this.TrySelectAsync(prefix, "/modified_at"))
			{
				item.e(base.GetResponseText());
			}
			if (await this.TrySelectAsync(prefix, "/name"))
			{
				item.Z(base.GetResponseText());
			}
			if (await this.TrySelectAsync(prefix, "/owned_by/login"))
			{
				item.pm(base.GetResponseText());
			}
			if (await this.TrySelectAsync(prefix, "/parent/id"))
			{
				item.pp(this.BuildResourceId(base.GetResponseText(), false));
			}
			if (await this.TrySelectAsync(prefix, "/purged_at") && !this.IsSelectedNull())
			{
				item.pv(base.GetResponseText());
			}
			// Shared-link subfields are read only when shared_link exists and is not null.
			if (await this.TrySelectAsync(prefix, "/shared_link") && !this.IsSelectedNull())
			{
				if (await this.TrySelectAsync(prefix, "/shared_link/url"))
				{
					item.pc(base.GetResponseText());
				}
				if (await this.TrySelectAsync(prefix, "/shared_link/effective_access"))
				{
					item.pa(this.GetCollaborationRole(base.GetResponseText()));
				}
				if (await this.TrySelectAsync(prefix, "/shared_link/permissions/can_download"))
				{
					item.pj(base.IsSelectedTrue());
				}
				if (await this.TrySelectAsync(prefix, "/shared_link/download_url") && !this.IsSelectedNull())
				{
					item.pN(base.GetResponseText());
				}
				if (await this.TrySelectAsync(prefix, "/shared_link/unshared_at") && !this.IsSelectedNull())
				{
					item.pR(base.GetResponseText());
				}
				if (await this.TrySelectAsync(prefix, "/shared_link/is_password_enabled"))
				{
					item.pq(base.IsSelectedTrue());
				}
			}
			if (await this.TrySelectAsync(prefix, "/size"))
			{
				item.pl(base.GetResponseLong());
			}
			if (await this.TrySelectAsync(prefix, "/sync_state"))
			{
				item.pD(this.GetSyncState(base.GetResponseText()));
			}
			if (await this.TrySelectAsync(prefix, "/tags"))
			{
				// Tag values are gathered by M and joined with commas into the buffer, which
				// replaces the type text.
				StringList2 tags = new StringList2();
				this.M(tags);
				this.WriteJoinedValues(tags, ",", buffer);
				item.pw(buffer.GetText());
			}
			if (await this.TrySelectAsync(prefix, "/item_status"))
			{
				// True when CompareNames reports that the status is not "active".
				item.pU(CompareNames("active", base.GetResponseText()) != 0);
			}
			if (await this.TrySelectAsync(prefix, "/trashed_at") && !this.IsSelectedNull())
			{
				item.pi(base.GetResponseText());
			}
			// Runs after the /id step, so a nested file_version id replaces any id stored there
			// for a file_version type.
			if (await this.TrySelectAsync(prefix, "/file_version/id"))
			{
				item.py(base.GetResponseText());
			}
		}
	
		protected async Task<string> ParseResourceIdAsync(bool isFile)
		{
			// The top-level id wins; otherwise the id of the first element of /json/entries is
			// used, and if neither exists it throws 600.
			if (await this.TrySelectAsync("/json/id"))
			{
				return this.BuildResourceId(base.GetResponseText(), isFile);
			}
			if (await this.TrySelectAsync("/json/entries", "/[1]/id"))
			{
				return this.BuildResourceId(base.GetResponseText(), isFile);
			}
			throw new ApiException(600, "Cannot parse resource Id from response.");
		}
	
		protected async Task CompleteRequestAsync(string requestPath, string requestBody)
		{
			// The flag is set before the send so that it applies to this request.
			this.skipQueryParameters = true;
			this.SetRequestContentType("application/json");
			await this.SendCommandAsync(requestPath, 2, requestBody);
			// Session details are read only after the send has completed.
			this.ReadSessionInfo();
		}
	
		private async Task ListUploadedFragmentsAsync(TextBuffer2 parts)
		{
			TextBuffer2 url = new TextBuffer2();
			// Throws unless the session status URL is set, because the listing URL is built from
			// it.
			this.CheckNotEmpty(this.sessionEndpointsStatus.GetText(), "ResumeURL must be set before attempting to retrieve list of already uploaded fragments.");
			url.Set(this.sessionEndpointsStatus.GetText());
			url.Append("/parts");
			this.SetRequestContentType("");
			// Cleared so the result holds only this listing's entries.
			parts.Clear();
			TextBuffer2 page = new TextBuffer2();
			do
			{
				this.skipQueryParameters = true;
				// The first request carries no offset; later ones send whatever text
				// BuildRequestAsync left in page.
				if (page.Length() > 0)
				{
					this.AddHeader("offset", page.GetText());
				}
				await this.SendCommandAsync(url.GetText(), 1, "");
				this.JsonDocument.e(true);
				// A response without /json/entries throws 600.
				if (!await this.TryReadValueAsync("/json/entries", page))
				{
					throw new ApiException(600, "Failed to commit resumable upload.");
				}
				// Keeps only the text between the first '[' and the last ']', so entries from many
				// pages can be joined into one comma-separated list.
				page.KeepRange(page.IndexOf('[') + 1, page.LastIndexOf(']'));
				page.Trim();
				if (parts.Length() > 0)
				{
					parts.Append(',');
				}
				parts.Append(page.GetText());
				await this.BuildRequestAsync(page);
			}
			while (page.Length() > 0);
		}
	}
}
