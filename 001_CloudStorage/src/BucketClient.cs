/*
 * Maps slash-separated paths onto bucket operations, turning the bucket part of a path into a
 * bucket id before the base-class calls run. Each public method normalizes its path, splits it
 * into a bucket part and an item part, and passes the results on. Bucket ids are cached in two
 * parallel lists keyed by normalized path. A cache miss is filled by scanning the base-class list
 * l(). The shared buffers make each instance suitable for one call at a time only.
 */
namespace CloudStorage {
    using System.Threading.Tasks;

    internal sealed partial class BucketClient : B2Api {
        /// <summary>
        /// Set to true only while UploadAsync resolves its bucket id, and reset in a finally block
        /// even if that resolution throws.
        /// </summary>
        public bool IsTransactionOpen;
        /// <summary>
        /// Scratch buffer reused by every NormalizePath call, so a second call overwrites the first
        /// call's buffer contents.
        /// </summary>
        private TextBuffer2 pathBuffer = new TextBuffer2();
        private DateTimeFormatter dateFormatter = new DateTimeFormatter();
        private TextBuffer2 timestampBuffer = new TextBuffer2();
        /// <summary>
        /// Parallel to bucketPaths: the id at index i belongs to the path at index i, so both lists
        /// must always be added to and removed from together.
        /// </summary>
        private StringList2 bucketIds = new StringList2();
        private StringList2 bucketPaths = new StringList2();

        public BucketClient(object owner, object options) : base(owner, options) {
            IsTransactionOpen = false;
        }
        
        public string FormatTimestamp(long value) {
            timestampBuffer.Clear();
            // A zero value yields the text of the just-cleared buffer rather than a formatted
            // date.
            if (value == 0) return timestampBuffer.GetText();

            try {
                dateFormatter.S(value);
                dateFormatter.x(timestampBuffer, "yyyy-MM-ddTHH:mm:ss.xxx'Z'");
            }
            catch (System.Exception) {
                // If formatting throws, the raw numeric value is stored instead, so the method
                // returns text rather than propagating the exception.
                timestampBuffer.Set(value);
            }
            return timestampBuffer.GetText();
        }

        private string NormalizePath(string path) {
            //first let's remove any leading and trailing "/",  inter '/' are ok since they can encode 'folders'
            this.pathBuffer.Set(path);
            // Only one slash is stripped from each end: "/a/b/" becomes "a/b", but "//a" becomes
            // "/a".
            if (this.pathBuffer.StartsWith("/")) this.pathBuffer.RemoveStart(1);
            if (this.pathBuffer.EndsWith("/")) this.pathBuffer.KeepRange(0, this.pathBuffer.Length() - 1);
            return this.pathBuffer.GetText();
        }
        
        private void CacheBucketId(string path, string id) {
            // Empty paths and the bare root "/" are never cached, so TryGetCachedId can never
            // report a hit for them.
            if (GetLength(path) == 0 || CompareNames("/", path) == 0) return;

            //let's save all item ids
            path = this.NormalizePath(path);
            // The first id stored for a path wins, and later ids for the same normalized path are
            // ignored.
            if (this.bucketPaths.IndexOf(path) < 0) {
                this.bucketPaths.Add(path);
                bucketIds.Add(id);
            }
        }
        
        private void RemoveCachedId(string id) {
            // The lookup is by id rather than by path, and the matching path is dropped at the
            // same index to keep the two lists aligned.
            int index = bucketIds.IndexOf(id);
            if (index > -1) {
                this.bucketPaths.RemoveAt(index);
                bucketIds.RemoveAt(index);
            }
        }
        
        private bool TryGetCachedId(string path, TextBuffer2 result) {
            if (GetLength(path) == 0 || CompareNames("/", path) == 0) return false;
            
            //let's find out if we have a cached id for this
            path = this.NormalizePath(path);
            int index = this.bucketPaths.IndexOf(path);
            if (index > -1) {
                result.Set(this.bucketIds.Get(index));
                return true;
            }
            return false;
        }

        private async Task ResolveBucketIdAsync(string bucketPath, TextBuffer2 resultBuffer) {
            TextBuffer2 normalized;
            TextBuffer2 bucketName;
            bool found;
            BucketEntry entry;
            
            normalized = new TextBuffer2();
            normalized.Set(NormalizePath(bucketPath));
            // Callers pass the bucket name and the same buffer as resultBuffer, so on a cache hit
            // that buffer is overwritten with the id and the network path is skipped.
            if (!TryGetCachedId(normalized.GetText(), resultBuffer)) {
                bucketName = new TextBuffer2();
                TextBuffer2 itemName = new TextBuffer2();
                TransferBase.SplitPath(normalized.GetText(), bucketName, itemName, true);
                
                await pV();

                found = false;
                for (int i = 0; i < l().Count; i++) {
                    entry = (BucketEntry) l()[i];
                    // Every entry scanned before the match is cached, which warms the cache for
                    // later lookups of other buckets.
                    CacheBucketId(entry.b(), entry.p());
                    // The match is case-insensitive. The loop stops at the first match, so entries
                    // after it are not cached on this pass.
                    if (bucketName.EqualsIgnoreCase(entry.b())) {
                        resultBuffer.Set(entry.p());
                        found = true;
                        break;
                    }
                }
                if (!found) {
                    // The result buffer is emptied before throwing, so the caller's bucket buffer
                    // no longer holds the name.
                    resultBuffer.Clear();
                    TextBuffer2 message;
                    message = new TextBuffer2();
                    message.Set("Bucket not found: ");
                    message.Append(bucketName.GetText());
                    throw new ApiException(604, message.GetText());
                }
                bucketName = null;
                itemName = null;
            }

        }
        
        public async Task CreateFolderAsync(string path) {
            TextBuffer2 bucket;
            TextBuffer2 item;

            bucket = new TextBuffer2();
            item = new TextBuffer2();
            // parse path for bucket and blob name.
            path = this.NormalizePath(path);
            TransferBase.SplitPath(path, bucket, item, true);
            
            // The bucket name is read as text before the call, then the buffer is overwritten with
            // the resolved id, which r receives.
            await ResolveBucketIdAsync(bucket.GetText(), bucket);
            
            await r(bucket.GetText(), item.GetText());
        }

        public async Task RemoveFolderAsync(string path) {
            TextBuffer2 bucket;
            TextBuffer2 item;
            
            bucket = new TextBuffer2();
            item = new TextBuffer2();
            // parse path for bucket and blob name.
            path = this.NormalizePath(path);
            TransferBase.SplitPath(path, bucket, item, true);

            // Unlike CreateFolderAsync, no id resolution happens here, so p receives the bucket
            // part exactly as split.
            await p(bucket.GetText(), item.GetText());

        }

        public async Task UploadAsync(string path, bool preserveFolder) {
            TextBuffer2 bucket;
            TextBuffer2 item;
            bucket = new TextBuffer2();
            item = new TextBuffer2();
            path = this.NormalizePath(path);
            TransferBase.SplitPath(path, bucket, item, true);

            // With no bucket part, the method only calls pV and returns.
            if (bucket.Length() == 0) {
                await pV();
                return;
            }

            this.IsTransactionOpen = true;
            try {
                await ResolveBucketIdAsync(bucket.GetText(), bucket);
            }
            finally {
                this.IsTransactionOpen = false;
            }

            if (!preserveFolder) e("/");
            if (item.Length() > 0) {
                // A trailing slash is ensured so that g receives the item part in the form "dir/".
                if (!item.EndsWith("/")) item.Append("/");
                g(item.GetText());
            }

            try {
                // pA is repeated for as long as o() returns non-empty text, so at least one call
                // is always made.
                do {
                    await pA(bucket.GetText());
                } while (GetLength(o()) > 0);
            }
            finally {
                // These resets run even when pA throws, so the values set by e and g do not
                // persist into the next call.
                e("");
                g("");
                U("");
            }
        }

        public async Task StoreAsync(string path) {
            TextBuffer2 bucket;
            TextBuffer2 item;
            string bucketId;
            bucket = new TextBuffer2();
            item = new TextBuffer2();
            path = this.NormalizePath(path);
            TransferBase.SplitPath(path, bucket, item, true);

            if (item.Length() == 0) {
                // A path with no item part takes this branch, which caches the id returned by t
                // under the bucket name.
                bucketId = await t(bucket.GetText(), "");
                CacheBucketId(bucket.GetText(), bucketId);
                bucketId = null;
                return;
            }
            
            if (!item.EndsWith("/")) item.Append("/");
            
            //refresh the top items
            await ResolveBucketIdAsync(bucket.GetText(), bucket);
            
            await H(bucket.GetText(), item.GetText());
        }

        public async Task DeleteTreeAsync(string path) {
            TextBuffer2 bucket;
            TextBuffer2 item;
            UploadEvents entry;
            
            bucket = new TextBuffer2();
            item = new TextBuffer2();
            path = this.NormalizePath(path);
            TransferBase.SplitPath(path, bucket, item, true);

            // From here on, the bucket buffer holds the id, not the name.
            await ResolveBucketIdAsync(bucket.GetText(), bucket);

            if (item.Length() == 0) {
                do {
                    await pI(bucket.GetText());
                } while (GetLength(ph()) > 0);

                // K() is walked from its last entry to its first. Entries whose D() equals "start"
                // go to pq, and all others go to pe.
                for (int i = K().Count - 1; i >= 0; i--) {
                    entry = (UploadEvents) K()[i];
                    if (CompareNames("start", entry.D()) == 0) {
                        await pq(entry.l());
                    }
                    else {
                        await pe(entry.l());
                    }
                }

                await pO(bucket.GetText());
                // Because the buffer now holds the id, this removes the cached entry that was
                // resolved above.
                RemoveCachedId(bucket.GetText());
                return;
            }

            if (!item.EndsWith("/")) item.Append("/");
            await r(bucket.GetText(), item.GetText());
        }
        
        public async Task CreateItemAsync(string path, bool overwrite) {
            TextBuffer2 bucket;
            TextBuffer2 item;
            bool exists;
            bucket = new TextBuffer2();
            item = new TextBuffer2();
            path = this.NormalizePath(path);
            TransferBase.SplitPath(path, bucket, item, true);
            // Example: with overwrite true, exists starts false and F is never called. With
            // overwrite false, F decides whether the 608 error is thrown.
            exists = !overwrite;
            if (exists) {
                exists = await F(bucket.GetText(), item.GetText());
            }

            if (exists) throw new ApiException(608, "Item with the same name already exists.");
            
            //ensure that the bucket is cached
            await ResolveBucketIdAsync(bucket.GetText(), bucket);
            
            await H(bucket.GetText(), item.GetText());
        }
    }
}
