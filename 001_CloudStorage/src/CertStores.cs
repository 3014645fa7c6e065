using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace CloudStorage {
	/// <summary>A component property whose value describes a store (the property grid's view of it).</summary>
	internal interface IStoreDescriptor {
		string[] GetDescriptiveProps();
		bool GetShouldSerialize();
	}

	/// <summary>A certificate store of the sync family: opened by Open(type, data, password), its certificates
	/// reached by subject (FindEntry) or thumbprint (FindByThumbprint), its keys and chains by the entry's handle.</summary>
	internal abstract class ICertStore : IDisposable {
		protected readonly Pkcs12Container container = new Pkcs12Container();
		protected int storeType;
		protected byte[] storeData = Constants.NoBytes;
		protected string password = "";
		private bool open;

		public virtual void Open(int type, byte[] data, string storePassword) {
			storeType = type;
			storeData = data ?? Constants.NoBytes;
			password = storePassword ?? "";
			Load();
			open = true;
		}
		protected virtual void Load() {
			if (storeType == 10 || storeType == 13 || (storeType >= 14 && storeType <= 23)) throw new ServiceException(271, "Store type not supported.");
			container.Load(storeData, password);
		}

		/// <summary>The entry of a subject, or of the encoded certificate when one is given.</summary>
		public CertEntry FindEntry(string subject, byte[] certData) {
			if (certData != null && certData.Length > 0) {
				var c = new Pkcs12Container();
				c.Load(certData, "");
				c.Select("*");
				CertEntry given = c.Selected();
				foreach (CertEntry e in container.Entries()) if (given != null && StringUtil2.BytesEqual(e.Encoded(), given.Encoded())) return e;
				return given;
			}
			if (!open) return null;
			return container.Find(subject);
		}
		/// <summary>The entry with a SHA-1 thumbprint.</summary>
		public CertEntry FindByThumbprint(string thumbprint) {
			string t = (thumbprint ?? "").Replace(":", "").Replace(" ", "");
			foreach (CertEntry e in container.Entries()) if (string.Equals(e.Thumbprint(), t, StringComparison.OrdinalIgnoreCase)) return e;
			return null;
		}
		public List<CertEntry> Entries() { return container.Entries(); }
		private static CertEntry Of(object handle) { return handle as CertEntry; }

		public PrivateKeyInfo PrivateKeyOf(object handle) { CertEntry e = Of(handle); return e == null ? null : e.PrivateKey; }
		public bool HasPrivateKey(object handle) { return PrivateKeyOf(handle) != null; }
		/// <summary>The key container's name (the entry's friendly name).</summary>
		public string KeyContainerName(object handle) { CertEntry e = Of(handle); return e == null ? "" : e.FriendlyName(); }
		/// <summary>The store's attributes.</summary>
		public Hashtable Attributes() {
			var h = new Hashtable();
			h["StoreType"] = storeType;
			h["Count"] = container.Entries().Count;
			return h;
		}
		/// <summary>The key algorithm the store knows (-1: take it from the certificate).</summary>
		public virtual int StoreKeyAlgorithm() { return -1; }
		/// <summary>Closes the store.</summary>
		public void Close() { open = false; }
		public void Dispose() { container.Entries().Clear(); }
		/// <summary>Keeps an entry's key with the store (PEM text of the key appended to the data).</summary>
		public void KeepKey(object handle) {
			CertEntry e = Of(handle);
			if (e == null || e.PrivateKey == null) return;
			if (!container.Entries().Contains(e)) container.Entries().Add(e);
		}
		/// <summary>The native store handle (none: these stores are managed).</summary>
		public virtual IntPtr NativeHandle() { return IntPtr.Zero; }
		/// <summary>The chain of an entry: the entry, then each issuer the store holds.</summary>
		public Certificate2[] Chain(object handle) {
			var chain = new List<Certificate2>();
			CertEntry e = Of(handle);
			var seen = new HashSet<CertEntry>();
			while (e != null && seen.Add(e)) {
				chain.Add(new Certificate2(e));
				CertEntry next = null;
				foreach (CertEntry c in container.Entries())
					if (!seen.Contains(c) && StringUtil2.BytesEqual(c.SubjectDer(), e.IssuerDer())) { next = c; break; }
				e = next;
			}
			return chain.ToArray();
		}
		/// <summary>The private key as PEM text.</summary>
		public string PrivateKeyPem(object handle) {
			PrivateKeyInfo key = PrivateKeyOf(handle);
			if (key == null) return "";
			byte[] der = key.Pkcs8.Length > 0 ? key.Pkcs8 : PrivateKeyDer(key.Rsa.Value);
			return StringUtil2.GetString(StringUtil2.DerToPem(der, key.Pkcs8.Length > 0 ? "PRIVATE KEY" : "RSA PRIVATE KEY"));
		}
		/// <summary>The public key (SubjectPublicKeyInfo) as PEM text.</summary>
		public string PublicKeyPem(string subject, byte[] certData) {
			PublicKeyInfo key = PublicKeyOf(subject, certData);
			return key == null ? "" : StringUtil2.GetString(StringUtil2.DerToPem(key.Encoded, "PUBLIC KEY"));
		}
		public PublicKeyInfo PublicKeyOf(string subject, byte[] certData) {
			CertEntry e = FindEntry(subject, certData);
			return e == null ? null : e.PublicKey();
		}
		/// <summary>The store exported as PFX data protected by a password.</summary>
		public virtual byte[] ToPfx(string exportPassword) {
			var collection = new X509Certificate2Collection();
			foreach (CertEntry e in container.Entries()) {
				if (e.IsKeyOnly()) continue;
				var cert = new X509Certificate2(e.Encoded());
				if (e.PrivateKey != null && e.PrivateKey.Rsa.HasValue) {
					var rsa = new RSACryptoServiceProvider();
					rsa.ImportParameters(e.PrivateKey.Rsa.Value);
					cert.PrivateKey = rsa;
				}
				collection.Add(cert);
			}
			return collection.Export(X509ContentType.Pfx, exportPassword);
		}

		/// <summary>The system store named by the store data ("MY", "ROOT", "CA", "TRUST") in the user's (0) or machine's (1) location.</summary>
		protected X509Store SystemStore() {
			string name = StringUtil2.GetString(storeData).Trim().ToUpperInvariant();
			StoreName storeName = name == "ROOT" ? StoreName.Root : name == "CA" ? StoreName.CertificateAuthority : name == "TRUST" ? StoreName.TrustedPublisher : StoreName.My;
			return new X509Store(storeName, storeType == 1 ? StoreLocation.LocalMachine : StoreLocation.CurrentUser);
		}
		/// <summary>Loads the certificates of the system store.</summary>
		protected void LoadSystemStore() {
			var store = SystemStore();
			store.Open(OpenFlags.ReadOnly);
			var pem = new StringBuilder();
			foreach (X509Certificate2 cert in store.Certificates) pem.Append(StringUtil2.GetString(StringUtil2.DerToPem(cert.RawData, "CERTIFICATE")));
			store.Close();
			container.Load(StringUtil2.GetBytes(pem.ToString()), "");
		}

		/// <summary>An RSAPrivateKey (PKCS#1) encoding.</summary>
		public static byte[] PrivateKeyDer(RSAParameters p) {
			Func<byte[], byte[]> i = v => Asn1Node.Encode(2, new KeyNumber(v).Mpint().Length == 0 ? new byte[1] : new KeyNumber(v).Mpint());
			return Asn1Node.Sequence(Asn1Node.Encode(2, new byte[1]), i(p.Modulus), i(p.Exponent), i(p.D), i(p.P), i(p.Q), i(p.DP), i(p.DQ), i(p.InverseQ));
		}
	}

	/// <summary>Certificates from files or blobs (PEM, DER, PFX), the store the platform's own store stands beside.</summary>
	internal sealed class FileCertStore : CertificateStoreHandler {
		private bool persistKey = true;
		/// <summary>Whether a PFX key is kept after the store is closed.</summary>
		public void SetPersistKey(bool value) { persistKey = value; }
		public bool PersistKey() { return persistKey; }
		protected override void Load() {
			if (storeType == 0 || storeType == 1) LoadSystemStore(); else base.Load();
		}
		/// <summary>Adds certificate data (PFX with its key, PEM or DER) to the system store, else to the store's file.</summary>
		public override void Import(byte[] certData, string dataPassword, string subject) {
			if (storeType != 0 && storeType != 1) { base.Import(certData, dataPassword, subject); return; }
			var added = new CertificateContainer();
			added.Load(certData, dataPassword);
			added.Select(string.IsNullOrEmpty(subject) ? "*" : subject);
			CertEntry entry = added.Selected();
			X509Certificate2 cert = entry.PrivateKey != null && entry.PrivateKey.Rsa.HasValue
				? new X509Certificate2(ChainValidator.Pfx(entry.Encoded(), entry.PrivateKey, ""), "", X509KeyStorageFlags.PersistKeySet | X509KeyStorageFlags.Exportable)
				: new X509Certificate2(entry.Encoded());
			var store = SystemStore();
			store.Open(OpenFlags.ReadWrite);
			try { store.Add(cert); } finally { store.Close(); }
			Entries().Add(entry);
		}
	}

	/// <summary>Certificates of the user's or machine's system store (store types 0, 1), named by the store data ("MY", "ROOT"...).</summary>
	internal sealed class MemoryCertStore : CertificateStoreHandler {
		protected override void Load() { LoadSystemStore(); }
	}

	/// <summary>Certificates of PEM, DER and public-key files and blobs (store types 6 and above).</summary>
	internal class NativeCertStore : CertificateStoreHandler {
	}

	/// <summary>Certificates with keys of PFX files and blobs (store types 2, 3).</summary>
	internal class SmartCardStore : CertificateStoreHandler {
		private readonly bool loadAnyKey;
		public SmartCardStore(bool loadAnyKey) { this.loadAnyKey = loadAnyKey; }
		protected override void Load() {
			base.Load();
			if (loadAnyKey) { container.Select("*"); container.UseAnyKey(); }
		}
	}

	/// <summary>Certificates of PKCS#7 (P7B) files and blobs (store types 11, 12).</summary>
	internal class StoreHelper : CertificateStoreHandler {
		protected override void Load() {
			byte[] data = storeData;
			string text = StringUtil2.GetString(data).Trim();
			if (storeType == 11 || (text.Length > 0 && text.IndexOf('\n') < 0 && File.Exists(text))) data = File.ReadAllBytes(text);
			string ascii = Encoding.ASCII.GetString(data);
			int b = ascii.IndexOf("-----BEGIN PKCS7-----", StringComparison.Ordinal);
			if (b >= 0) {
				int e = ascii.IndexOf("-----END PKCS7-----", b, StringComparison.Ordinal);
				data = Convert.FromBase64String(ascii.Substring(b + 21, e - b - 21).Replace("\r", "").Replace("\n", ""));
			}
			Asn1Node signedData = new Asn1Node(data).Child(1).Child(0);
			var pem = new StringBuilder();
			for (int i = 0; i < signedData.ChildCount(); i++) {
				Asn1Node node = signedData.Child(i);
				if (node.Tag() != 0xa0) continue;
				for (int c = 0; c < node.ChildCount(); c++) pem.Append(StringUtil2.GetString(StringUtil2.DerToPem(node.Child(c).Der, "CERTIFICATE")));
			}
			container.Load(StringUtil2.GetBytes(pem.ToString()), "");
		}

		/// <summary>A stream that collects the certificates of an exported chain.</summary>
		public static ByteStream NewChainStream() { return new ChainStream(); }
		/// <summary>Writes one encoded certificate to the chain stream.</summary>
		public static void WriteCertificate(ByteStream stream, byte[] raw) { stream.Write(raw, 0, raw.Length); }

		private sealed class ChainStream : ByteStream {
			private readonly MemoryStream data = new MemoryStream();
			private int readOffset;
			public override void Write(byte[] buffer, int offset, int count) { data.Write(buffer, offset, count); }
			public override void WriteByte(byte value) { data.WriteByte(value); }
			/// <summary>Reads back the certificates written, from the first (ByteStream.p gives them all).</summary>
			public override int Read(byte[] buffer, int offset, int count) { int read = (int)Math.Min(count, data.Length - readOffset); Array.Copy(data.GetBuffer(), readOffset, buffer, offset, read); readOffset += read; return read; }
		}
	}
}
