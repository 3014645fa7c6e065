/*
 * Wraps native certificate, credential and key-storage calls behind static methods that take and
 * return handles as nint. The accessors treat a handle as a pointer to a native certificate
 * context. They turn its version, names, dates, OIDs, extensions and properties into strings or
 * byte arrays. The lookups walk a store by calling CertApi.CertFindCertificateInStore repeatedly,
 * passing the previous result as the position. The subject search falls back through several
 * strategies and relies on NormalizeDistinguishedName (built on NextToken) and IsSubjectMatch.
 * Other methods open stores from byte blobs, acquire a credential handle for a security package,
 * and import, export, delete or list keys, with most failures raised as NSSystemException.
 */
using System;

namespace Certificates {

    internal sealed partial class CertificateUtils {

        internal static char[] ReusableChars;

        /// <summary>
        /// Returns "" when the context or its info pointer is null. Otherwise it reads the
        /// signature algorithm OID and maps it through OidToAlgorithmName, so an unmapped OID comes
        /// back as its own text.
        /// </summary>
        internal static unsafe string GetSignatureAlgorithm(nint certContext) {
            // The nint is only reinterpreted as a pointer and nothing is copied, so the native
            // context must stay alive for the whole call.
            nsoftware.Sys.Internal.Public.CERT_CONTEXT* context = (nsoftware.Sys.Internal.Public.CERT_CONTEXT*) (void*) (IntPtr) certContext;
            if (context == null || (*context).pCertInfo == null) {
                return "";
            }
            return OidToAlgorithmName(new string((*(*context).pCertInfo).SignatureAlgorithm.pszObjId));
        }

        /// <summary>
        /// Maps the stored version number to a label: 0 gives "V1", 1 gives "V2" and 2 gives "V3".
        /// A null context or info pointer gives "".
        /// </summary>
        internal static unsafe string GetVersion(nint certContext) {
            nsoftware.Sys.Internal.Public.CERT_CONTEXT* context = (nsoftware.Sys.Internal.Public.CERT_CONTEXT*) (void*) (IntPtr) certContext;
            if (context == null || (*context).pCertInfo == null) {
                return "";
            }
            switch ((*(*context).pCertInfo).dwVersion) {
                case 0:
                    return "V1";
                case 1:
                    return "V2";
                case 2:
                    return "V3";
                default:
                    // Any other version is printed as its decimal number, so 3 yields "3".
                    return (*(*context).pCertInfo).dwVersion.ToString();
            }
        }

        /// <summary>
        /// Same pattern as GetSignatureAlgorithm, applied to the algorithm of the subject public
        /// key.
        /// </summary>
        internal static unsafe string GetPublicKeyAlgorithm(nint certContext) {
            nsoftware.Sys.Internal.Public.CERT_CONTEXT* context = (nsoftware.Sys.Internal.Public.CERT_CONTEXT*) (void*) (IntPtr) certContext;
            if (context == null || (*context).pCertInfo == null) {
                return "";
            }
            return OidToAlgorithmName(new string((*(*context).pCertInfo).SubjectPublicKeyInfo.Algorithm.pszObjId));
        }

        /// <summary>
        /// Renders the subject name as text. It expects a non-null context with its info pointer
        /// set, because it dereferences both directly.
        /// </summary>
        internal static unsafe string GetSubjectName(nint certContext) {
            nsoftware.Sys.Internal.Public.CERT_CONTEXT* context = (nsoftware.Sys.Internal.Public.CERT_CONTEXT*) (void*) (IntPtr) certContext;
            string name = "";
            char[] buffer = new char[1001];
            fixed (char* chars = buffer) {
                // The name type argument is fixed, and buffer.Length passes the capacity in chars.
                // A zero return leaves name as "".
                if (CertApi.CertNameToStr((*context).dwCertEncodingType, ref (*(*context).pCertInfo).Subject, 536870915u, chars, buffer.Length) != 0) {
                    // new string(char*) reads up to the first null char that the conversion wrote.
                    name = new string(chars);
                }
            }
            return name;
        }

        /// <summary>
        /// Copies the subject's encoded name bytes as stored, with no conversion to text. cbData
        /// sets the array size, so an empty blob gives an empty array. Like GetSubjectName, it
        /// expects a non-null context.
        /// </summary>
        internal static unsafe byte[] GetSubjectBytes(nint certContext) {
            nsoftware.Sys.Internal.Public.CERT_CONTEXT* context = (nsoftware.Sys.Internal.Public.CERT_CONTEXT*) (void*) (IntPtr) certContext;
            nsoftware.Sys.Internal.Public.CRYPT_BLOB blob = (*(*context).pCertInfo).Subject;
            byte[] result = new byte[blob.cbData];
            System.Runtime.InteropServices.Marshal.Copy(blob.pbData, result, 0, result.Length);
            return result;
        }

        /// <summary>
        /// Same steps as GetSubjectName, applied to the issuer field.
        /// </summary>
        internal static unsafe string GetIssuerName(nint certContext) {
            nsoftware.Sys.Internal.Public.CERT_CONTEXT* context = (nsoftware.Sys.Internal.Public.CERT_CONTEXT*) (void*) (IntPtr) certContext;
            string name = "";
            char[] buffer = new char[1001];
            fixed (char* chars = buffer) {
                if (CertApi.CertNameToStr((*context).dwCertEncodingType, ref (*(*context).pCertInfo).Issuer, 536870915u, chars, buffer.Length) != 0) {
                    name = new string(chars);
                }
            }
            return name;
        }

        /// <summary>
        /// Same steps as GetSubjectBytes, applied to the issuer field.
        /// </summary>
        internal static unsafe byte[] GetIssuerBytes(nint certContext) {
            nsoftware.Sys.Internal.Public.CERT_CONTEXT* context = (nsoftware.Sys.Internal.Public.CERT_CONTEXT*) (void*) (IntPtr) certContext;
            nsoftware.Sys.Internal.Public.CRYPT_BLOB blob = (*(*context).pCertInfo).Issuer;
            byte[] result = new byte[blob.cbData];
            System.Runtime.InteropServices.Marshal.Copy(blob.pbData, result, 0, result.Length);
            return result;
        }

        /// <summary>
        /// Formats the start of the validity period as local time. Returns "" for a null context or
        /// info pointer.
        /// </summary>
        internal static unsafe string GetNotBefore(nint certContext) {
            nsoftware.Sys.Internal.Public.CERT_CONTEXT* context = (nsoftware.Sys.Internal.Public.CERT_CONTEXT*) (void*) (IntPtr) certContext;
            if (context == null || (*context).pCertInfo == null) {
                return "";
            }
            // The pattern has a two-digit slot, an unpadded slot and a four-digit slot joined by
            // dashes, then three two-digit slots joined by colons. NativeUtil.FormatLocalTime
            // decides which date parts fill each slot.
            return NativeUtil.FormatLocalTime((*(*context).pCertInfo).NotBefore, "{0:D2}-{1}-{2:D4} {3:D2}:{4:D2}:{5:D2}");
        }

        /// <summary>
        /// Same as GetNotBefore, but for the end of the validity period.
        /// </summary>
        internal static unsafe string GetNotAfter(nint certContext) {
            nsoftware.Sys.Internal.Public.CERT_CONTEXT* context = (nsoftware.Sys.Internal.Public.CERT_CONTEXT*) (void*) (IntPtr) certContext;
            if (context == null || (*context).pCertInfo == null) {
                return "";
            }
            return NativeUtil.FormatLocalTime((*(*context).pCertInfo).NotAfter, "{0:D2}-{1}-{2:D4} {3:D2}:{4:D2}:{5:D2}");
        }

        /// <summary>
        /// Adds an existing context to the store, passing the caller's disposition value through
        /// unchanged. A false return becomes an NSSystemException carrying the text of the last
        /// error code.
        /// </summary>
        internal static unsafe void AddCertificateToStore(nint store, nint certContext, int disposition) {
            nsoftware.Sys.Internal.Public.CERT_CONTEXT* context = (nsoftware.Sys.Internal.Public.CERT_CONTEXT*) (void*) (IntPtr) certContext;
            // The null last argument means no context pointer is handed back from this call.
            if (!CertApi.CertAddCertificateContextToStore(store, context, disposition, null)) {
                throw new nsoftware.Sys.Internal.Public.NSSystemException("Can't add certificate to store: " + ErrorText.MessageFor(ErrorText.LastError()));
            }
        }

        /// <summary>
        /// Adds a certificate from its encoded bytes to the store with the given disposition. added
        /// is both input and output: its incoming value is passed by ref to the native call, and
        /// the pointer left there is written back on success. On failure the method throws without
        /// error details, and added keeps its incoming value.
        /// </summary>
        internal static unsafe void AddEncodedCertificate(nint store, byte[] encoded, int disposition, ref nint added) {
            nsoftware.Sys.Internal.Public.CERT_CONTEXT* context = (nsoftware.Sys.Internal.Public.CERT_CONTEXT*) (void*) (IntPtr) added;
            fixed (byte* data = encoded) {
                if (!CertApi.CertAddEncodedCertificateToStore(store, 65537, data, encoded.Length, disposition, ref context)) {
                    throw new nsoftware.Sys.Internal.Public.NSSystemException("Can't add certificate to store.");
                }
            }
            // The write-back happens only after the add succeeded, since the failing path has
            // already thrown.
            added = (IntPtr) (void*) context;
        }

        /// <summary>
        /// Splits one token off the front of a distinguished-name string and advances text past it.
        /// A token is "=", ",", a double-quoted run kept with its quotes, or a plain run up to the
        /// next unescaped "," or "=". For the text CN=web, O="A, B" successive calls return CN, =,
        /// web, ",", O, = and "A, B" with its quotes, and then null.
        /// </summary>
        private static string NextToken(ref string text) {
            // Whitespace before a token is dropped. A plain token keeps any spaces that sit just
            // before the separator ending it.
            text = text.Trim();
            if (text.Length == 0) {
                return null;
            }
            // A separator is returned as a one-char token.
            if (text[0] == '=' || text[0] == ',') {
                string separator = text.Substring(0, 1);
                text = text.Substring(1);
                return separator;
            }
            // A quoted token ends at the first closing quote that is not escaped, and a backslash
            // skips the char after it. With no closing quote the method returns null and leaves
            // text trimmed but otherwise unconsumed.
            if (text[0] == '"') {
                for (int i = 1; i < text.Length; i++) {
                    if (text[i] == '\\') {
                        i++;
                    }
                    else if (text[i] == '"') {
                        string quoted = text.Substring(0, i + 1);
                        text = text.Substring(i + 1);
                        return quoted;
                    }
                }
                return null;
            }
            // A backslash skips the next char, so an escaped "," or "=" stays inside the token.
            // The run stops before the separator, which stays at the front of text for the next
            // call.
            for (int i = 0; i < text.Length; i++) {
                if (text[i] == '\\') {
                    i++;
                }
                else if (text[i] == ',' || text[i] == '=') {
                    string plain = text.Substring(0, i);
                    text = text.Substring(i);
                    return plain;
                }
            }
            // With no separator left, the remainder is the last token and text becomes empty.
            string rest = text;
            text = "";
            return rest;
        }

        /// <summary>
        /// Rewrites a distinguished name into a canonical form so that two spellings of the same
        /// name compare equal as strings. Keys are uppercased and aliased, hex-encoded values are
        /// decoded, and the pairs are sorted and rejoined with "," and no spaces. For "O=Org,
        /// cn=web, C=US" it returns "C=US,CN=web,O=Org". Any input it cannot parse comes back
        /// exactly as given.
        /// </summary>
        internal static string NormalizeDistinguishedName(string name) {
            string result = "";
            try {
                System.Collections.ArrayList keys = new System.Collections.ArrayList();
                System.Collections.ArrayList values = new System.Collections.ArrayList();
                string remaining = name;
                // Each pass expects a key, "=", a value, and then either "," or the end of the
                // input.
                while (remaining.Length > 0) {
                    string key = NextToken(ref remaining);
                    // A missing "=" means the text is not a list of key=value pairs, so the input
                    // is returned unchanged.
                    if (NextToken(ref remaining) != "=") return name;
                    string value = NextToken(ref remaining);
                    // Only keys are uppercased. Values keep their case, so "CN=Web" and "CN=web"
                    // still differ after normalizing.
                    keys.Add(key.ToUpper());
                    values.Add(value);
                    string separator = NextToken(ref remaining);
                    // The end of input after a value ends the loop here. A trailing "," also ends
                    // it, because remaining is then empty. Any other token, or a null left by an
                    // unterminated quote, returns the input.
                    if (separator == null && remaining.Length == 0) break;
                    if (separator != ",") return name;
                }
                // Maps key aliases to one spelling: S to ST, EMAIL and EMAILADDRESS to E, and
                // TITLE to T.
                for (int i = 0; i < keys.Count; i++) {
                    string key = (string) keys[i];
                    if (key.Equals("S")) keys[i] = "ST";
                    if (key.Equals("EMAIL")) keys[i] = "E";
                    if (key.Equals("EMAILADDRESS")) keys[i] = "E";
                    if (key.Equals("TITLE")) keys[i] = "T";
                    // An "OID." prefix is stripped and the rest is kept as the key. The check
                    // below sees the stripped key, so "OID.0.9.2342.19200300.100.1.1" becomes
                    // "UID".
                    if (key.StartsWith("OID.", StringComparison.Ordinal)) {
                        key = key.Substring(4);
                        keys[i] = key;
                    }
                    if (key.StartsWith("0.9.2342.19200300.100.1.1", StringComparison.Ordinal)) {
                        key = "UID";
                        keys[i] = key;
                    }
                    string value = (string) values[i];
                    // A value starting with "#" is read as hex: two digits of tag, two digits of
                    // length, then the content bytes. For "#0C03616263" the tag is 12 and the
                    // length is 3, and the bytes 61 62 63 decode as UTF-8 to "abc".
                    if (value.StartsWith("#", StringComparison.Ordinal)) {
                        byte tag = System.Convert.ToByte(value.Substring(1, 2), 16);
                        // The length is one hex byte, so it sizes the buffer at up to 255 bytes.
                        // More content pairs than that throw IndexOutOfRangeException, which the
                        // catch turns into returning the input. Fewer pairs leave trailing zero
                        // bytes.
                        int length = System.Convert.ToByte(value.Substring(3, 2), 16);
                        byte[] data = new byte[length];
                        // pos starts at 5, after the "#", the tag and the length. Each step reads
                        // the next two hex digits into data[n].
                        for (int pos = 5, n = 0; pos < value.Length; pos += 2, n++) {
                            data[n] = System.Convert.ToByte(value.Substring(pos, 2), 16);
                        }
                        // Tag 12 decodes as UTF-8 and tag 30 as big-endian UTF-16. Every other tag
                        // uses Encoding.Default, whose code page depends on the runtime.
                        if (tag == 12) {
                            value = System.Text.Encoding.UTF8.GetString(data);
                        }
                        else if (tag == 30) {
                            value = System.Text.Encoding.BigEndianUnicode.GetString(data);
                        }
                        else {
                            value = System.Text.Encoding.Default.GetString(data);
                        }
                        values[i] = value;
                    }
                }
                // Sorts the pairs by key, then by value, using ordinal comparison. Each inner pass
                // walks from the end toward i and swaps adjacent pairs that are out of order, so
                // after pass i the smallest remaining pair sits at i. Keys and values are swapped
                // together, so each pair stays intact.
                for (int i = 0; i < keys.Count; i++) {
                    for (int j = keys.Count - 1; j > i; j--) {
                        string previousKey = (string) keys[j - 1];
                        string currentKey = (string) keys[j];
                        string previousValue = (string) values[j - 1];
                        string currentValue = (string) values[j];
                        int order = string.CompareOrdinal(previousKey, currentKey);
                        if (order > 0 || (order == 0 && string.CompareOrdinal(previousValue, currentValue) > 0)) {
                            keys[j - 1] = currentKey;
                            values[j - 1] = currentValue;
                            keys[j] = previousKey;
                            values[j] = previousValue;
                        }
                    }
                }
                // An input that yields no pairs, such as "", produces "".
                for (int i = 0; i < keys.Count; i++) {
                    if (result.Length > 0) result += ",";
                    result = result + keys[i] + "=" + values[i];
                }
            }
            catch {
                // Any exception while parsing or decoding returns the original name. That covers a
                // null key or value from an unterminated quote and bad hex digits. A null name
                // also ends here and returns null.
                result = name;
            }
            return result;
        }

        /// <summary>
        /// Returns a context from the store that matches subject, trying strategies in order until
        /// one finds something. First it searches by the subject's encoded name, then it scans and
        /// compares each certificate's subject text. Last it searches by the subject string or, for
        /// "*", takes the first certificate, with a private key if required. If encoded bytes are
        /// given and differ from the result, a stored certificate with exactly those bytes replaces
        /// it. Throws NSSystemException when nothing is found.
        /// </summary>
        internal static unsafe nint FindMatchingCertificate(nint store, string subject, byte[] encoded, bool requirePrivateKey) {
            nsoftware.Sys.Internal.Public.CERT_CONTEXT* context = null;
            nsoftware.Sys.Internal.Public.CERT_CONTEXT* previous;
            // The 2001-char buffer holds 4002 bytes, and the blob advertises 2000 of them to
            // CertApi.CertStrToName. That call receives cbData by ref and writes the encoded name
            // into the pinned buffer.
            char[] encodedName = new char[2001];
            encodedName[0] = '\0';
            nsoftware.Sys.Internal.Public.CRYPT_BLOB nameBlob;
            fixed (char* encodedPtr = encodedName) {
                nameBlob.cbData = 2000;
                nameBlob.pbData = (IntPtr) (void*) encodedPtr;
                CertApi.CertStrToName(65537, subject, 2, IntPtr.Zero, nameBlob.pbData, ref nameBlob.cbData, IntPtr.Zero);
                // The stack blob points into the pinned buffer, so this first search must run
                // inside the fixed block while the encoded name stays in place.
                context = CertApi.CertFindCertificateInStore(store, 65537, 0, 131079, (IntPtr) (void*) (&nameBlob), null);
            }
            // Second strategy, which runs only when the encoded-name search found nothing.
            if (context == null) {
                previous = null;
                // The previous result passed as the last argument continues the scan after it;
                // null starts from the beginning.
                while ((context = CertApi.CertFindCertificateInStore(store, 65537, 0, 0, IntPtr.Zero, previous)) != null) {
                    char[] nameChars = new char[1001];
                    nameChars[0] = '\0';
                    bool matched;
                    fixed (char* namePtr = nameChars) {
                        // Each subject is rendered with the same name type as GetSubjectName. A
                        // failed conversion gives "" to compare against.
                        string name = CertApi.CertNameToStr((*context).dwCertEncodingType, ref (*(*context).pCertInfo).Subject, 536870915u, namePtr, nameChars.Length) != 0 ? new string(namePtr) : "";
                        // The raw comparison is tried first, then the comparison with both sides
                        // normalized. So "O=Org, CN=web" matches a stored "CN=web, O=Org" through
                        // either check. If this scan is reached, an empty subject matches the
                        // first certificate, because every string contains "".
                        matched = IsSubjectMatch(subject, name) || IsSubjectMatch(NormalizeDistinguishedName(subject), NormalizeDistinguishedName(name));
                    }
                    if (matched) break;
                    previous = context;
                }
            }
            // Third strategy, which runs only when both earlier ones found nothing.
            if (context == null) {
                nint findParameter = IntPtr.Zero;
                // A non-empty subject other than "*" is passed as null-terminated UTF-16 text with
                // a different find type. An empty subject skips both branches, leaving context
                // null.
                if (subject.Length > 0 && !subject.Equals("*")) {
                    fixed (char* subjectPtr = (subject + "\0").ToCharArray()) {
                        findParameter = (IntPtr) (void*) subjectPtr;
                        context = CertApi.CertFindCertificateInStore(store, 65537, 0, 524295, findParameter, null);
                    }
                }
                else if (subject.Equals("*")) {
                    previous = null;
                    // For "*" the scan stops at the first certificate when requirePrivateKey is
                    // false. Otherwise it stops at the first certificate whose property 6 reports
                    // a non-zero size.
                    while ((context = CertApi.CertFindCertificateInStore(store, 65537, 0, 0, findParameter, previous)) != null) {
                        if (!requirePrivateKey) break;
                        int size = 0;
                        // Called with a null buffer only to read the size. A size still at 0
                        // afterwards makes the scan move on.
                        nsoftware.Sys.Internal.Public.WinSSL.CertGetCertificateContextProperty((IntPtr) (void*) context, 6, IntPtr.Zero, ref size);
                        if (size > 0) break;
                        previous = context;
                    }
                }
            }
            // If the found certificate equals encoded byte for byte (length first, then each
            // byte), encoded is cleared so the replacement search below is skipped.
            if (context != null && encoded != null && encoded.Length > 0 && (long) (ulong) (*context).cbCertEncoded == encoded.Length) {
                bool same = true;
                for (int i = 0; same && i < (long) (ulong) (*context).cbCertEncoded; i++) {
                    same = (*context).pbCertEncoded[i] == encoded[i];
                }
                if (same) encoded = null;
            }
            // encoded names a preferred certificate. If no stored certificate has exactly these
            // bytes, the context found by subject is kept. If subject found nothing either, the
            // method throws below.
            if (encoded != null && encoded.Length > 0) {
                // The bytes are decoded into a temporary context so its encoding can be compared
                // with each stored certificate. If decoding fails, wanted is null and the loop
                // does not run.
                nsoftware.Sys.Internal.Public.CERT_CONTEXT* wanted = (nsoftware.Sys.Internal.Public.CERT_CONTEXT*) (void*)nsoftware.Sys.Internal.Public.WinSSL.CertCreateCertificateContext(65537, encoded, encoded.Length);
                nsoftware.Sys.Internal.Public.CERT_CONTEXT* candidate;
                previous = null;
                while (wanted != null && (candidate = CertApi.CertFindCertificateInStore(store, 65537, 0, 0, IntPtr.Zero, previous)) != null) {
                    // Lengths are compared first, so the byte loop runs only for candidates of
                    // equal size.
                    if ((*wanted).cbCertEncoded == (*candidate).cbCertEncoded) {
                        bool same = true;
                        for (int i = 0; same && i < (long) (ulong) (*wanted).cbCertEncoded; i++) {
                            same = (*wanted).pbCertEncoded[i] == (*candidate).pbCertEncoded[i];
                        }
                        if (same) {
                            // On a match the earlier subject-based context is freed and replaced,
                            // so the method returns only the matching context.
                            if (context != null) nsoftware.Sys.Internal.Public.WinSSL.CertFreeCertificateContext((IntPtr) (void*) context);
                            context = candidate;
                            break;
                        }
                    }
                    previous = candidate;
                }
                // The temporary context is freed whether or not a match was found.
                if (wanted != null) nsoftware.Sys.Internal.Public.WinSSL.CertFreeCertificateContext((IntPtr) (void*) wanted);
            }
            if (context == null) {
                throw new nsoftware.Sys.Internal.Public.NSSystemException("Cannot find specified certificate.");
            }
            return (IntPtr) (void*) context;
        }

        /// <summary>
        /// Scans the store for a certificate whose issuer text and serial number both equal the
        /// given strings exactly, using ordinal, case-sensitive equality. The issuer is rendered as
        /// in GetIssuerName. Throws NSSystemException when no certificate matches.
        /// </summary>
        internal static unsafe nint FindBySerialAndIssuer(nint store, string issuer, string serialNumber) {
            nsoftware.Sys.Internal.Public.CERT_CONTEXT* context;
            nsoftware.Sys.Internal.Public.CERT_CONTEXT* previous = null;
            while ((context = CertApi.CertFindCertificateInStore(store, 65537, 0, 0, IntPtr.Zero, previous)) != null) {
                string issuerName = "";
                char[] nameChars = new char[1001];
                fixed (char* namePtr = nameChars) {
                    if (CertApi.CertNameToStr((*context).dwCertEncodingType, ref (*(*context).pCertInfo).Issuer, 536870915u, namePtr, nameChars.Length) != 0) {
                        issuerName = new string(namePtr);
                    }
                }
                string serial = "";
                // Serial bytes are read from last to first, each as two uppercase hex digits, so
                // stored bytes 0A 01 FF give "FF010A". serialNumber must use the same form, with
                // no separators and no lowercase letters.
                byte* serialBytes = (byte*) (void*)(*(*context).pCertInfo).SerialNumber.pbData;
                for (int i = (*(*context).pCertInfo).SerialNumber.cbData - 1; i >= 0; i--) {
                    serial += serialBytes[i].ToString("X2");
                }
                if (issuerName.Equals(issuer) && serial.Equals(serialNumber)) break;
                previous = context;
            }
            if (context == null) {
                throw new nsoftware.Sys.Internal.Public.NSSystemException("Cannot find specified certificate.");
            }
            return (IntPtr) (void*) context;
        }

        /// <summary>
        /// Finds a certificate by a hash of its encoding. A 16- or 20-byte thumbprint goes to a
        /// native search with a hash blob. A 32-byte thumbprint is matched by hashing each
        /// certificate with SHA-256. Any other length throws before any search.
        /// </summary>
        internal static unsafe nint FindByThumbprint(nint store, byte[] thumbprint) {
            nsoftware.Sys.Internal.Public.CERT_CONTEXT* context = null;
            if (thumbprint.Length == 16 || thumbprint.Length == 20) {
                // The find type depends only on the length: 20 bytes uses 65536 and 16 bytes uses
                // 262144.
                int findType = thumbprint.Length == 20 ? 65536 : 262144;
                fixed (byte* hashPtr = thumbprint) {
                    nsoftware.Sys.Internal.Public.CRYPT_BLOB hashBlob;
                    hashBlob.cbData = thumbprint.Length;
                    hashBlob.pbData = (IntPtr) (void*) hashPtr;
                    // The hash blob points into the pinned thumbprint, so the search must finish
                    // inside the fixed block.
                    context = CertApi.CertFindCertificateInStore(store, 65537, 0, findType, (IntPtr) (void*) (&hashBlob), null);
                }
            }
            else if (thumbprint.Length == 32) {
                nsoftware.Sys.Internal.Public.CERT_CONTEXT* previous = null;
                System.Security.Cryptography.HashAlgorithm sha256 = System.Security.Cryptography.HashAlgorithm.Create("SHA256");
                while ((context = CertApi.CertFindCertificateInStore(store, 65537, 0, 0, IntPtr.Zero, previous)) != null) {
                    // Each certificate's bytes from GetEncoded are hashed in turn.
                    byte[] hash = sha256.ComputeHash(GetEncoded((IntPtr) (void*) context));
                    int matched = 0;
                    // Counts the matching leading bytes. Only a count equal to the thumbprint
                    // length, all 32 bytes, ends the scan.
                    while (matched < thumbprint.Length && thumbprint[matched] == hash[matched]) {
                        matched++;
                    }
                    if (matched == thumbprint.Length) break;
                    previous = context;
                }
            }
            else {
                throw new nsoftware.Sys.Internal.Public.NSSystemException("Unsupported thumbprint hash algorithm.");
            }
            // Reached when the native search returns null or the scan runs past the last
            // certificate.
            if (context == null) {
                throw new nsoftware.Sys.Internal.Public.NSSystemException("Cannot find specified certificate.");
            }
            return (IntPtr) (void*) context;
        }

        /// <summary>
        /// Copies the public key bytes into a managed array sized from cbData. A zero-length key
        /// gives an empty array.
        /// </summary>
        internal static unsafe byte[] GetPublicKeyBytes(nsoftware.Sys.Internal.Public.CERT_PUBLIC_KEY_INFO keyInfo) {
            byte[] result = new byte[keyInfo.PublicKey.cbData];
            fixed (byte* target = result) {
                NativeUtil.Copy(target, keyInfo.PublicKey.pbData, result.Length);
            }
            return result;
        }

        /// <summary>
        /// Same copy as GetPublicKeyBytes, applied to the algorithm parameters blob, which may be
        /// empty.
        /// </summary>
        internal static unsafe byte[] GetAlgorithmParametersBytes(nsoftware.Sys.Internal.Public.CERT_PUBLIC_KEY_INFO keyInfo) {
            byte[] result = new byte[keyInfo.Algorithm.Parameters.cbData];
            fixed (byte* target = result) {
                NativeUtil.Copy(target, (byte*) (void*)keyInfo.Algorithm.Parameters.pbData, result.Length);
            }
            return result;
        }

        /// <summary>
        /// Returns the extension count from the certificate info, or 0 for a null context or info
        /// pointer.
        /// </summary>
        internal static unsafe int GetExtensionCount(nint certContext) {
            nsoftware.Sys.Internal.Public.CERT_CONTEXT* context = (nsoftware.Sys.Internal.Public.CERT_CONTEXT*) (void*) (IntPtr) certContext;
            if (context == null || (*context).pCertInfo == null) {
                return 0;
            }
            return (int) (*(*context).pCertInfo).cExtension;
        }

        /// <summary>
        /// extensionPtr points at one native extension record, not at a certificate. The OID is
        /// returned as text and is not mapped through OidToAlgorithmName.
        /// </summary>
        internal static unsafe string GetExtensionOid(nint extensionPtr) {
            nsoftware.Sys.Internal.Public.CERT_EXTENSION* extension = (nsoftware.Sys.Internal.Public.CERT_EXTENSION*) (void*) (IntPtr) extensionPtr;
            return new string((*extension).pszObjId);
        }

        /// <summary>
        /// Copies the extension's raw value bytes, still encoded, into a new array of cbData bytes.
        /// </summary>
        internal static unsafe byte[] GetExtensionValue(nint extensionPtr) {
            nsoftware.Sys.Internal.Public.CERT_EXTENSION* extension = (nsoftware.Sys.Internal.Public.CERT_EXTENSION*) (void*) (IntPtr) extensionPtr;
            nsoftware.Sys.Internal.Public.CRYPT_BLOB blob = (*extension).Value;
            byte[] result = new byte[blob.cbData];
            fixed (byte* target = result) {
                NativeUtil.Copy(target, (byte*) (void*)blob.pbData, blob.cbData);
            }
            return result;
        }

        /// <summary>
        /// Returns the critical flag stored in the extension record.
        /// </summary>
        internal static unsafe bool IsExtensionCritical(nint extensionPtr) {
            nsoftware.Sys.Internal.Public.CERT_EXTENSION* extension = (nsoftware.Sys.Internal.Public.CERT_EXTENSION*) (void*) (IntPtr) extensionPtr;
            return (*extension).fCritical;
        }

        /// <summary>
        /// Reads certificate property 2 into a 1000-byte buffer and returns the container name from
        /// the structure at its start. size is passed by ref and starts at the buffer's capacity.
        /// Returns "" when the property call reports failure.
        /// </summary>
        internal static unsafe string GetKeyContainerName(nint certContext) {
            string name = "";
            int size = 1000;
            byte[] buffer = new byte[size];
            fixed (byte* data = buffer) {
                if (!CertApi.CertGetCertificateContextProperty((nsoftware.Sys.Internal.Public.CERT_CONTEXT*) (void*) (IntPtr) certContext, 2, (IntPtr) (void*) data, ref size)) {
                    return "";
                }
                CryptKeyProvInfo* info = (CryptKeyProvInfo*) data;
                // The string is built inside the fixed block, while the buffer is still pinned, so
                // the pointer read from the structure is used before the buffer can move.
                name = new string((*info).pwszContainerName);
            }
            return name;
        }

        internal static unsafe void ReleaseKeyContainers(nint store) {
            CryptKeyProvInfo info;
            nsoftware.Sys.Internal.Public.CERT_CONTEXT* context;
            int encodingType = 65537;
            // Always asks for the first certificate with no previous context. The loop ends only
            // because CertApi.CertDeleteCertificateFromStore, called on each certificate, makes the next call return a
            // different one or none. Without that, this would repeat forever.
            while ((context = CertApi.CertFindCertificateInStore(store, encodingType, 0, 0, IntPtr.Zero, null)) != null) {
                // Each certificate's property 2 is read into a 512-byte buffer, with size passed
                // by ref and starting at the buffer's capacity.
                int size = 512;
                nint provider = IntPtr.Zero;
                byte[] infoBuffer = new byte[size];
                fixed (byte* infoData = infoBuffer) {
                    if (CertApi.CertGetCertificateContextProperty(context, 2, (CryptKeyProvInfo*) infoData, ref size)) {
                        info = *(CryptKeyProvInfo*) infoData;
                        // The container name, provider name, provider type and flags all come from
                        // the stored structure, with 16 added to the flags.
                        nsoftware.Sys.Internal.Public.WinSSL.CryptAcquireContext.Invoke(ref provider, new string(info.pwszContainerName), new string(info.pwszProvName), info.dwProvType, info.dwFlags | 16u);
                    }
                }
                // Runs for every certificate found, whether or not it had the property, so
                // certificates without key data are removed too.
                CertApi.CertDeleteCertificateFromStore(context);
            }
        }

        /// <summary>
        /// Reads property 11 into a 1000-byte buffer and returns it as text up to the first null
        /// char. Returns "" when the call fails.
        /// </summary>
        internal static unsafe string GetFriendlyName(nint certContext) {
            string name = "";
            int size = 1000;
            byte[] buffer = new byte[size];
            fixed (byte* data = buffer) {
                if (!CertApi.CertGetCertificateContextProperty((nsoftware.Sys.Internal.Public.CERT_CONTEXT*) (void*) (IntPtr) certContext, 11, (IntPtr) (void*) data, ref size)) {
                    return "";
                }
                // A reported size of 0 leaves name as "".
                if (size > 0) name = new string((char*) data);
            }
            return name;
        }

        /// <summary>
        /// Opens an in-memory store from the given bytes with provider type 5 and returns its
        /// handle. A zero handle becomes an NSSystemException carrying the last error text.
        /// </summary>
        internal static unsafe nint OpenP7bStore(byte[] data) {
            nint store = IntPtr.Zero;
            fixed (byte* dataPtr = data) {
                nsoftware.Sys.Internal.Public.CRYPT_BLOB blob;
                blob.cbData = data.Length;
                blob.pbData = (IntPtr) (void*) dataPtr;
                // The blob points into the pinned data array, so the store is opened while data
                // stays fixed.
                store = nsoftware.Sys.Internal.Public.WinSSL.CertOpenStore(5, 65537, IntPtr.Zero, 0, blob);
            }
            if (store == IntPtr.Zero) {
                string message = "Cannot open P7B certificate store: " + ErrorText.LastErrorMessage();
                throw new nsoftware.Sys.Internal.Public.NSSystemException(message);
            }
            return store;
        }

        /// <summary>
        /// Pins data, wraps it in a blob and imports it through OpenStore, so the import finishes
        /// before the bytes can move.
        /// </summary>
        internal static unsafe nint OpenStoreFromBytes(byte[] data, string password, bool persistKeys) {
            nint store = IntPtr.Zero;
            fixed (byte* dataPtr = data) {
                nsoftware.Sys.Internal.Public.CRYPT_BLOB blob;
                blob.cbData = data.Length;
                blob.pbData = (IntPtr) (void*) dataPtr;
                store = OpenStore(blob, password, persistKeys);
            }
            return store;
        }

        /// <summary>
        /// Imports with persistKeys true, so no extra flag bit is added and the flag sets are 1 and
        /// then 33.
        /// </summary>
        internal static nint OpenStoreDefault(nsoftware.Sys.Internal.Public.CRYPT_BLOB blob, string password) {
            return OpenStore(blob, password, true);
        }

        /// <summary>
        /// Imports a PFX blob in up to four attempts and returns the first non-zero store. The
        /// caller must keep blob.pbData valid for the whole call.
        /// </summary>
        internal static unsafe nint OpenStore(nsoftware.Sys.Internal.Public.CRYPT_BLOB blob, string password, bool persistKeys) {
            // With persistKeys false each flag set also gets 32768, so the attempts use 32769 and
            // then 32801.
            uint extraFlags = (uint) (persistKeys ? 0 : 32768);
            uint[] flagSets = new uint[] { 1u | extraFlags, 33u | extraFlags };
            nint store = IntPtr.Zero;
            // The loop stops at the first non-zero store, so later flag sets are tried only after
            // earlier ones fail.
            for (int i = 0; store == IntPtr.Zero && i < flagSets.Length; i++) {
                store = CertApi.PFXImportCertStore(&blob, password, flagSets[i]);
                // An empty password is retried as null under the same flag set before moving on.
                // With "" the order is: flags 1 with "", flags 1 with null, flags 33 with "",
                // flags 33 with null. A null or non-empty password gets one try per flag set.
                if (password != null && password.Length == 0 && store == IntPtr.Zero) {
                    store = CertApi.PFXImportCertStore(&blob, null, flagSets[i]);
                }
            }
            // The message uses the last error left by the final failed attempt.
            if (store == IntPtr.Zero) {
                string message = "Cannot open certificate store: " + ErrorText.LastErrorMessage();
                throw new nsoftware.Sys.Internal.Public.NSSystemException(message);
            }
            return store;
        }

        /// <summary>
        /// Same import loop as OpenStore, but the caller supplies the extra flag bits directly;
        /// extraFlags 0 behaves like OpenStoreDefault.
        /// </summary>
        internal static unsafe nint OpenStoreWithFlags(byte[] data, string password, uint extraFlags) {
            nint store = IntPtr.Zero;
            fixed (byte* dataPtr = data) {
                nsoftware.Sys.Internal.Public.CRYPT_BLOB blob;
                blob.cbData = data.Length;
                blob.pbData = (IntPtr) (void*) dataPtr;
                uint[] flagSets = new uint[] { 1u | extraFlags, 33u | extraFlags };
                for (int i = 0; store == IntPtr.Zero && i < flagSets.Length; i++) {
                    store = CertApi.PFXImportCertStore(&blob, password, flagSets[i]);
                    if (password != null && password.Length == 0 && store == IntPtr.Zero) {
                        store = CertApi.PFXImportCertStore(&blob, null, flagSets[i]);
                    }
                }
                if (store == IntPtr.Zero) {
                    string message = "Cannot open certificate store: " + ErrorText.LastErrorMessage();
                    throw new nsoftware.Sys.Internal.Public.NSSystemException(message);
                }
                // The store is returned from inside the fixed block, after every attempt on the
                // pinned bytes is done.
                return store;
            }
        }

        /// <summary>
        /// Frees any handle passed in, then acquires a new credential handle for the given package.
        /// Direction sets the use value and the flag bits. When both bits of 12288 are set in
        /// protocols, it fills a version 5 credential with TLS parameters listing the disabled
        /// protocols. Otherwise it fills a version 4 credential with the enabled protocols, a
        /// minimum strength and an optional algorithm list. On failure the new handle is freed and
        /// NSSystemException is thrown.
        /// </summary>
        internal static unsafe nsoftware.Sys.Internal.Public.SecHandle AcquireCredentials(int protocols, bool outbound, bool bidirectional, bool useDefaultCredentials, int minimumStrength, string cipherList, string package, nint certContext, nsoftware.Sys.Internal.Public.SecHandle handle) {
            SchannelCredential credential = default(SchannelCredential);
            SchannelCredentialEx legacyCredential = default(SchannelCredentialEx);
            ulong expiry = 0;
            int status;
            SchannelPolicy parameters;
            nsoftware.Sys.Internal.Public.CERT_CONTEXT* certificate;
            nsoftware.Sys.Internal.Public.CERT_CONTEXT** certificates;
            // A non-null incoming handle is released first, so the caller must not use it again,
            // whether or not the new acquisition succeeds.
            if (handle != null) {
                nsoftware.Sys.Internal.Public.SecurityBase.FreeCredentialsHandle(handle);
                handle = null;
            }
            handle = new nsoftware.Sys.Internal.Public.SecHandle();
            // Outbound use gives 2. Inbound use gives 3 when bidirectional and 1 otherwise.
            int credentialUse = 2;
            if (!outbound) {
                credentialUse = bidirectional ? 3 : 1;
            }
            // Flags start at 64 for default credentials and at 16 otherwise. Outbound use adds 8,
            // so outbound without default credentials gives 24, and inbound gives 16 or 64.
            uint flags = useDefaultCredentials ? 64u : 16u;
            if (credentialUse == 2) {
                flags |= 8u;
            }
            // Both bits must be set; a protocols value with only one of them takes the version 4
            // branch.
            if ((protocols & 12288) == 12288) {
                uint allProtocols = 16380u;
                credential.dwCredFormat = 0u;
                credential.cCreds = 0u;
                credential.paCred = null;
                credential.hRootStore = null;
                credential.cMappers = 0u;
                credential.aphMappers = null;
                credential.dwSessionLifespan = 0u;
                credential.cTlsParameters = 0u;
                credential.pTlsParameters = null;
                credential.dwVersion = 5u;
                credential.dwFlags = flags;
                // The certificate is attached only when certContext is non-zero. Otherwise cCreds
                // stays 0 and paCred stays null.
                if (certContext != IntPtr.Zero) {
                    certificate = (nsoftware.Sys.Internal.Public.CERT_CONTEXT*) (void*) (IntPtr) certContext;
                    // paCred points at the local certificate variable, which stays valid only
                    // until the method returns. The acquire call below uses it within that time.
                    certificates = &certificate;
                    if (certificate != null) {
                        credential.cCreds = 1u;
                        credential.paCred = certificates;
                    }
                }
                credential.cTlsParameters = 1u;
                // The pointer is stored before the parameter fields are filled, and every field is
                // set before the acquire call reads them.
                credential.pTlsParameters = &parameters;
                parameters.pDisabledCrypto = null;
                // The disabled protocols are the bits of 16380 that are not in protocols. For
                // example, protocols 12288 gives 16380 & ~12288 = 4092.
                parameters.grbitDisabledProtocols = allProtocols & (uint) ~protocols;
                parameters.cAlpnIds = 0u;
                parameters.rgstrAlpnIds = IntPtr.Zero;
                parameters.dwFlags = flags;
                // This branch does not read cipherList or minimumStrength. Only the protocol mask,
                // the flags and the certificate shape the request.
                status = nsoftware.Sys.Internal.Public.SecurityBase.AcquireCredentialsHandle(null, package, credentialUse, null, &credential, 0u, 0u, handle, &expiry);
            }
            else {
                legacyCredential.hRootStore = null;
                legacyCredential.cCreds = 0u;
                legacyCredential.cMappers = 0u;
                legacyCredential.cSupportedAlgs = 0u;
                legacyCredential.dwMaximumCipherStrength = 0;
                legacyCredential.dwSessionLifespan = 0u;
                legacyCredential.aphMappers = null;
                legacyCredential.paCred = null;
                legacyCredential.palgSupportedAlgs = null;
                legacyCredential.dwCredFormat = 0u;
                legacyCredential.dwVersion = 4u;
                legacyCredential.grbitEnabledProtocols = protocols;
                legacyCredential.dwFlags = flags;
                legacyCredential.dwMinimumCipherStrength = minimumStrength;
                // Same certificate handling as in the version 5 branch.
                if (certContext != IntPtr.Zero) {
                    certificate = (nsoftware.Sys.Internal.Public.CERT_CONTEXT*) (void*) (IntPtr) certContext;
                    certificates = &certificate;
                    if (certificate != null) {
                        legacyCredential.cCreds = 1u;
                        legacyCredential.paCred = certificates;
                    }
                }
                uint[] algorithmIds = null;
                // An empty list or "*" leaves algorithmIds null, so no algorithm restriction is
                // sent. cipherList must not be null here.
                if (cipherList.Length > 0 && !cipherList.Equals("*")) {
                    string[] entries = cipherList.Split(new char[] { ';' });
                    System.Collections.ArrayList ids = new System.Collections.ArrayList();
                    // The whole list is parsed one way. If "CALG_" appears anywhere, in any case,
                    // every entry is looked up by name, and any entry that is not a known name,
                    // including a hex number, is dropped.
                    bool byName = cipherList.ToUpper().IndexOf("CALG_", StringComparison.Ordinal) >= 0;
                    foreach (string entry in entries) {
                        if (!byName) {
                            // Hex entries may carry a lowercase "0x" prefix. "0x6610;6801" yields
                            // 26128 and 26625, the values TryGetAlgorithmId gives for CALG_AES_256
                            // and CALG_RC4. A malformed entry makes uint.Parse throw
                            // FormatException out of this method.
                            ids.Add(uint.Parse(entry.StartsWith("0x", StringComparison.Ordinal) ? entry.Substring(2) : entry, System.Globalization.NumberStyles.HexNumber));
                        }
                        else {
                            uint algorithmId = 0u;
                            // Each name is trimmed and uppercased before the lookup, so " calg_aes
                            // " resolves as well.
                            if (TryGetAlgorithmId(entry.Trim().ToUpper(), ref algorithmId)) ids.Add(algorithmId);
                        }
                    }
                    // When no name is known the array is empty, and the count set here is 0.
                    algorithmIds = (uint[]) ids.ToArray(typeof(uint));
                    legacyCredential.cSupportedAlgs = (uint) algorithmIds.Length;
                }
                // The algorithm array is pinned only for the duration of the acquire call. A null
                // array leaves palgSupportedAlgs null and cSupportedAlgs at 0.
                fixed (uint* algorithms = algorithmIds) {
                    legacyCredential.palgSupportedAlgs = algorithms;
                    status = nsoftware.Sys.Internal.Public.SecurityBase.AcquireCredentialsHandle(null, package, credentialUse, null, &legacyCredential, 0u, 0u, handle, &expiry);
                }
            }
            // Any non-zero status frees the new handle and throws with that status's message, so
            // the caller gets no handle back.
            if (status != 0) {
                if (handle != null) {
                    nsoftware.Sys.Internal.Public.SecurityBase.FreeCredentialsHandle(handle);
                    handle = null;
                }
                string message = "Could not acquire security credentials: " + ErrorText.MessageFor(status);
                throw new nsoftware.Sys.Internal.Public.NSSystemException(message);
            }
            return handle;
        }

        /// <summary>
        /// Maps an OID string to a fixed label by exact match, for example "1.2.840.113549.1.1.11"
        /// to "RSA_SHA256RSA". Any OID not listed is returned unchanged.
        /// </summary>
        internal static string OidToAlgorithmName(string oid) {
            switch (oid) {
                case "1.2.840.113549": return "RSA";
                case "1.2.840.113549.1": return "PKCS";
                case "1.2.840.113549.2": return "RSA_HASH";
                case "1.2.840.113549.3": return "RSA_ENCRYPT";
                case "1.2.840.113549.1.1": return "PKCS_1";
                case "1.2.840.113549.1.2": return "PKCS_2";
                case "1.2.840.113549.1.3": return "PKCS_3";
                case "1.2.840.113549.1.4": return "PKCS_4";
                case "1.2.840.113549.1.5": return "PKCS_5";
                case "1.2.840.113549.1.6": return "PKCS_6";
                case "1.2.840.113549.1.7": return "PKCS_7";
                case "1.2.840.113549.1.8": return "PKCS_8";
                case "1.2.840.113549.1.9": return "PKCS_9";
                case "1.2.840.113549.1.10": return "PKCS_10";
                case "1.2.840.113549.1.12": return "PKCS_12";
                case "1.2.840.113549.1.1.2": return "RSA_MD2";
                case "1.2.840.113549.1.1.3": return "RSA_MD4";
                case "1.2.840.113549.1.1.4": return "RSA_MD5";
                case "1.2.840.113549.1.1.1": return "RSA_RSA";
                case "1.2.840.113549.1.1.5": return "RSA_SHA1RSA";
                case "1.2.840.113549.1.1.6": return "RSA_SETOAEP_RSA";
                case "1.2.840.113549.1.1.11": return "RSA_SHA256RSA";
                case "1.2.840.113549.1.1.12": return "RSA_SHA384RSA";
                case "1.2.840.113549.1.1.13": return "RSA_SHA512RSA";
                case "1.2.840.113549.1.1.14": return "RSA_SHA224RSA";
                case "1.2.840.113549.1.3.1": return "RSA_DH";
                case "1.2.840.113549.1.7.1": return "RSA_data";
                case "1.2.840.113549.1.7.2": return "RSA_signedData";
                case "1.2.840.113549.1.7.3": return "RSA_envelopedData";
                case "1.2.840.113549.1.7.4": return "RSA_signEnvData";
                case "1.2.840.113549.1.7.5": return "RSA_digestedData";
                case "1.2.840.113549.1.7.6": return "RSA_encryptedData";
                case "1.2.840.113549.1.9.1": return "RSA_emailAddr";
                case "1.2.840.113549.1.9.2": return "RSA_unstructName";
                case "1.2.840.113549.1.9.3": return "RSA_contentType";
                case "1.2.840.113549.1.9.4": return "RSA_messageDigest";
                case "1.2.840.113549.1.9.5": return "RSA_signingTime";
                case "1.2.840.113549.1.9.6": return "RSA_counterSign";
                case "1.2.840.113549.1.9.7": return "RSA_challengePwd";
                case "1.2.840.113549.1.9.8": return "RSA_unstructAddr";
                case "1.2.840.113549.1.9.9": return "RSA_extCertAttrs";
                case "1.2.840.113549.1.9.15": return "RSA_SMIMECapabilities";
                case "1.2.840.113549.1.9.15.1": return "RSA_preferSignedData";
                case "1.2.840.113549.3.2": return "RSA_RC2CBC";
                case "1.2.840.113549.3.4": return "RSA_RC4";
                case "1.2.840.113549.3.7": return "RSA_DES_EDE3_CBC";
                case "1.2.840.113549.3.9": return "RSA_RC5_CBCPad";
                case "1.2.840.10046": return "ANSI_x942";
                case "1.2.840.10046.2.1": return "ANSI_x942_DH";
                case "1.2.840.10040": return "X957";
                case "1.2.840.10040.4.1": return "X957_DSA";
                case "1.2.840.10040.4.3": return "DATA_STRUCTURE";
                case "2.5": return "DS";
                case "2.5.8": return "DSALG";
                case "2.5.8.1": return "DSALG_CRPT";
                case "2.5.8.2": return "DSALG_HASH";
                case "2.5.8.3": return "DSALG_SIGN";
                case "2.5.8.1.1": return "DSALG_RSA";
                case "1.3.14": return "OIW";
                case "1.3.14.3.2": return "OIWSEC";
                case "1.3.14.3.2.2": return "OIWSEC_md4RSA";
                case "1.3.14.3.2.3": return "OIWSEC_md5RSA";
                case "1.3.14.3.2.4": return "OIWSEC_md4RSA2";
                case "1.3.14.3.2.6": return "OIWSEC_desECB";
                case "1.3.14.3.2.7": return "OIWSEC_desCBC";
                case "1.3.14.3.2.8": return "OIWSEC_desOFB";
                case "1.3.14.3.2.9": return "OIWSEC_desCFB";
                case "1.3.14.3.2.10": return "OIWSEC_desMAC";
                case "1.3.14.3.2.11": return "OIWSEC_rsaSign";
                case "1.3.14.3.2.12": return "OIWSEC_dsa";
                case "1.3.14.3.2.13": return "OIWSEC_shaDSA";
                case "1.3.14.3.2.14": return "OIWSEC_mdc2RSA";
                case "1.3.14.3.2.15": return "OIWSEC_shaRSA";
                case "1.3.14.3.2.16": return "OIWSEC_dhCommMod";
                case "1.3.14.3.2.17": return "OIWSEC_desEDE";
                case "1.3.14.3.2.18": return "OIWSEC_sha";
                case "1.3.14.3.2.19": return "OIWSEC_mdc2";
                case "1.3.14.3.2.20": return "OIWSEC_dsaComm";
                case "1.3.14.3.2.21": return "OIWSEC_dsaCommSHA";
                case "1.3.14.3.2.22": return "OIWSEC_rsaXchg";
                case "1.3.14.3.2.23": return "OIWSEC_keyHashSeal";
                case "1.3.14.3.2.24": return "OIWSEC_md2RSASign";
                case "1.3.14.3.2.25": return "OIWSEC_md5RSASign";
                case "1.3.14.3.2.26": return "OIWSEC_sha1";
                case "1.3.14.3.2.27": return "OIWSEC_dsaSHA1";
                case "1.3.14.3.2.28": return "OIWSEC_dsaCommSHA1";
                case "1.3.14.3.2.29": return "OIWSEC_sha1RSASign";
                case "1.3.14.7.2": return "OIWDIR";
                case "1.3.14.7.2.1": return "OIWDIR_CRPT";
                case "1.3.14.7.2.2": return "OIWDIR_HASH";
                case "1.3.14.7.2.3": return "OIWDIR_SIGN";
                case "1.3.14.7.2.2.1": return "OIWDIR_md2";
                case "1.3.14.7.2.3.1": return "OIWDIR_md2RSA";
                case "2.16.840.1.101.2.1": return "INFOSEC";
                case "2.16.840.1.101.2.1.1.1": return "INFOSEC_sdnsSignature";
                case "2.16.840.1.101.2.1.1.2": return "INFOSEC_mosaicSignature";
                case "2.16.840.1.101.2.1.1.3": return "INFOSEC_sdnsConfidentiality";
                case "2.16.840.1.101.2.1.1.4": return "INFOSEC_mosaicConfidentiality";
                case "2.16.840.1.101.2.1.1.5": return "INFOSEC_sdnsIntegrity";
                case "2.16.840.1.101.2.1.1.6": return "INFOSEC_mosaicIntegrity";
                case "2.16.840.1.101.2.1.1.7": return "INFOSEC_sdnsTokenProtection";
                case "2.16.840.1.101.2.1.1.8": return "INFOSEC_mosaicTokenProtection";
                case "2.16.840.1.101.2.1.1.9": return "INFOSEC_sdnsKeyManagement";
                case "2.16.840.1.101.2.1.1.10": return "INFOSEC_mosaicKeyManagement";
                case "2.16.840.1.101.2.1.1.11": return "INFOSEC_sdnsKMandSig";
                case "2.16.840.1.101.2.1.1.12": return "INFOSEC_mosaicKMandSig";
                case "2.16.840.1.101.2.1.1.13": return "INFOSEC_SuiteASignature";
                case "2.16.840.1.101.2.1.1.14": return "INFOSEC_SuiteAConfidentiality";
                case "2.16.840.1.101.2.1.1.15": return "INFOSEC_SuiteAIntegrity";
                case "2.16.840.1.101.2.1.1.16": return "INFOSEC_SuiteATokenProtection";
                case "2.16.840.1.101.2.1.1.17": return "INFOSEC_SuiteAKeyManagement";
                case "2.16.840.1.101.2.1.1.18": return "INFOSEC_SuiteAKMandSig";
                case "2.16.840.1.101.2.1.1.19": return "INFOSEC_mosaicUpdatedSig";
                case "2.16.840.1.101.2.1.1.20": return "INFOSEC_mosaicKMandUpdSig";
                case "2.16.840.1.101.2.1.1.21": return "INFOSEC_mosaicUpdatedInteg";
                case "1.2.840.10045.2.1": return "IdEcPublicKey";
                default: return oid;
            }
        }

        /// <summary>
        /// Reports whether subject occurs in name as an ordinal substring, either as written or
        /// with its comma-separated parts in reverse order. Reversing "CN=web, O=Org" gives "O=Org,
        /// CN=web", so one call finds the subject in names listed in either order.
        /// </summary>
        internal static bool IsSubjectMatch(string subject, string name) {
            // An empty subject matches any name, because IndexOf with "" returns 0.
            if (name.IndexOf(subject, StringComparison.Ordinal) >= 0) {
                return true;
            }
            System.Text.StringBuilder reversed = new System.Text.StringBuilder();
            int position = 0;
            bool inQuotes = false;
            // Each part's chars are inserted at position. A comma outside quotes resets position
            // to 0 and puts ", " at the front, so the next part is written ahead of everything
            // built so far. Spaces at the start of a part are skipped. Tracing "CN=web, O=Org":
            // "CN=web" becomes ", CN=web", then "O=Org" is inserted in front of it.
            foreach (char ch in subject) {
                if (position == 0 && ch == ' ') {
                    continue;
                }
                if (!inQuotes && ch == ',') {
                    position = 0;
                    reversed.Insert(0, ", ");
                }
                else {
                    // A quote toggles inQuotes, so a comma inside a quoted value is copied as an
                    // ordinary char instead of splitting the part.
                    if (ch == '"') inQuotes = !inQuotes;
                    reversed.Insert(position++, ch);
                }
            }
            // Parts are joined by ", ", so the reversed form only matches names that use exactly
            // that separator.
            return name.IndexOf(reversed.ToString(), StringComparison.Ordinal) >= 0;
        }

        /// <summary>
        /// Looks up an algorithm name, trimmed and uppercased, in a fixed table. Returns true and
        /// sets algorithmId on a match. Returns false and leaves algorithmId unchanged otherwise.
        /// </summary>
        internal static bool TryGetAlgorithmId(string name, ref uint algorithmId) {
            switch (name.Trim().ToUpper()) {
                case "CALG_3DES": algorithmId = 26115u; return true;
                case "CALG_3DES_112": algorithmId = 26121u; return true;
                case "CALG_AES": algorithmId = 26129u; return true;
                case "CALG_AES_128": algorithmId = 26126u; return true;
                case "CALG_AES_192": algorithmId = 26127u; return true;
                case "CALG_AES_256": algorithmId = 26128u; return true;
                case "CALG_AGREEDKEY_ANY": algorithmId = 43523u; return true;
                case "CALG_CYLINK_MEK": algorithmId = 26124u; return true;
                case "CALG_DES": algorithmId = 26113u; return true;
                case "CALG_DESX": algorithmId = 26116u; return true;
                case "CALG_DH_EPHEM": algorithmId = 43522u; return true;
                case "CALG_DH_SF": algorithmId = 43521u; return true;
                case "CALG_DSS_SIGN": algorithmId = 8704u; return true;
                case "CALG_ECDH": algorithmId = 43525u; return true;
                case "CALG_ECDH_EPHEM": algorithmId = 44550u; return true;
                case "CALG_ECDSA": algorithmId = 8707u; return true;
                case "CALG_ECMQV": algorithmId = 40961u; return true;
                case "CALG_HASH_REPLACE_OWF": algorithmId = 32779u; return true;
                case "CALG_HUGHES_MD5": algorithmId = 40963u; return true;
                case "CALG_HMAC": algorithmId = 32777u; return true;
                case "CALG_KEA_KEYX": algorithmId = 43524u; return true;
                case "CALG_MAC": algorithmId = 32773u; return true;
                case "CALG_MD2": algorithmId = 32769u; return true;
                case "CALG_MD4": algorithmId = 32770u; return true;
                case "CALG_MD5": algorithmId = 32771u; return true;
                case "CALG_NO_SIGN": algorithmId = 8192u; return true;
                case "CALG_OID_INFO_CNG_ONLY": algorithmId = uint.MaxValue; return true;
                case "CALG_OID_INFO_PARAMETERS": algorithmId = 4294967294u; return true;
                case "CALG_PCT1_MASTER": algorithmId = 19460u; return true;
                case "CALG_RC2": algorithmId = 26114u; return true;
                case "CALG_RC4": algorithmId = 26625u; return true;
                case "CALG_RC5": algorithmId = 26125u; return true;
                case "CALG_RSA_KEYX": algorithmId = 41984u; return true;
                case "CALG_RSA_SIGN": algorithmId = 9216u; return true;
                case "CALG_SCHANNEL_ENC_KEY": algorithmId = 19463u; return true;
                case "CALG_SCHANNEL_MAC_KEY": algorithmId = 19459u; return true;
                case "CALG_SCHANNEL_MASTER_HASH": algorithmId = 19458u; return true;
                case "CALG_SEAL": algorithmId = 26626u; return true;
                // CALG_SHA and CALG_SHA1 are aliases for the same value.
                case "CALG_SHA":
                case "CALG_SHA1": algorithmId = 32772u; return true;
                case "CALG_SHA_256": algorithmId = 32780u; return true;
                case "CALG_SHA_384": algorithmId = 32781u; return true;
                case "CALG_SHA_512": algorithmId = 32782u; return true;
                case "CALG_SKIPJACK": algorithmId = 26122u; return true;
                case "CALG_SSL2_MASTER": algorithmId = 19461u; return true;
                case "CALG_SSL3_MASTER": algorithmId = 19457u; return true;
                case "CALG_SSL3_SHAMD5": algorithmId = 32776u; return true;
                case "CALG_TEK": algorithmId = 26123u; return true;
                case "CALG_TLS1_MASTER": algorithmId = 19462u; return true;
                case "CALG_TLS1PRF": algorithmId = 32778u; return true;
                default: return false;
            }
        }

        /// <summary>
        /// Imports key bytes as a "PKCS8_PRIVATEKEY" blob into the provider named in the call,
        /// under keyName. It then sets the export policy to 3 and the key usage to keyUsage, and
        /// finalizes the key. A null or empty name, null data or a keyLength of 0 returns without
        /// doing anything. Each native failure throws NSSystemException.
        /// </summary>
        internal static unsafe void ImportKeyToStorage(string keyName, byte[] keyData, int keyLength, uint flags, int keyUsage) {
            if (keyName == null || keyName.Length == 0 || keyLength == 0 || keyData == null) {
                return;
            }
            nint provider = IntPtr.Zero;
            nint key = IntPtr.Zero;
            uint exportPolicy = 3u;
            // Bit 1024 is added to the caller's flags before the import.
            flags |= 1024u;
            try {
                fixed (char* namePtr = (keyName + "\0").ToCharArray()) {
                    nsoftware.Sys.Internal.Public.BCryptBuffer[] buffers = new nsoftware.Sys.Internal.Public.BCryptBuffer[1];
                    buffers[0].BufferType = 45u;
                    buffers[0].pvBuffer = (IntPtr) (void*) namePtr;
                    // The buffer holds the name as UTF-16 plus its null terminator, at 2 bytes per
                    // char plus 2, so "key1" takes 10 bytes.
                    buffers[0].cbBuffer = (uint) (keyName.Length * 2 + 2);
                    fixed (nsoftware.Sys.Internal.Public.BCryptBuffer* buffersPtr = buffers) {
                        nsoftware.Sys.Internal.Public.NCryptBufferDesc descriptor = default(nsoftware.Sys.Internal.Public.NCryptBufferDesc);
                        descriptor.ulVersion = 0u;
                        descriptor.pBuffers = buffersPtr;
                        descriptor.cBuffers = 1u;
                        // The provider is opened inside the try, so the finally block frees it
                        // even if a later step throws.
                        uint status = nsoftware.Sys.Internal.Public.WinSSL.NCryptOpenStorageProvider(ref provider, "Microsoft Software Key Storage Provider");
                        if (status != 0u) {
                            throw new nsoftware.Sys.Internal.Public.NSSystemException("Could not open storage provider: " + ErrorText.MessageFor((int) status));
                        }
                        // keyLength is passed as the blob size, separately from keyData's own
                        // length.
                        status = nsoftware.Sys.Internal.Public.WinSSL.NCryptImportKey(provider, IntPtr.Zero, "PKCS8_PRIVATEKEY", &descriptor, ref key, keyData, keyLength, (int) flags);
                        if (status != 0u) {
                            throw new nsoftware.Sys.Internal.Public.NSSystemException("Could not import key: " + ErrorText.MessageFor((int) status));
                        }
                        // The properties are set after the import and before NCryptFinalizeKey,
                        // which comes last. Each value is 4 bytes from BitConverter, in the
                        // machine's byte order.
                        status = nsoftware.Sys.Internal.Public.WinSSL.NCryptSetProperty.Invoke(key, "Export Policy", BitConverter.GetBytes(exportPolicy), 4, 2147483648u);
                        if (status != 0u) {
                            throw new nsoftware.Sys.Internal.Public.NSSystemException("Could not set export policy property : " + ErrorText.MessageFor((int) status));
                        }
                        status = nsoftware.Sys.Internal.Public.WinSSL.NCryptSetProperty.Invoke(key, "Key Usage", BitConverter.GetBytes(keyUsage), 4, 2147483648u);
                        if (status != 0u) {
                            throw new nsoftware.Sys.Internal.Public.NSSystemException("Could not set key usage property : " + ErrorText.MessageFor((int) status));
                        }
                        status = nsoftware.Sys.Internal.Public.WinSSL.NCryptFinalizeKey(key, 0);
                        if (status != 0u) {
                            throw new nsoftware.Sys.Internal.Public.NSSystemException("Could not finalize the key : " + ErrorText.MessageFor((int) status));
                        }
                    }
                }
            }
            finally {
                // Each handle is freed only if it was obtained, so a failure in an early step
                // frees just what exists.
                if (key != IntPtr.Zero) nsoftware.Sys.Internal.Public.WinSSL.NCryptFreeObject(key);
                if (provider != IntPtr.Zero) nsoftware.Sys.Internal.Public.WinSSL.NCryptFreeObject(provider);
            }
        }

        /// <summary>
        /// Opens keyName in the named provider and exports it as a "PKCS8_PRIVATEKEY" blob. The
        /// handles are freed on every path.
        /// </summary>
        internal static byte[] ExportKey(string keyName) {
            nint provider = IntPtr.Zero;
            nint key = IntPtr.Zero;
            try {
                uint status = nsoftware.Sys.Internal.Public.WinSSL.NCryptOpenStorageProvider(ref provider, "Microsoft Software Key Storage Provider");
                if (status != 0u) {
                    throw new nsoftware.Sys.Internal.Public.NSSystemException("Could not open storage provider: " + ErrorText.MessageFor((int) status));
                }
                // The key is opened with flags 0 here, while DeleteKey passes its caller's flags
                // through.
                status = nsoftware.Sys.Internal.Public.WinSSL.NCryptOpenKey(provider, ref key, keyName, 0, 0);
                if (status != 0u) {
                    throw new nsoftware.Sys.Internal.Public.NSSystemException("Could not open key: " + ErrorText.MessageFor((int) status));
                }
                // The buffer is fixed at 12000 bytes, and any non-zero export status throws.
                byte[] buffer = new byte[12000];
                int length = 0;
                status = nsoftware.Sys.Internal.Public.WinSSL.NCryptExportKey.Invoke(key, IntPtr.Zero, "PKCS8_PRIVATEKEY", IntPtr.Zero, buffer, buffer.Length, out length, 0);
                if (status != 0u) {
                    throw new nsoftware.Sys.Internal.Public.NSSystemException("Could not export key: " + ErrorText.MessageFor((int) status));
                }
                // length comes from the export call, and only that many bytes are copied out.
                byte[] result = new byte[length];
                Array.Copy(buffer, 0, result, 0, length);
                return result;
            }
            finally {
                if (key != IntPtr.Zero) nsoftware.Sys.Internal.Public.WinSSL.NCryptFreeObject(key);
                if (provider != IntPtr.Zero) nsoftware.Sys.Internal.Public.WinSSL.NCryptFreeObject(provider);
            }
        }

        /// <summary>
        /// Opens keyName with the given flags and deletes it. Each failed step throws
        /// NSSystemException.
        /// </summary>
        internal static void DeleteKey(string keyName, uint flags) {
            nint provider = IntPtr.Zero;
            nint key = IntPtr.Zero;
            try {
                uint status = nsoftware.Sys.Internal.Public.WinSSL.NCryptOpenStorageProvider(ref provider, "Microsoft Software Key Storage Provider");
                if (status != 0u) {
                    throw new nsoftware.Sys.Internal.Public.NSSystemException("Could not open storage provider: " + ErrorText.MessageFor((int) status));
                }
                status = nsoftware.Sys.Internal.Public.WinSSL.NCryptOpenKey(provider, ref key, keyName, 0, (int) flags);
                if (status != 0u) {
                    throw new nsoftware.Sys.Internal.Public.NSSystemException("Could not open key: " + ErrorText.MessageFor((int) status));
                }
                status = nsoftware.Sys.Internal.Public.WinSSL.NCryptDeleteKey(key, 0);
                if (status != 0u) {
                    throw new nsoftware.Sys.Internal.Public.NSSystemException("Could not delete key: " + ErrorText.MessageFor((int) status));
                }
                // Zeroing the key handle keeps the finally block from passing it to
                // NCryptFreeObject after the delete succeeded. If the delete throws, the handle is
                // still freed there.
                key = IntPtr.Zero;
            }
            finally {
                if (key != IntPtr.Zero) nsoftware.Sys.Internal.Public.WinSSL.NCryptFreeObject(key);
                if (provider != IntPtr.Zero) nsoftware.Sys.Internal.Public.WinSSL.NCryptFreeObject(provider);
            }
        }

        /// <summary>
        /// Opens the named provider and returns its handle without freeing it. FreeKeyHandle passes
        /// a handle to NCryptFreeObject.
        /// </summary>
        internal static nint OpenStorageProvider() {
            nint provider = IntPtr.Zero;
            uint status = nsoftware.Sys.Internal.Public.WinSSL.NCryptOpenStorageProvider(ref provider, "Microsoft Software Key Storage Provider");
            if (status != 0u) {
                string message = "Could not open storage provider: " + ErrorText.MessageFor((int) status);
                throw new nsoftware.Sys.Internal.Public.NSSystemException(message);
            }
            return provider;
        }

        /// <summary>
        /// Advances an enumeration of stored keys by one step. enumState carries the position
        /// between calls, so the caller passes the same variable each time. When a key name comes
        /// back, the key is opened to read its "Length" and "Key Usage" properties. The four ref
        /// outputs are assigned only if all three of those calls succeed. Returns whether the
        /// enumeration call reported status 0.
        /// </summary>
        internal static bool EnumerateKeys(nint provider, ref nint enumState, uint flags, ref string keyName, ref string algorithm, ref int keyLength, ref int keyUsage) {
            nint keyNamePtr = IntPtr.Zero;
            uint status = nsoftware.Sys.Internal.Public.WinSSL.NCryptEnumKeys(provider, ref keyNamePtr, ref enumState, (int) flags);
            if (keyNamePtr != IntPtr.Zero) {
                nsoftware.Sys.Internal.Public.NCryptKeyName info = (nsoftware.Sys.Internal.Public.NCryptKeyName) System.Runtime.InteropServices.Marshal.PtrToStructure(keyNamePtr, typeof(nsoftware.Sys.Internal.Public.NCryptKeyName));
                nint key = IntPtr.Zero;
                byte[] lengthBytes = new byte[4];
                byte[] usageBytes = new byte[4];
                int resultSize = 0;
                // Each failure path frees the key if it was opened and returns true with the ref
                // outputs untouched, so a caller looping on the return value keeps going.
                if (nsoftware.Sys.Internal.Public.WinSSL.NCryptOpenKey(provider, ref key, info.pszName, 0, 0) != 0u) {
                    if (key != IntPtr.Zero) nsoftware.Sys.Internal.Public.WinSSL.NCryptFreeObject(key);
                    return true;
                }
                if (nsoftware.Sys.Internal.Public.WinSSL.NCryptGetProperty(key, "Length", lengthBytes, 4, ref resultSize, 0) != 0u) {
                    if (key != IntPtr.Zero) nsoftware.Sys.Internal.Public.WinSSL.NCryptFreeObject(key);
                    return true;
                }
                if (nsoftware.Sys.Internal.Public.WinSSL.NCryptGetProperty(key, "Key Usage", usageBytes, 4, ref resultSize, 0) != 0u) {
                    if (key != IntPtr.Zero) nsoftware.Sys.Internal.Public.WinSSL.NCryptFreeObject(key);
                    return true;
                }
                nsoftware.Sys.Internal.Public.WinSSL.NCryptFreeObject(key);
                keyName = info.pszName;
                algorithm = info.pszAlgid;
                // The property bytes are assembled little-endian, so the bytes 00 08 00 00 give
                // 2048.
                keyLength = lengthBytes[0] | lengthBytes[1] << 8 | lengthBytes[2] << 16 | lengthBytes[3] << 24;
                keyUsage = usageBytes[0] | usageBytes[1] << 8 | usageBytes[2] << 16 | usageBytes[3] << 24;
            }
            return status == 0u;
        }

        /// <summary>
        /// Passes handle to NCryptFreeObject, the same call used above to release key and provider
        /// handles.
        /// </summary>
        internal static void FreeKeyHandle(nint handle) {
            nsoftware.Sys.Internal.Public.WinSSL.NCryptFreeObject(handle);
        }

        /// <summary>
        /// Returns true only when both the provider and keyName open with status 0. Any failure
        /// gives false rather than an exception. Both handles are freed before the method returns.
        /// </summary>
        internal static bool KeyExists(string keyName) {
            nint provider = IntPtr.Zero;
            nint key = IntPtr.Zero;
            try {
                if (nsoftware.Sys.Internal.Public.WinSSL.NCryptOpenStorageProvider(ref provider, "Microsoft Software Key Storage Provider") != 0u) return false;
                if (nsoftware.Sys.Internal.Public.WinSSL.NCryptOpenKey(provider, ref key, keyName, 0, 0) != 0u) return false;
                return true;
            }
            finally {
                if (key != IntPtr.Zero) nsoftware.Sys.Internal.Public.WinSSL.NCryptFreeObject(key);
                if (provider != IntPtr.Zero) nsoftware.Sys.Internal.Public.WinSSL.NCryptFreeObject(provider);
            }
        }
    }
}
