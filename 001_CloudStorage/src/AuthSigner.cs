/*
 * Builds the shared-key string to sign for storage requests and signs it with HMAC-SHA256 using
 * the account's Base64 access key. SetCredentials and SetContentLength load per-instance state,
 * and SignRequest then adds an x-ms-date header, sorts headers and query parameters, and
 * concatenates fixed header lines, x-ms- headers, the account, the resource path and the query
 * parameters. ComputeSasSignature builds a separate newline-joined string from SAS fields found in
 * the header list. Both methods leave their canonical text in one shared buffer that
 * GetStringToSign returns. That buffer and the scratch buffer are reused, so one instance should
 * not sign two requests at once.
 */
using System;
using System.Text;


namespace CloudStorage
{
	internal sealed partial class AuthSigner : StringUtil
	{
		/// <summary>
		/// A content length to sign with the next request; -1 means none was set.
		/// </summary>
		private long mDataRangeStart;

		private TextBuffer mAccessKey = new TextBuffer();
		private TextBuffer mAccount = new TextBuffer();
		/// <summary>
		/// Holds the text built by the latest SignRequest or ComputeSasSignature call, so
		/// GetStringToSign returns the last string signed.
		/// </summary>
		private TextBuffer mCanonicalizedString = new TextBuffer();
		/// <summary>
		/// Scratch buffer reused for the date value and for lowercased header names.
		/// </summary>
		private TextBuffer mTempCipher = new TextBuffer();

		public AuthSigner(object parentObject) : base(parentObject)
		{
			Reset();
		}

		public void Reset()
		{
			mDataRangeStart = -1;
			mAccessKey.Clear();
			mAccount.Clear();
			mCanonicalizedString.Clear();
			mTempCipher.Clear();
		}

		public void SetCredentials(string account, string accessKey)
		{
			mAccount.SetCString(account);
			mAccount.MakeString();
			mAccessKey.SetCString(accessKey);
			mAccessKey.MakeString();				
		}

		public string GetStringToSign()
		{
			return mCanonicalizedString.ToString();
		}

		/// <summary>
		/// The value is consumed and reset by the next SignRequest call, so it applies to one
		/// request only.
		/// </summary>
		public void SetContentLength(long offset)
		{
			mDataRangeStart = offset;
		}

		public void SignRequest(string method, string resourceUri, ObjectList queryParams, ObjectList httpHeaders, TextBuffer authorization)
		{
			// The length is copied and cleared before the account check, so a request that throws
			// still discards it.
			long tmpRangeStart = mDataRangeStart;
			mDataRangeStart = -1;

			if (mAccount.Length() == 0)
			{
				throw new ServiceException(603, "Account must be specified.");
			}

			TextBuffer blobUri = new TextBuffer();
			ParseUri(resourceUri, blobUri);

      // The date header is added to the caller's list before sorting, so it takes part in the
      // x-ms- section like any other x-ms- header.
      SetupDateHeaders(mTempCipher);
			createHeader(httpHeaders, "x-ms-date", mTempCipher.ToString());
			sortPromotedHeaders(httpHeaders, true);
			sortPromotedHeaders(queryParams, false);

			mCanonicalizedString.Clear();
			mCanonicalizedString.SetCString(method);
			mCanonicalizedString.Append('\n');

			// Any empty optional headers are represented by an empty line.
			int prevIndex = 0;
			int headerIndex;
			// Each search except If-Match starts just after the last matched header. This relies on the sort above
			// leaving these headers in the order they are read here; a header placed before an
			// earlier match is not found.
			if ((headerIndex = search(httpHeaders, "Content-Encoding", prevIndex)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
				prevIndex = headerIndex + 1;
			}

			mCanonicalizedString.Append('\n');
			if ((headerIndex = search(httpHeaders, "Content-Language", prevIndex)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
				prevIndex = headerIndex + 1;
			}

			mCanonicalizedString.Append('\n');
			// Only a positive length is written; zero or -1 leave this line empty.
			if (tmpRangeStart > 0)
			{
				mCanonicalizedString.Append(tmpRangeStart);
			}

			mCanonicalizedString.Append('\n');
			if ((headerIndex = search(httpHeaders, "Content-MD5", prevIndex)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
				prevIndex = headerIndex + 1;
			}

			mCanonicalizedString.Append('\n');
			if ((headerIndex = search(httpHeaders, "Content-Type", prevIndex)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
				prevIndex = headerIndex + 1;
			}

			mCanonicalizedString.Append('\n');

			// Date header should always be empty because we use x-ms-Date.
			mCanonicalizedString.Append('\n');
			// If-Match is searched from the position before If-Modified-Since, so it is found on
			// either side of that header; Math.Max then keeps prevIndex at the later of the two
			// matches.
			int ifMatchStart = prevIndex;
			if ((headerIndex = search(httpHeaders, "If-Modified-Since", prevIndex)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
				prevIndex = headerIndex + 1;
			}

			mCanonicalizedString.Append('\n');
			if ((headerIndex = search(httpHeaders, "If-Match", ifMatchStart)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
				prevIndex = Math.Max(prevIndex, headerIndex + 1);
			}
			
      mCanonicalizedString.Append('\n');
			if ((headerIndex = search(httpHeaders, "If-None-Match", prevIndex)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
				prevIndex = headerIndex + 1;
			}

			mCanonicalizedString.Append('\n');
			if ((headerIndex = search(httpHeaders, "If-Unmodified-Since", prevIndex)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
				prevIndex = headerIndex + 1;
			}
			
      mCanonicalizedString.Append('\n');
			if ((headerIndex = search(httpHeaders, "Range", prevIndex)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
				prevIndex = headerIndex + 1;
			}

			mCanonicalizedString.Append('\n');
			// Only headers after the last matched standard header are scanned for the x-ms-
			// prefix.
			appendCanonicalParts(httpHeaders, prevIndex);

			mCanonicalizedString.Append('/');
			mCanonicalizedString.Append(mAccount.ToString());

			mCanonicalizedString.Append(blobUri.ToString());

			appendQueryParts(queryParams);
			// With no access key, the canonical string is still built and readable, but
			// authorization is left untouched.
			if (mAccessKey.Length() > 0)
			{
				TextBuffer decodedAccessKey = new TextBuffer();
				TextBuffer encodedAuth = new TextBuffer();

				try
				{
					// A key that is not valid Base64 is reported as a ServiceException with code
					// 202 carrying the decoder's message.
					decodedAccessKey.SetBytes(ByteArrayHelper.Base64Decode(mAccessKey.ToString()));	// base64 decode the key
				}
				catch (Exception ex)
				{
					throw new ServiceException(202, "Invalid AccessKey: " + ex.Message);
				}

				tigerMac(decodedAccessKey, mCanonicalizedString.ToString(), encodedAuth);	// HMAC

				// The result has the form "SharedKey account:signature".
				authorization.SetCString("SharedKey ");
				authorization.Append(mAccount.ToString());
				authorization.Append(':');
				authorization.Append(encodedAuth.ToString(), encodedAuth.Length());		// already base64 encoded.
			}
		}

    /// <summary>
    /// Each SAS field is searched from index 0, so its position in the list does not matter, and a
    /// missing field still adds its empty line.
    /// </summary>
    public void ComputeSasSignature(string service, string resourceUri, ObjectList httpHeaders, TextBuffer authorization)
		{
			if (mAccount.Length() == 0)
			{
				throw new ServiceException(603, "Account must be specified.");
			}

			if (mAccessKey.Length() == 0)
			{
				throw new ServiceException(603, "AccessKey must be specified.");
			}

			mCanonicalizedString.Clear();

			// Access policy - permissions.
			int headerIndex;
			if ((headerIndex = search(httpHeaders, "sp", 0)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
			}
			mCanonicalizedString.Append('\n');

			// Access policy - start time.
			if ((headerIndex = search(httpHeaders, "st", 0)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
			}
      mCanonicalizedString.Append('\n');

			// Access policy - expiry time.
			if ((headerIndex = search(httpHeaders, "se", 0)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
			}
      mCanonicalizedString.Append('\n');

			mCanonicalizedString.Append('/');
			mCanonicalizedString.Append(service);
			mCanonicalizedString.Append('/');
			mCanonicalizedString.Append(mAccount.ToString());
			mCanonicalizedString.Append('/');
			mCanonicalizedString.Append(resourceUri);
			mCanonicalizedString.Append('\n');


			// Signed identifier - "si";
			if ((headerIndex = search(httpHeaders, "si", 0)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
			}
			mCanonicalizedString.Append('\n');

			// sip
			if ((headerIndex = search(httpHeaders, "sip", 0)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
			}
			mCanonicalizedString.Append('\n');

			// spr
			if ((headerIndex = search(httpHeaders, "spr", 0)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
			}
			mCanonicalizedString.Append('\n');

			// sv
			if ((headerIndex = search(httpHeaders, "sv", 0)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
			}
			mCanonicalizedString.Append('\n');

			// The sr and snapshot lines are added only when the service is "blob", compared
			// case-insensitively.
			if(CompareIgnoreCase("blob", service) == 0)
			{
				// sr
				if ((headerIndex = search(httpHeaders, "sr", 0)) > -1)
				{
					mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
				}
				mCanonicalizedString.Append('\n');

				// snapshot
				if ((headerIndex = search(httpHeaders, "snapshot", 0)) > -1)
				{
					mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
				}
				mCanonicalizedString.Append('\n');
			}

			// response headers:
			// rscc - response cache control
			if ((headerIndex = search(httpHeaders, "rscc", 0)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
			}
			mCanonicalizedString.Append('\n');

			// rscd - response content disposition
			if ((headerIndex = search(httpHeaders, "rscd", 0)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
			}
			mCanonicalizedString.Append('\n');

			// rsce - response content encoding
			if ((headerIndex = search(httpHeaders, "rsce", 0)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
			}
			mCanonicalizedString.Append('\n');

			// rscl - response content language
			if ((headerIndex = search(httpHeaders, "rscl", 0)) > -1)
			{
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
			}
			mCanonicalizedString.Append('\n');

			// rsct - response content type
			if ((headerIndex = search(httpHeaders, "rsct", 0)) > -1)
			{
				// The last field, rsct, gets no trailing newline.
				mCanonicalizedString.Append(GetHeaderAt(httpHeaders, headerIndex));
			}

			TextBuffer decodedAccessKey = new TextBuffer();
			TextBuffer encodedAuth = new TextBuffer();

			decodedAccessKey.SetCString(mAccessKey.ToString());
			decodedAccessKey.Base64Decode();	// base64 decode the key

			tigerMac(decodedAccessKey, mCanonicalizedString.ToString(), encodedAuth);	// HMAC
				
			// Unlike SignRequest, only the Base64 signature is written, with no scheme or account
			// prefix.
			authorization.Clear();
			authorization.Append(encodedAuth.ToString(), encodedAuth.Length());		// already base64 encoded.
		}

		/// <summary>
		/// Writes each header from startIndex whose lowercased name starts with "x-ms-" as
		/// "name:value" followed by a newline, in list order.
		/// </summary>
		private void appendCanonicalParts(ObjectList httpHeaders, int startIndex)
		{
			NameValuePair mimeHeader = null;
			for (int i = startIndex; i < httpHeaders.Count; i++)
			{
				mimeHeader = (NameValuePair)httpHeaders[i];

				mTempCipher.SetCString(mimeHeader.GetName());
				mTempCipher.ToLowerCase();
					
				if(mTempCipher.StartsWith("x-ms-"))
				{
					mCanonicalizedString.Append(mTempCipher.ToString());
					mCanonicalizedString.Append(':');
					mCanonicalizedString.Append(mimeHeader.GetValue());
					mCanonicalizedString.Append('\n');
				}
			}
		}

		/// <summary>
		/// Each parameter is preceded by a newline, so the query section directly follows the
		/// resource path, and an empty list adds nothing.
		/// </summary>
		private void appendQueryParts(ObjectList httpHeaders)
		{
			NameValuePair mimeHeader = null;
			for (int i = 0; i < httpHeaders.Count; i++)
			{
				mimeHeader = (NameValuePair)httpHeaders[i];

				mCanonicalizedString.Append('\n');

				mTempCipher.SetCString(mimeHeader.GetName());
				mTempCipher.ToLowerCase();
				mCanonicalizedString.Append(mTempCipher.ToString());
				mCanonicalizedString.Append(':');
				mCanonicalizedString.Append(mimeHeader.GetValue());
			}
		}

		private void SetupDateHeaders(TextBuffer date)
		{
			// The "R" format gives the RFC 1123 form of the current UTC time.
			date.SetCString(DateTime.UtcNow.ToString("R"));
		}

		private string GetHeaderAt(ObjectList httpHeaders, int index)
		{
			NameValuePair mimeHeader = (NameValuePair)httpHeaders[index];
			return mimeHeader.GetValue();
		}

		private void ParseUri(string resourceUri, TextBuffer blobUri)
		{
			// remove query params
			blobUri.SetCString(resourceUri);
			int questionMarkIndex = blobUri.IndexOf('?');
			if(questionMarkIndex >= 0)
			{
				blobUri.SetRange(0, questionMarkIndex);
			}



			// remove scheme
			int uriSchemeIndex = blobUri.IndexOf("://");
			if(uriSchemeIndex >= 0)
			{
				blobUri.SetPos(uriSchemeIndex + 3);
			}

			// remove host.
			blobUri.SetPos(blobUri.IndexOf('/'));
		}
	
		/// <summary>
		/// Names are matched with Compare against each header from startIndex; the first match
		/// wins. Example: with three headers, startIndex 3 returns -1 at once, and a negative start
		/// is treated as 0.
		/// </summary>
		private int search(ObjectList httpHeaders, string name, int startIndex)
		{
			// Ensure that our start index is within bounds
			if (startIndex < 0)
				startIndex = 0;

			if (startIndex > (httpHeaders.Count - 1))
				return -1;

			int result = -1;
			for (int i = startIndex; i < httpHeaders.Count; i++)
			{
				NameValuePair header = (NameValuePair)httpHeaders[i];
				if (Compare(name, header.GetName()) == 0)
				{
						result = i;
						break;
				}
			}
			return result;
		}

		protected internal static void EncodeUri(string path, TextBuffer uri)
		{
			uri.FormatUri(path, SafeCharacters, "");
		}

		private static void createHeader(ObjectList headers, string name, string val)
		{
			NameValuePair mimeHeader = new NameValuePair();
			mimeHeader.SetName(name);
			mimeHeader.SetValue(val);
			headers.Add(mimeHeader);
		}

		// Generate the MAC of the string client should sign.
		private static void tigerMac(TextBuffer accessKey, string authString, TextBuffer auth)
		{
			TextBuffer encodedMac = new TextBuffer();

			try
			{
				encodedMac.SetCString(ByteArrayHelper.Base64Encode(HashFactory.HMAC("HMACSHA256", accessKey.ToByteArray(), ByteArrayHelper.Utf8Encode(authString))));
			}
			#pragma warning disable 168
			catch (Exception ex)
			{
			#pragma warning restore 168
				throw new ServiceException(508, "Cryptographic packages not available, unable to compute HMAC");
			} 
			
			auth.Set(encodedMac.ToString(), encodedMac.Length());
		}

		/// <summary>
		/// Bubble sort that moves smaller entries toward the front and stops after a pass with no
		/// swaps. Only a strict greater-than swaps, so equal entries keep their order. Example:
		/// C,A,B becomes A,C,B on the first pass and A,B,C on the second.
		/// </summary>
		private static void sortPromotedHeaders(ObjectList headers, bool caseSensitive)
		{
			int headerCount = headers.Count;
			if (headerCount <= 1)
				return;

			bool swapped = false;
			for (int j = 0; j < headerCount - 1; j++)
			{
				swapped = false;
				for (int k = headerCount - 1; k > j; k--)
				{
					if (((NameValuePair)headers[k - 1]).CompareParts((NameValuePair)headers[k], caseSensitive) > 0)
					{
						NameValuePair temp = (NameValuePair)headers[k];
						headers.RemoveAt(k);
						// Removing then inserting one position earlier swaps the two neighbours.
						headers.Insert(temp, k - 1);
						swapped = true;
					}
				}

				if (!swapped)
					return;
			}
		}

		/// <summary>
		/// The table passed to FormatUri by EncodeUri.
		/// </summary>
		public static readonly bool [] SafeCharacters = 
 		{
	false,  false,  false,  false,  false,  false,  false,  true,
	true,  true,  false,  false,  true,  true,  true,  true,
	true,  true,  true,  true,  true,  true,  true,  true,
	true,  true,  false,  false,  false,  true,  false,  false,

	false,  true,  true,  true,  true,  true,  true,  true,
	true,  true,  true,  true,  true,  true,  true,  true,
	true,  true,  true,  true,  true,  true,  true,  true,
	true,  true,  true,  false,  false,  false,  false,  true,

	false,  true,  true,  true,  true,  true,  true,  true,
	true,  true,  true,  true,  true,  true,  true,  true,
	true,  true,  true,  true,  true,  true,  true,  true,
	true,  true,  true,  false,  false,  false,  true,  false
		};
	}
}
