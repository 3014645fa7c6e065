/*
 * Builds a JSON request for one of three Dropbox listing calls chosen by mode, sends it, loads the
 * returned entries and saves any cursor the next call needs. Modes 0 and 1 list a folder, mode 2
 * lists revisions of a path, and mode 3 searches. Modes 0, 1 and 3 send only a saved cursor when
 * one is non-empty, and otherwise send a fresh query built from the path and option fields.
 * Because the cursors and lastListMode persist between calls, each call's response decides what
 * the next call with the same mode sends.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace CloudStorage
{
    internal partial class DropboxFolderLister : ClientBase, IDropboxListing, ICertificateHolder, ICloudClient
    {
        private async Task ListFolder(int mode, string path, string query)
        {
            // https://www.dropbox.com/developers/documentation/http/documentation#files-list_folder 
            // https://www.dropbox.com/developers/documentation/http/documentation#files-list_revisions 
            // https://www.dropbox.com/developers/documentation/http/documentation#files-search_v2
            TextBuffer2 url = new TextBuffer2();
            TextBuffer2 modeText = new TextBuffer2();
            // Stays false for mode 2 and for fresh requests, which makes the clearing test after
            // the send clear j in those cases.
            bool isContinuation = false;

            this.StartNewRequest();
            await JsonBody.BeginObjectAsync();
            switch (mode)
            {
                case 0:
                case 1:
                    {
                        // List Folder (Continued)
                        TextBuffer2 cursor = new TextBuffer2();
                        if (mode == 1)
                        {
                            isContinuation = (continueCursor.Length() > 0);
                            cursor.CopyFrom(continueCursor);
                        }
                        else
                        {
                            // Mode 0 prefers the page cursor and falls back to nextChangeMarker,
                            // but only a page cursor counts as a continuation. For example, with
                            // pageCursor empty and nextChangeMarker "abc", the request goes to
                            // list_folder/continue while isContinuation stays false, so j is
                            // cleared.
                            isContinuation = (pageCursor.Length() > 0);

                            if (isContinuation)
                                cursor.CopyFrom(pageCursor);
                            else
                                cursor.CopyFrom(nextChangeMarker);
                        }
                        url.Set("https://api.dropboxapi.com/2/files/list_folder");
                        // Any non-empty cursor switches to the continue endpoint, and the body
                        // then carries only the cursor, so path, recursion and limit settings are
                        // not sent.
                        if (cursor.Length() > 0)
                        {
                            url.Append("/continue");
                            await WriteJsonStringAsync("cursor", cursor.GetText());
                        }
                        else
                        {
                            await WriteJsonStringAsync("path", path);
                            await this.WriteJsonBooleanAsync("recursive", recurseSubfolders);
                            await this.WriteJsonBooleanAsync("include_deleted", N);
                            await this.WriteJsonBooleanAsync("include_mounted_folders", includeMounted);
                            // A zero or negative limit leaves the property out of the body
                            // entirely.
                            if (maxResults > 0)
                            {
                                await WriteJsonPropertyAsync("limit", maxResults);
                            }
                        }
                        break;
                    }
                case 2:
                    {
                        // List Revisions
                        int revisionMode = (listRevisionsMode != 0) ? listRevisionsMode : (IsId(path)) ? 2 : 1;
                        url.Set("https://api.dropboxapi.com/2/files/list_revisions");
                        FormatRevisionsMode(revisionMode, modeText);
                        await WriteJsonStringAsync("path", path);
                        await WriteJsonStringAsync("mode", modeText.GetText());
                        if (maxRevisionResults > 0)
                        {
                            await WriteJsonPropertyAsync("limit", maxRevisionResults);
                        }
                        break;
                    }
                case 3:
                    {
                        // Search (Continued)
                        if (searchCursor.Length() > 0)
                        {
                            isContinuation = true;
                            url.Set("https://api.dropboxapi.com/2/files/search/continue_v2");
                            await WriteJsonStringAsync("cursor", searchCursor.GetText());
                        }
                        else
                        {
                            StringList2 values = new StringList2();

                            url.Set("https://api.dropboxapi.com/2/files/search_v2");
                            await WriteJsonStringAsync("query", query);
                            await JsonBody.WriteNameAsync("options");
                            await JsonBody.BeginObjectAsync();
                            await WriteJsonPropertyAsync("path", path, 2);
                            FormatEntryState(searchMode, modeText);
                            await WriteJsonStringAsync("file_status", modeText.GetText());
                            await this.WriteJsonBooleanAsync("filename_only", filenameOnly);
                            ParseValues(fileCategories.GetText(), ",", values);
                            await X("file_categories", values, 2);
                            ParseValues(fileExtensions.GetText(), ",", values);
                            await X("file_extensions", values, 2);
                            if (maxSearchResults > 0)
                            {
                                await WriteJsonPropertyAsync("max_results", maxSearchResults);
                            }
                            // Closes the nested options object; the outer object is closed after
                            // the switch for every mode.
                            await JsonBody.EndObjectAsync();
                        }
                        break;
                    }
            }
            await JsonBody.EndObjectAsync();
            await SendCommandAsync(url.GetText(), 2, JsonBody.ToJson());
            // j is kept only when AccumulatePages is set, the previous call used the same mode and
            // this request continued from a cursor. For example, mode 0 after mode 0 with a page
            // cursor keeps it, but mode 0 after mode 3 clears it.
            if (!((AccumulatePages) && (lastListMode == mode)) || (!isContinuation))
                j.Clear();
            await LoadEntriesAsync();
            // Revision listing reads no has_more value, so a mode 2 call leaves every saved cursor
            // unchanged.
            if (mode != 2)
            {
                bool hasMore = await TrySelectAsync("/json/has_more");
                // More pages are assumed only when has_more exists and is true; a missing value
                // counts as the last page.
                bool morePages = ((hasMore) && (IsSelectedTrue()));
                switch (mode)
                {
                    case 0:
                        // The same response cursor goes to exactly one slot: the page cursor while
                        // more pages remain, or the latest cursor once the listing is complete.
                        // The other slot is emptied.
                        bool pageCursorFound = morePages;
                        if (pageCursorFound)
                            pageCursorFound = await TrySelectAsync("/json/cursor");
                        if (pageCursorFound)
                            SetPageCursor(GetResponseText());
                        else
                            SetPageCursor("");
                        bool latestCursorFound = !morePages;
                        if (latestCursorFound)
                            latestCursorFound = await TrySelectAsync("/json/cursor");
                        if (latestCursorFound)
                            SetLatestCursor(GetResponseText());
                        else
                            SetLatestCursor("");
                        break;
                    case 1:
                        // Emptying the continue cursor on the last page makes the next mode 1 call
                        // start a fresh listing of the path.
                        bool continueCursorFound = morePages;
                        if (continueCursorFound)
                            continueCursorFound = await TrySelectAsync("/json/cursor");
                        if (continueCursorFound)
                            SetContinueCursor(GetResponseText());
                        else
                            SetContinueCursor("");
                        break;
                    case 3:
                        bool searchCursorFound = morePages;
                        if (searchCursorFound)
                            searchCursorFound = await TrySelectAsync("/json/cursor");
                        if (searchCursorFound)
                            SetSearchCursor(GetResponseText());
                        else
                            SetSearchCursor("");
                        break;
                }
            }
            // Recorded only after the response is handled, so if the send throws, the next call
            // still compares against the earlier mode.
            lastListMode = mode;
        }
    }
}
