/*
 * Each short name passes its arguments unchanged to the matching full AuthSigner method; the
 * static n builds the blob part of a request URL from a blob name.
 */
namespace CloudStorage {
	/// <summary>The short names BlobStorage calls AuthSigner's members by.</summary>
	internal sealed partial class AuthSigner {
		public void W(string account, string accessKey) { SetCredentials(account, accessKey); }
		public void K(long length) { SetContentLength(length); }
		public string n() { return GetStringToSign(); }
		public void J(string method, string resourceUri, ObjectList queryParams, ObjectList headers, TextBuffer authorization) { SignRequest(method, resourceUri, queryParams, headers, authorization); }
		public void AB(string service, string resourceUri, ObjectList headers, TextBuffer authorization) { ComputeSasSignature(service, resourceUri, headers, authorization); }
		/// <summary>Appends a blob name to url, each segment percent-encoded, "/" kept.</summary>
		public static void n(string blob, TextBuffer url) {
			string[] parts = (blob ?? "").Split('/');
			// Only the pieces between slashes are encoded, so "dir/my file" keeps its slash as a
			// separator and an empty name still appends one encoded empty segment.
			for (int i = 0; i < parts.Length; i++) { if (i > 0) url.Append('/'); url.Append(TextFormat.UrlEncode(parts[i])); }
		}
	}
}
