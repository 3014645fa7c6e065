using System;
using System.Collections;

// Shared contracts of part CERT (issue 17): the declarations and member signatures that the other
// parts call, taken from the callers in 001. Bodies that still throw are filled by part CERT.
// A member whose argument type is not known from the callers takes object; one whose signature
// needs a type that another part still has to write is listed as a comment.
namespace CloudStorage {
	/// <summary>An X.509 certificate with its key, store and parsed fields.</summary>
	internal sealed class CertificateHandle {
		public CertificateHandle() { }
		/// <summary>Loads the certificate of a store (type, content, password, subject).</summary>
		public CertificateHandle(int storeType, object store, object password, string subject) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public CertificateHandle(string encoded) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public CertificateHandle(byte[] encoded) { throw new NotImplementedException(); } // body: part CERT (issue 17)

		public void C(bool value) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		// public CertificateStoreHandler D();  (needs CertificateStoreHandler, TLSW)
		public byte[] F() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public void g(object value) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public IntPtr GetHandle() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public string GetSubject() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public string GetSubjectAltNames() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public void l() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		/// <summary>True when the certificate may be edited.</summary>
		public bool o() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public void o(object value) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public byte[] pc() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public ObjectList2 pD() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public bool pG() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public string ph() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public byte[] pj() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public ObjectList2 pl() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public CertificateHandle[] pm() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		/// <summary>The issuer's subject.</summary>
		public string po() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public ObjectList2 pq() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public string pR() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public string pU() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public byte[] pv() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public object py() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public object q() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		/// <summary>The extension with an OID.</summary>
		public object S(string oid) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public object T() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public void T(object value) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		/// <summary>The certificate's attributes (JWK_*, PKCS11_*).</summary>
		public Hashtable U() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public object va() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public string vB() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		/// <summary>The serial number (hex).</summary>
		public string vc() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public string vG() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		/// <summary>True when the certificate has a private key.</summary>
		public bool vh() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public IntPtr vi() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public int vm() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		/// <summary>The thumbprint (hex).</summary>
		public string vN() { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public void Y(object value) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public object Z() { throw new NotImplementedException(); } // body: part CERT (issue 17)
	}

	/// <summary>Host-name matching against a certificate, and the TLS labels and name tables.</summary>
	internal static class HostNameMatcher {
		/// <summary>True when the subject's CN matches the host.</summary>
		public static bool MatchesName(string subject, string host) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		/// <summary>True when one of the subject alternative names matches the host.</summary>
		public static bool MatchesAnyName(string subjectAltNames, string host) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static bool v(string subject, string host) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static string v(object value) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static bool I(string subjectAltNames, string host) { throw new NotImplementedException(); } // body: part CERT (issue 17)

		// Name tables: group, scheme and alert names to ids and back.
		public static int a(string groupName) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static int D(string schemeName) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static string l(int code) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static string l(int code, object context) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static string q(int code) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static bool b(byte value) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static byte[] C(byte[] a, byte[] b) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static byte[] K(byte[] a, byte[] b, byte[] c) { throw new NotImplementedException(); } // body: part CERT (issue 17)

		// TLS key-schedule labels and constants.
		public static byte[] A { get { throw new NotImplementedException(); } } // body: part CERT (issue 17)
		public static byte[] d { get { throw new NotImplementedException(); } } // body: part CERT (issue 17)
		public static byte[] e { get { throw new NotImplementedException(); } } // body: part CERT (issue 17)
		public static byte[] G { get { throw new NotImplementedException(); } } // body: part CERT (issue 17)
		public static byte[] j { get { throw new NotImplementedException(); } } // body: part CERT (issue 17)
		public static byte[] k { get { throw new NotImplementedException(); } } // body: part CERT (issue 17)
		public static byte[] m { get { throw new NotImplementedException(); } } // body: part CERT (issue 17)
		public static byte[] t { get { throw new NotImplementedException(); } } // body: part CERT (issue 17)
		public static byte[] V { get { throw new NotImplementedException(); } } // body: part CERT (issue 17)
		public static byte[] y { get { throw new NotImplementedException(); } } // body: part CERT (issue 17)
		public static byte[] o { get { throw new NotImplementedException(); } } // body: part CERT (issue 17)
		public static byte[] ol { get { throw new NotImplementedException(); } } // body: part CERT (issue 17)
		public static byte[] oo { get { throw new NotImplementedException(); } } // body: part CERT (issue 17)
		public static byte[] P { get { throw new NotImplementedException(); } } // body: part CERT (issue 17)
		public static byte[] Z { get { throw new NotImplementedException(); } } // body: part CERT (issue 17)
		public static int iii { get { throw new NotImplementedException(); } } // body: part CERT (issue 17)
		public static uint iie { get { throw new NotImplementedException(); } } // body: part CERT (issue 17)
		public static uint iif { get { throw new NotImplementedException(); } } // body: part CERT (issue 17)
		public static uint Q { get { throw new NotImplementedException(); } } // body: part CERT (issue 17)
	}

	/// <summary>ChainValidator's members that the other files call and ChainValidator.cs does not hold.</summary>
	internal sealed partial class ChainValidator {
		public static string[] SplitCertificates(string text) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static string[] Qw(string text) { return SplitCertificates(text); }
		public static object n(CertificateHandle certificate) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static object S(CertificateHandle certificate) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static bool R(object a, object b, object c, CertificateHandle certificate) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static uint Verify(CertificateHandle certificate, ObjectList2 chain, string host, string usage, int flags, string crl, string ocsp, string[] trusted, string[] extra, int options) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static bool eC(byte[] a, byte[] b) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static CertificateHandle eG(string text, string[] names) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static byte[] E(object key, string ext, bool flag, string password, Hashtable attributes) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static byte[] J(string subject, int keySize, string password, int validityOffset, int validityTime, CertificateHandle issuer, object key, ObjectList2 extensions, int serial, string algorithm, string comment) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static string g(byte[] data, int offset, int length, int type, CertificateHandle certificate, string password) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static bool Z(object a, object b) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static bool Z(string a, string b, string c) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static string Qv(byte[] data) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static byte[] Qv(string text, string label) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		public static byte[] Qe(string text) { throw new NotImplementedException(); } // body: part CERT (issue 17)
		// Need types that CERT still has to write:
		// public static CertificateExtension eb(string text);
		// public static PrivateKeyInfo ep(string text, int type);
		// public static string eS(PrivateKeyInfo key, string password);
		// public static void et(PrivateKeyInfo key, object value);  and  et(byte[] data)
		// public static CertificateSubject f(PrivateKeyInfo key, string a, string b, ObjectList2 list);
		// public static void H(PrivateKeyInfo key, byte[] data, bool a, bool b, string c);
		// and Qa, QC, Qh, QM, QQ, Qy, fkx (argument types unknown from the callers).
	}
}
