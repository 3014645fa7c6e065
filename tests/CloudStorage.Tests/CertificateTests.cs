using System;
using System.Diagnostics;
using System.IO;
using CloudStorage;
using Xunit;

namespace CloudStorage.Tests {
  // Certificates made with openssl, read through the library's certificate classes.
  public class CertificateTests {
    internal static string OpenSsl(string dir, string args) {
      var p = Process.Start(new ProcessStartInfo("openssl", args) { WorkingDirectory = dir, UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true });
      string output = p.StandardOutput.ReadToEnd();
      p.StandardError.ReadToEnd();
      p.WaitForExit();
      Assert.Equal(0, p.ExitCode);
      return output.Trim();
    }

    internal static string MakeCertificate(string dir, string cn, string san) {
      Directory.CreateDirectory(dir);
      OpenSsl(dir, "req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 30 -subj \"/C=US/O=Solre Test/CN=" + cn + "\"" +
        (san == null ? "" : " -addext subjectAltName=" + san));
      File.WriteAllText(Path.Combine(dir, "both.pem"), File.ReadAllText(Path.Combine(dir, "cert.pem")) + File.ReadAllText(Path.Combine(dir, "key.pem")));
      return Path.Combine(dir, "both.pem");
    }

    [Fact]
    public void ReadsPemAndDerAndChecksHostNames() {
      string dir = Path.Combine(Path.GetTempPath(), "c18cert-" + Guid.NewGuid().ToString("N"));
      try {
        string pemFile = MakeCertificate(dir, "www.example.test", "DNS:www.example.test,DNS:*.files.example.test");
        OpenSsl(dir, "x509 -in cert.pem -outform DER -out cert.der");
        string sha1 = OpenSsl(dir, "x509 -in cert.pem -noout -fingerprint -sha1").Split('=')[1].Replace(":", "");
        DateTime notAfter = DateTime.ParseExact(OpenSsl(dir, "x509 -in cert.pem -noout -enddate").Split('=')[1].Replace("  ", " "),
          "MMM d HH:mm:ss yyyy 'GMT'", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AssumeUniversal);

        // PEM file with its key (store type 6) through the sync family's Certificate2.
        var pem = new Certificate2(6, pemFile, "", "*");
        Assert.Equal("CN=www.example.test, O=Solre Test, C=US", pem.GetSubjectName());
        Assert.Equal(pem.GetSubjectName(), pem.GetIssuerName());
        Assert.Equal(notAfter.ToLocalTime().ToString("dd-MMM-yyyy HH:mm:ss", new System.Globalization.CultureInfo("en-US")), pem.GetNotAfter());
        Assert.Equal(0, pem.CheckValidity());
        Assert.True(pem.HasPrivateKey());
        Assert.Equal("www.example.test, *.files.example.test", pem.GetSubjectAltNames());
        Assert.Matches("^([0-9a-f]{2}:){19}[0-9a-f]{2}$", pem.GetSha1Thumbprint());
        // A copy disposed leaves the original's store open: its public key is still found there.
        string publicKey = pem.GetPublicKeyBlob();
        Assert.Contains("BEGIN PUBLIC KEY", publicKey);
        ((Certificate2)pem.Clone()).Dispose();
        Assert.Equal(publicKey, pem.GetPublicKeyBlob());

        // DER bytes through the async family's CertificateHandle: the same certificate and thumbprint.
        var der = new CertificateHandle(File.ReadAllBytes(Path.Combine(dir, "cert.der")));
        Assert.Equal(pem.GetSubjectName(), der.SubjectName());
        Assert.Equal(pem.GetIssuerName(), der.IssuerName());
        Assert.Equal(pem.GetNotAfter(), der.NotAfter());
        Assert.Equal(sha1, der.Thumbprint());
        Assert.Equal(pem.GetSerialHex(), der.SerialNumber());

        // The chain check with the expected host: a listed name (and a wildcard one) passes, another does not.
        string trusted = File.ReadAllText(pemFile);
        var chain = new ObjectList2();
        chain.Add(trusted);
        string[] messages = new string[1], errors = new string[1];
        Assert.Equal(0u, ChainValidator.VerifyChainAsync(der, chain, trusted, "", 0, "www.example.test", "", messages, errors, 0, false).Result);
        Assert.Equal(0u, ChainValidator.VerifyChainAsync(der, chain, trusted, "", 0, "a.files.example.test", "", messages, errors, 0, false).Result);
        Assert.Equal(275u, ChainValidator.VerifyChainAsync(der, chain, trusted, "", 0, "other.example.test", "", messages, errors, 0, false).Result);
        Assert.Equal("Server name does not match server certificate", errors[0]);
        // Without the certificate among the trusted ones, the chain ends in an untrusted root.
        Assert.Equal(HostNameMatcher.ChainUntrustedRoot, ChainValidator.VerifyChainAsync(der, chain, "", "", 0, "www.example.test", "", messages, errors, 0, false).Result);
      } finally {
        Directory.Delete(dir, true);
      }
    }

    // An empty certificate given its encoded bytes: the store is made for it, as SetPassword makes it.
    [Fact]
    public void EmptyCertificateTakesEncodedBytes() {
      string dir = Path.Combine(Path.GetTempPath(), "c42cert-" + Guid.NewGuid().ToString("N"));
      try {
        MakeCertificate(dir, "scan.example.test", null);
        OpenSsl(dir, "x509 -in cert.pem -outform DER -out cert.der");
        var cert = new Certificate2();
        cert.SetKeyBytes(File.ReadAllBytes(Path.Combine(dir, "cert.der")));
        Assert.Equal("CN=scan.example.test, O=Solre Test, C=US", cert.GetSubjectName());
      } finally {
        Directory.Delete(dir, true);
      }
    }

    // A chain exported: a certificate read from a PEM file gives its own DER bytes (the only certificate its store
    // holds); an empty certificate, which has no store and so no chain, gives no bytes.
    [Fact]
    public void ExportsTheChainOfACertificate() {
      string dir = Path.Combine(Path.GetTempPath(), "c67cert-" + Guid.NewGuid().ToString("N"));
      try {
        string pemFile = MakeCertificate(dir, "chain.example.test", null);
        OpenSsl(dir, "x509 -in cert.pem -outform DER -out cert.der");
        Assert.Equal(File.ReadAllBytes(Path.Combine(dir, "cert.der")), new Certificate2(6, pemFile, "", "*").ExportChainBytes());
        Assert.Empty(new Certificate2().ExportChainBytes());
      } finally {
        Directory.Delete(dir, true);
      }
    }
  }
}
