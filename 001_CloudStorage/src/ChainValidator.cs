/*
 * Validates a server certificate chain and reports a status code and a message through
 * caller-supplied arrays. OrderChain puts a list of parsed chain elements into issuer order by
 * matching DER-encoded subject and issuer names through FindAdjacentCert. VerifyChainAsync, and
 * VerifyStrictAsync which only forces strict mode, runs its checks in a fixed order: validity
 * dates, building a combined issuer handle from the chain text, ChainVerifier against optional
 * extra roots, optional OCSP and CRL revocation, the expected host name, then the signature
 * algorithm. The revocation helpers look for the issuer first in the chain store and then in the
 * Host certificate bundle. They fetch responses over HTTP through DownloadAsync, which returns an
 * empty array on any failure.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading.Tasks;

namespace CloudStorage
{
    internal sealed partial class ChainValidator
    {
        /// <summary>
        /// Reorders certs in place so that the issuers it finds come first, the starting
        /// certificate follows them, and the certs it issued come after it, with unmatched certs
        /// appended at the end. Lists of zero or one entry are returned untouched. Example: given
        /// [leaf, root, intermediate], the upward walk from leaf finds intermediate and then root,
        /// and the downward walk finds nothing, so the result is [root, intermediate, leaf].
        /// </summary>
        public static void OrderChain(ObjectList2 certs)
        {
            if (certs.Count <= 1) return;

            ObjectList2 newCerts = new ObjectList2();

            // Find last cert related to server cert
            ChainElement currCert = (ChainElement)certs[0];
            // The first element is the starting point, and removing it keeps the searches below
            // from matching it against itself.
            certs.RemoveAt(0);
            newCerts.Add(currCert);

            while (true)
            {
                // In the upward walk each step looks for the cert whose subject equals the current
                // cert's issuer and inserts it at position 0, so the starting cert drifts to the
                // end of newCerts.
                ChainElement nextCert = FindAdjacentCert(currCert, certs, true);
                if (nextCert != null)
                {
                    currCert = nextCert;
                    newCerts.Insert(currCert, 0);
                    certs.Remove(nextCert);
                }
                else
                {
                    break;
                }
            }

            // The last entry is still the original starting cert, and the downward walk appends
            // the certs it issued after it.
            currCert = (ChainElement)newCerts[newCerts.Count - 1];
            while (true)
            {
                ChainElement nextCert = FindAdjacentCert(currCert, certs, false);
                if (nextCert != null)
                {
                    currCert = nextCert;
                    newCerts.Add(currCert);
                    certs.Remove(nextCert);
                }
                else
                {
                    break;
                }
            }

            // Certs that matched neither walk are kept after the linked part in their remaining
            // order, then certs is refilled so the caller's list object holds the result.
            for (int i = 0; i < certs.Count; i++) newCerts.Add(certs[i]);
            certs.Clear();
            for (int i = 0; i < newCerts.Count; i++) certs.Add(newCerts[i]);
        }

        /// <summary>
        /// Compares names as hex of their DER encoding, so a match means byte-identical names, not
        /// merely equivalent text. With findIssuer true it returns the first cert whose subject
        /// equals curr's issuer, otherwise the first whose issuer equals curr's subject. A match is
        /// removed from certs before it is returned, and null means nothing matched.
        /// </summary>
        private static ChainElement FindAdjacentCert(ChainElement curr, ObjectList2 certs, bool findIssuer)
        {
            string currSubject = NameHex(curr.Record.Tbs.Subject.Der);
            string currIssuerName = NameHex(curr.Record.Tbs.Issuer.Der);

            if (findIssuer)
            {
                for (int i = 0; i < certs.Count; i++)
                {
                    ChainElement currCert = (ChainElement)certs[i];
                    string currCertSubject = NameHex(currCert.Record.Tbs.Subject.Der);
                    if (currIssuerName.Equals(currCertSubject))
                    {
                        certs.RemoveAt(i);
                        return currCert;
                    }
                }
            }
            else
            {
                for (int i = 0; i < certs.Count; i++)
                {
                    ChainElement currCert = (ChainElement)certs[i];
                    string currCertIssuerName = NameHex(currCert.Record.Tbs.Issuer.Der);
                    if (currSubject.Equals(currCertIssuerName))
                    {
                        certs.RemoveAt(i);
                        return currCert;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Sends a GET, or a POST when Body is non-null, follows redirects, and keeps the response
        /// body only for status 200. Headers, when given, is a flat list of alternating name and
        /// value entries, and Content-Type goes to the dedicated property because HttpWebRequest
        /// does not accept it through its header collection. Every exception is swallowed, so
        /// errors, non-200 replies and empty bodies all come back as an empty array, and callers
        /// test the length.
        /// </summary>
        public static async Task<byte[]> DownloadAsync(string Url, ObjectList2 Headers, byte[] Body)
        {
            HttpWebRequest req = null;
            HttpWebResponse resp = null;
            byte[] ret;
            MemoryStream ms = new MemoryStream();

            try
            {
                req = (HttpWebRequest)WebRequest.Create(Url);
                req.Method = (Body == null) ? "GET" : "POST";
                req.AllowAutoRedirect = true;

                if (Headers != null)
                {
                    for (int i = 0; i < Headers.GetCount(); i += 2)
                    {
                        string currHeader = (string)Headers.ItemAt(i);
                        if (StringUtil2.EqualsIgnoreCase(currHeader, "Content-Type"))
                            req.ContentType = (string)Headers.ItemAt(i + 1);
                        else
                            req.Headers.Add((string)Headers.ItemAt(i), (string)Headers.ItemAt(i + 1));
                    }
                }

                if (Body != null)
                {
                    // The body has to be written to the request stream before GetResponseAsync
                    // sends the request.
                    Stream st = req.GetRequestStream();
                    st.Write(Body, 0, Body.Length);
                    st = null;
                }

                resp = (HttpWebResponse)await req.GetResponseAsync();
                if (resp.StatusCode == HttpStatusCode.OK)
                {
                    Stream st = resp.GetResponseStream();
                    byte[] respBuf = new byte[4096];
                    int nRead;

                    // Reads in 4096-byte blocks until the stream reports zero bytes, appending
                    // each block to the memory buffer.
                    nRead = await st.ReadAsync(respBuf, 0, respBuf.Length);
                    while (nRead > 0)
                    {
                        ms.Write(respBuf, 0, nRead);
                        nRead = await st.ReadAsync(respBuf, 0, respBuf.Length);
                    }
                    st = null;
                    respBuf = null;
                }
            }
            catch { }
            finally
            {
                // Closing the response releases the connection whether the read finished or threw.
                if (resp != null)
                    resp.Close();
            }

            // Reached on success and on failure alike, so ms holds whatever was copied before any
            // error.
            ret = ms.ToArray();

            return ret;
        }

        /// <summary>
        /// Passes every argument positionally to VerifyChainAsync and sets IsStrict to true.
        /// </summary>
        public static async System.Threading.Tasks.Task<uint> VerifyStrictAsync(CertificateHandle Context, ObjectList2 Chain, string Subject, string Policy, int Flags, string Purpose, string Usage, string[] Roots, string[] Trusted, int Mode)
        {
            return await ChainValidator.VerifyChainAsync(Context, Chain, Subject, Policy, Flags, Purpose, Usage, Roots, Trusted, Mode, true);
        }

        /// <summary>
        /// Returns a status code and writes the user-facing reason to Errors[0], so Errors and
        /// Messages each need at least one slot. Flags bit 1 skips the validity check. Options bits
        /// 4 and 8 request OCSP and bits 1 and 2 request CRL, and the higher bit of each pair turns
        /// a missing or unreachable source into an error. Most stages run only while the result is
        /// still ChainOk, but the algorithm check runs whenever AllowedAlgorithms is set and can
        /// replace any earlier result.
        /// </summary>
        public static async System.Threading.Tasks.Task<uint> VerifyChainAsync(CertificateHandle Certificate, ObjectList2 Chain, string Host, string Usage, int Flags, string ExpectedHost, string AllowedAlgorithms, string[] Messages, string[] Errors, int Options, bool IsStrict)
        {
            uint retval = HostNameMatcher.ChainOk;
            // Errors[0] starts as OK and is overwritten by whichever later stage fails.
            Errors[0] = "OK";

            // A non-zero ValidityStatus sets an expired status, and that skips the verification
            // and revocation stages below because they require ChainOk.
            if ((Flags & 1) == 0 && Certificate.ValidityStatus() != 0)
            {
                Errors[0] = "A required certificate is not within its validity period.";
                retval = HostNameMatcher.ChainExpired;
            }

            // Joins the chain entries with CRLF and no trailing separator, so entries A, B and C
            // become A, CRLF, B, CRLF, C.
            string strChain = "";
            for (int i = 0; i < Chain.Count; i++)
            {
                if (strChain.Length > 0)
                {
                    strChain += "\r\n";
                }
                strChain += (string)Chain[i];
            }

            try
            {
                ChainVerifier verifier = new ChainVerifier();
                verifier.SetStrict(IsStrict);

                CertificateHandle certIssuer = Certificate;
                // With more than one entry, the issuer handle is built from the whole joined chain
                // and given the server certificate's subject name. With a single entry, the server
                // certificate itself is passed to the verifier.
                if (Chain.Count > 1 && strChain.Length > 0)
                {
                    certIssuer = new CertificateHandle(9, strChain, "", Certificate.SubjectName());
                }

                if (retval == HostNameMatcher.ChainOk)
                {
                    // Host is split into a bundle of PEM certificates, and each one is added to
                    // the verifier as an extra root before verification.
                    if (!StringUtil2.IsNullOrEmpty(Host))
                    {
                        string[] arr = ChainValidator.PemCertificates(Host);
                        ObjectList2 al = new ObjectList2();
                        for (int i = 0; i < arr.Length; i++)
                        {
                            CertificateHandle currCert = new CertificateHandle(7, arr[i], "", "*");
                            al.Add(currCert);
                        }

                        verifier.AddRoots(al);
                        arr = null;
                        al = null;
                    }
                    // Any non-zero result from Verify is reported as an untrusted root, yet the
                    // revocation checks below still run and can overwrite this status.
                    if (verifier.Verify(certIssuer, Usage, Flags) != 0)
                    {
                        retval = HostNameMatcher.ChainUntrustedRoot;
                        Errors[0] = "A certification chain processed correctly but terminated in a root certificate not trusted by the trust provider.";
                    }

                    try
                    {
                        // OCSP runs before CRL, and the first ApiException from either one stops
                        // the rest; its code and message become the result.
                        if ((Options & 4) != 0 || (Options & 8) != 0)
                        {
                            bool throw_errors = (Options & 8) != 0;
                            await ChainValidator.CheckOcspAsync(Certificate, certIssuer, Chain, Host, throw_errors);
                        }

                        if ((Options & 1) != 0 || (Options & 2) != 0)
                        {
                            bool throw_errors = (Options & 2) != 0;
                            // verify server cert
                            await ChainValidator.CheckCrlAsync(Certificate, 0, certIssuer, Chain, Host, throw_errors);

                            // verify the other certificates of the chain
                            for (int i = 1; i < Chain.Count; i++)
                            {
                                // Chain certificates after the server one are checked with
                                // ThrowOnError false, so a missing distribution point or a failed
                                // download is ignored. A revoked serial or a bad CRL signature
                                // still throws.
                                CertificateHandle currChainCert = new CertificateHandle(9, (string)Chain[i], "", "*");
                                await ChainValidator.CheckCrlAsync(currChainCert, i, certIssuer, Chain, Host, false);
                                currChainCert = null;
                            }

                            if (!StringUtil2.IsNullOrEmpty(Host))
                            {
                                string[] arrHost = ChainValidator.PemCertificates(Host);
                                for (int i = 1; i < arrHost.Length; i++)
                                {
                                    // Certificates from the Host bundle are checked from its
                                    // second entry onward, and each passes its own index as
                                    // StartIndex for the chain-store issuer search.
                                    CertificateHandle currHostCert = new CertificateHandle(9, arrHost[i], "", "*");
                                    await ChainValidator.CheckCrlAsync(currHostCert, i, certIssuer, Chain, Host, false);
                                    currHostCert = null;
                                }
                                arrHost = null;
                            }
                        }
                    }
                    catch (ApiException me)
                    {
                        // Only ApiException is caught here, and any other exception type goes to
                        // the outer handler, which writes Messages[0] instead of Errors[0].
                        retval = (uint)me.GetCode();
                        Errors[0] = me.GetMessage();
                    }
                }

                verifier = null;
                certIssuer = null;
            }
            catch (Exception ex)
            {
                // A non-API failure anywhere above reports 275 and leaves Errors[0] as it was set
                // earlier.
                Messages[0] = "Error verifying certificate chain: " + ApiException.ErrorMessage(ex);
                retval = 275u;
            }

            // The host name check passes when ExpectedHost matches the subject common name or any
            // subject alternative name, and an empty ExpectedHost skips it.
            if (retval == HostNameMatcher.ChainOk)
            {
                if (!StringUtil2.IsNullOrEmpty(ExpectedHost) && !HostNameMatcher.MatchesCommonName(Certificate.SubjectName(), ExpectedHost) && !HostNameMatcher.MatchesAltName(Certificate.SubjectAltNames(), ExpectedHost))
                {
                    retval = 275u;
                    Errors[0] = "Server name does not match server certificate";
                }
            }

            // Maps the certificate's signature algorithm name, compared case-insensitively, to a
            // hash and key-type pair and asks IsAlgorithmAllowed whether AllowedAlgorithms permits
            // it. A name outside the table, or a pair that is not allowed, returns 280 at once and
            // overrides any earlier status, including success.
            if (!StringUtil2.IsNullOrEmpty(AllowedAlgorithms) && Certificate != null && Certificate.SignatureAlgorithm() != null)
            {
                string sigAlg = Certificate.SignatureAlgorithm().Trim();
                bool supported = true;
                if (StringUtil2.EqualsIgnoreCase(sigAlg, "sha1RSA")) supported = ChainValidator.IsAlgorithmAllowed(AllowedAlgorithms, "sha1", "rsa");
                else if (StringUtil2.EqualsIgnoreCase(sigAlg, "DATA_STRUCTURE")) supported = ChainValidator.IsAlgorithmAllowed(AllowedAlgorithms, "sha1", "dsa");
                else if (StringUtil2.EqualsIgnoreCase(sigAlg, "dsa-with-sha256")) supported = ChainValidator.IsAlgorithmAllowed(AllowedAlgorithms, "sha256", "dsa");
                else if (StringUtil2.EqualsIgnoreCase(sigAlg, "RSA_MD5")) supported = ChainValidator.IsAlgorithmAllowed(AllowedAlgorithms, "md5", "rsa");
                else if (StringUtil2.EqualsIgnoreCase(sigAlg, "RSA_MD5RSA")) supported = ChainValidator.IsAlgorithmAllowed(AllowedAlgorithms, "md5", "rsa");
                else if (StringUtil2.EqualsIgnoreCase(sigAlg, "RSA_SHA1RSA")) supported = ChainValidator.IsAlgorithmAllowed(AllowedAlgorithms, "sha1", "rsa");
                else if (StringUtil2.EqualsIgnoreCase(sigAlg, "RSA_SHA256RSA")) supported = ChainValidator.IsAlgorithmAllowed(AllowedAlgorithms, "sha256", "rsa");
                else if (StringUtil2.EqualsIgnoreCase(sigAlg, "RSA_SHA384RSA")) supported = ChainValidator.IsAlgorithmAllowed(AllowedAlgorithms, "sha384", "rsa");
                else if (StringUtil2.EqualsIgnoreCase(sigAlg, "RSA_SHA512RSA")) supported = ChainValidator.IsAlgorithmAllowed(AllowedAlgorithms, "sha512", "rsa");
                else if (StringUtil2.EqualsIgnoreCase(sigAlg, "RSA_SHA224RSA")) supported = ChainValidator.IsAlgorithmAllowed(AllowedAlgorithms, "sha224", "rsa");
                else if (StringUtil2.EqualsIgnoreCase(sigAlg, "ECDSA_SHA1")) supported = ChainValidator.IsAlgorithmAllowed(AllowedAlgorithms, "sha1", "ecdsa");
                else if (StringUtil2.EqualsIgnoreCase(sigAlg, "ECDSA_SHA224")) supported = ChainValidator.IsAlgorithmAllowed(AllowedAlgorithms, "sha224", "ecdsa");
                else if (StringUtil2.EqualsIgnoreCase(sigAlg, "ECDSA_SHA256")) supported = ChainValidator.IsAlgorithmAllowed(AllowedAlgorithms, "sha256", "ecdsa");
                else if (StringUtil2.EqualsIgnoreCase(sigAlg, "ECDSA_SHA384")) supported = ChainValidator.IsAlgorithmAllowed(AllowedAlgorithms, "sha384", "ecdsa");
                else if (StringUtil2.EqualsIgnoreCase(sigAlg, "ECDSA_SHA512")) supported = ChainValidator.IsAlgorithmAllowed(AllowedAlgorithms, "sha512", "ecdsa");
                else
                {
                    Errors[0] = "Unrecognized server certificate signature algorithm (" + sigAlg + ").";
                    return 280u;
                }

                if (!supported)
                {
                    Errors[0] = "Unsupported certificate signature algorithm (" + sigAlg + "). Supported signature algorithms: " + AllowedAlgorithms;
                    return 280u;
                }
                sigAlg = null;
            }

            return retval;
        }

        /// <summary>
        /// Checks Certificate against each HTTP or HTTPS CRL distribution point it lists and skips
        /// other schemes, so a cert whose only entries use other schemes returns true without any
        /// download. It returns false, or throws when ThrowOnError is set, if the cert lists no
        /// points, a download comes back empty or the CRL issuer cannot be found. A bad CRL
        /// signature or a revoked serial throws whatever ThrowOnError is. Endpoints is used only
        /// for its count.
        /// </summary>
        private static async System.Threading.Tasks.Task<bool> CheckCrlAsync(CertificateHandle Certificate, int StartIndex, CertificateHandle Issuer, ObjectList2 Endpoints, string CrlHostname, bool ThrowOnError)
        {

            ObjectList2 cdps = Certificate.CrlDistributionPoints();

            if (cdps.Count == 0)
            {
                if (ThrowOnError)
                    throw new ApiException(280, "CRL check failed: CRL is not supported by the certificate.");
                else
                    return false;
            }

            for (int i = 0; i < cdps.Count; i++)
            {
                string url = ((string)cdps[i]).Trim();
                if (!url.StartsWith("http://", StringComparison.Ordinal) && !url.StartsWith("https://", StringComparison.Ordinal))
                    continue;

                // Download CRL
                CrlInfo crl = new CrlInfo();
                byte[] crlBuf = await ChainValidator.DownloadAsync(url, null, null);
                if (crlBuf == null || crlBuf.Length == 0)
                {
                    if (ThrowOnError)
                        throw new ApiException(280, "Failed to get a valid response from the CRL server: " + url);
                    else
                        return false;
                }

                // Parsing fills the issuer name hash, the signed portion, the signature and the
                // revoked serial and date lists used below.
                crl.Parse(crlBuf);
                crlBuf = null;

                // Find cert which issues CRL
                CertificateHandle certIssuer = null;
                // With a multi-entry chain, the issuer is searched in the issuer handle's store
                // from StartIndex onward by comparing hashed subject names with the CRL's issuer
                // name hash.
                if (Endpoints.Count > 1)
                {
                    CertificateHandle[] arrCerts = Issuer.StoreCertificates();
                    for (int j = StartIndex; j < arrCerts.Length; j++)
                    {
                        CertificateHandle currCert = arrCerts[j];
                        string currHash = NameHash(currCert.SubjectName());
                        if (crl.IssuerNameHash.Equals(currHash))
                        {
                            certIssuer = currCert;
                            break;
                        }
                    }
                    arrCerts = null;
                }

                if (certIssuer == null)
                {
                    // if we cannot find the cert which signed the CRL in the certificate chain,
                    // assume it is the targetHost cert
                    if (!StringUtil2.IsNullOrEmpty(CrlHostname))
                    {
                        // The Host bundle is searched from its first entry, whatever StartIndex
                        // is.
                        string[] hostArr = ChainValidator.PemCertificates(CrlHostname);
                        for (int j = 0; j < hostArr.Length; j++)
                        {
                            CertificateHandle currCert = new CertificateHandle(7, hostArr[j], "", "*");
                            string currHash = NameHash(currCert.SubjectName());
                            if (crl.IssuerNameHash.Equals(currHash))
                            {
                                certIssuer = currCert;
                                break;
                            }
                        }
                        hostArr = null;
                    }
                }

                if (certIssuer == null)
                {
                    if (ThrowOnError)
                        throw new ApiException(280, "CRL check failed: the issuer of the CRL was not found.");
                    else
                        return false;
                }

                // The CRL's signed portion must verify under the found issuer before its revoked
                // serials are consulted.
                bool sucess = ChainValidator.IssuerVerifies(crl.Tbs, crl.SignatureAlgorithm, crl.Signature, certIssuer);
                if (!sucess)
                    throw new ApiException(280, "Server CRL cert signature mismatched.");

                if (crl.RevokedSerials.Count > 0)
                {
                    // check CRL from each
                    byte[] certSn = StringUtil2.FromHex(Certificate.SerialNumber());
                    for (int j = 0; j < crl.RevokedSerials.Count; j++)
                    {
                        if (ChainValidator.SameSerial((byte[])crl.RevokedSerials[j], certSn))
                        {
                            throw new ApiException(280, "The certificate was revoked. The revocation date is: " + crl.RevocationDates[j]?.ToString());
                        }
                    }
                    certSn = null;
                }
            }

            return true;
        }

        /// <summary>
        /// Asks the OCSP responder named in the certificate's authority information access data
        /// about Certificate. It returns false, or throws with ThrowOnError, when there is no HTTP
        /// or HTTPS OCSP URL or a download comes back empty. Failing to find any issuer always
        /// throws.
        /// </summary>
        private static async System.Threading.Tasks.Task<bool> CheckOcspAsync(CertificateHandle Certificate, CertificateHandle Issuer, ObjectList2 Chain, string Host, bool ThrowOnError)
        {
            ObjectList2 aiaLocations = Certificate.AuthorityInfoAccess();
            if (aiaLocations.Count == 0)
            {
                if (ThrowOnError)
                    throw new ApiException(280, "OCSP check failed: OCSP is not supported by the certificate.");
                else
                    return false;
            }

            // Get OCSP URL and Issuer url if we have one.
            string origOCSPUrl = "";
            string origIssuerUrl = "";
            // aiaLocations holds pairs of an access-method OID string and its AccessDescription.
            // The OCSP method OID gives the responder URL and the CA-issuers OID gives the issuer
            // download URL, only HTTP and HTTPS locations count, and a later pair overwrites an
            // earlier one until both URLs are set.
            for (int j = 0; j < aiaLocations.Count; j += 2)
            {
                string currAuthInfo = (string)aiaLocations[j];
                AccessDescription currAuthLoc = (AccessDescription)aiaLocations[j + 1];
                if (currAuthInfo.Equals("1.3.6.1.5.5.7.48.1") && (currAuthLoc.Uri.StartsWith("http://", StringComparison.Ordinal) || currAuthLoc.Uri.StartsWith("https://", StringComparison.Ordinal)))
                {
                    origOCSPUrl = currAuthLoc.Uri;
                }
                else if (currAuthInfo.Equals("1.3.6.1.5.5.7.48.2") && (currAuthLoc.Uri.StartsWith("http://", StringComparison.Ordinal) || currAuthLoc.Uri.StartsWith("https://", StringComparison.Ordinal)))
                {
                    origIssuerUrl = currAuthLoc.Uri;
                }

                if (origOCSPUrl.Length > 0 && origIssuerUrl.Length > 0) break;
            }

            if (origOCSPUrl.Length == 0)
            {
                if (ThrowOnError)
                    throw new ApiException(280, "OCSP check failed: OCSP is not supported by the certificate.");
                else
                    return false;
            }

            // Find Issuer
            string certIssuerName = ChainValidator.NameHash(Certificate.IssuerName());

            // The issuer lookup tries three sources in turn: the combined chain store for
            // multi-entry chains, then the Host bundle, then a download from the CA-issuers URL.
            // The first two compare hashed subject names with the hash of Certificate's issuer
            // name.
            CertificateHandle certIssuer = null;
            if (Chain.Count > 1)
            {
                CertificateHandle[] arrCerts = Issuer.StoreCertificates();
                for (int i = 0; i < arrCerts.Length; i++)
                {
                    CertificateHandle currCert = arrCerts[i];
                    string currName = ChainValidator.NameHash(currCert.SubjectName());
                    if (certIssuerName.Equals(currName))
                    {
                        certIssuer = currCert;
                        break;
                    }
                }
                arrCerts = null;
            }

            if (certIssuer == null && !StringUtil2.IsNullOrEmpty(Host))
            {
                // if we have not find the issuer cert in the certificate chain.
                // It may be the targetHost cert
                string[] arrHost = ChainValidator.PemCertificates(Host);
                for (int i = 0; i < arrHost.Length; i++)
                {
                    CertificateHandle currCert = new CertificateHandle(7, arrHost[i], "", "*");
                    string currName = ChainValidator.NameHash(currCert.SubjectName());
                    if (certIssuerName.Equals(currName))
                    {
                        certIssuer = currCert;
                        break;
                    }
                }
                arrHost = null;
            }

            // If we cannot find the issuer of target cert, download the issuer cert from the issuer url
            if (certIssuer == null && origIssuerUrl.Length > 0)
            {
                byte[] issuerBuf = await ChainValidator.DownloadAsync(origIssuerUrl, null, null);
                if (issuerBuf == null || issuerBuf.Length == 0)
                {
                    if (ThrowOnError)
                        throw new ApiException(280, "Failed to get the Issuer from the url: " + origIssuerUrl);
                    else
                        return false;
                }

                // The downloaded bytes are passed directly to the handle constructor.
                certIssuer = new CertificateHandle(7, issuerBuf, "", "*");
                issuerBuf = null;
            }

            // all the revocation check requires CAs certificate for certificate signature verification. 
            if (certIssuer == null)
            {
                throw new ApiException(280, "Failed to find the Issuer of the certificate: " + Certificate.SubjectName());
            }

            // The request identifies the certificate through both the issuer's encoding and its
            // own, and it is POSTed with the OCSP request content type.
            OcspRequest ocspReq = new OcspRequest();
            ocspReq.SetIssuer(certIssuer.Encoded());
            ocspReq.SetCertificate(Certificate.Encoded());
            byte[] reqBuf = ocspReq.Encode();

            ObjectList2 headers = new ObjectList2();
            headers.Add("Content-Type");
            headers.Add("application/ocsp-request");

            byte[] retBuf = await ChainValidator.DownloadAsync(origOCSPUrl, headers, reqBuf);
            if (retBuf == null || retBuf.Length == 0)
            {
                if (ThrowOnError)
                    throw new ApiException(280, "Failed to get a valid response from the OCSP server: " + origOCSPUrl);
                else
                    return false;
            }

            ocspReq.ParseResponse(retBuf);
            ObjectList2 respSigs = ocspReq.Responses();
            // Exactly one single response is accepted, because the request asked about exactly one
            // certificate.
            if (respSigs.Count != 1)
                throw new ApiException(280, "OCSP response doesn't match request");

            OcspSingleResponse firstSig = (OcspSingleResponse)respSigs[0];
            // Status 0 passes, 1 throws with the revocation time and reason, and 2 throws as
            // unknown; any other value falls through and returns true.
            if (firstSig.Status != 0)
            {
                if (firstSig.Status == 1)
                    throw new ApiException(280, "The certificate was revoked. The revocation date is: " + firstSig.RevocationTime + ". Reason: " + firstSig.Reason.ToString());
                else if (firstSig.Status == 2)
                    throw new ApiException(280, "Unknown certificate");
            }

            return true;
        }
    }
}
