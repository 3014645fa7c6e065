// Stand-in for Kellerman Software's KellermanSoftware.NetFtpLibrary.FTP and KellermanSoftware.NetSFtpLibrary.SFTP.
// FTP is a real client over .NET's FtpWebRequest: Connect logs in and reads the working folder, DirectoryExists
// lists the folder, GetFileNames/DownloadFile/UploadFile list, fetch and store files, against the host and port
// that the settings give. SFTP is a plain stand-in: Connect only
// checks that an SSH server answers on the host and port (and fails when none does); it opens no SFTP session,
// so it can confirm no folder. The licence user and key given to the constructors are only stored.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace KellermanSoftware.NetFtpLibrary
{
    public enum ProxyType { None }

    public class ProxyInfo
    {
        public ProxyType Type { get; set; }
        public string Host { get; set; }
    }

    public class FTP
    {
        readonly string licenseUser, licenseKey;
        bool connected;

        public FTP(string licenseUser, string licenseKey) { this.licenseUser = licenseUser; this.licenseKey = licenseKey; }

        public string HostAddress { get; set; }
        public int Port { get; set; } = 21;
        public string UserName { get; set; }
        public string Password { get; set; }
        public bool OverwriteFiles { get; set; }
        public int ReadWriteTimeout { get; set; } = 30000;
        public ProxyInfo Proxy { get; } = new ProxyInfo();
        public string CurrentDirectory { get; private set; } = "";

        /// <summary>Logs in and reads the working folder; throws when the server cannot be reached or refuses.</summary>
        public void Connect()
        {
            if (string.IsNullOrEmpty(HostAddress)) throw new InvalidOperationException("No FTP host is set.");
            using (var response = Send("", WebRequestMethods.Ftp.PrintWorkingDirectory))
            {
                string status = response.StatusDescription ?? "";
                int q1 = status.IndexOf('"'), q2 = q1 < 0 ? -1 : status.IndexOf('"', q1 + 1);
                CurrentDirectory = q2 > q1 ? status.Substring(q1 + 1, q2 - q1 - 1) : "/";
            }
            connected = true;
        }

        /// <summary>True when the folder can be listed, false when the server answers that it is not there.</summary>
        public bool DirectoryExists(string folder)
        {
            if (!connected) throw new InvalidOperationException("Not connected.");
            try
            {
                using (var response = Send((folder ?? "").Replace('\\', '/').Trim('/') + "/", WebRequestMethods.Ftp.ListDirectory))
                using (var reader = new StreamReader(response.GetResponseStream())) reader.ReadToEnd();
                return true;
            }
            catch (WebException ex) when (ex.Response is FtpWebResponse r && r.StatusCode == FtpStatusCode.ActionNotTakenFileUnavailable)
            {
                return false;
            }
        }

        /// <summary>The names in the folder ("" the working folder).</summary>
        public List<string> GetFileNames(string folder)
        {
            if (!connected) throw new InvalidOperationException("Not connected.");
            var names = new List<string>();
            string dir = (folder ?? "").Replace('\\', '/').Trim('/');
            using (var response = Send(dir == "" ? "" : dir + "/", WebRequestMethods.Ftp.ListDirectory))
            using (var reader = new StreamReader(response.GetResponseStream()))
                for (string line = reader.ReadLine(); line != null; line = reader.ReadLine())
                    if (line.Trim() != "") names.Add(line.Trim().Substring(line.Trim().LastIndexOf('/') + 1));
            return names;
        }

        public void DownloadFile(string remoteFile, string localFile)
        {
            if (!connected) throw new InvalidOperationException("Not connected.");
            if (File.Exists(localFile) && !OverwriteFiles) throw new IOException(localFile + " exists.");
            using (var response = Send(remoteFile.Replace('\\', '/'), WebRequestMethods.Ftp.DownloadFile))
            using (var stream = response.GetResponseStream())
            using (var file = File.Create(localFile)) stream.CopyTo(file);
        }

        public void UploadFile(string localFile, string remoteFile)
        {
            if (!connected) throw new InvalidOperationException("Not connected.");
            Send(remoteFile.Replace('\\', '/'), WebRequestMethods.Ftp.UploadFile, File.ReadAllBytes(localFile)).Dispose();
        }

        public void Disconnect() => connected = false;

        FtpWebResponse Send(string path, string method, byte[] content = null)
        {
            string host = HostAddress.Contains("://") ? new Uri(HostAddress).Host : HostAddress.Trim('/');
            var request = (FtpWebRequest)WebRequest.Create(new UriBuilder("ftp", host, Port, path).Uri);
            request.Method = method;
            request.Credentials = new NetworkCredential(string.IsNullOrEmpty(UserName) ? "anonymous" : UserName, Password ?? "");
            request.Timeout = request.ReadWriteTimeout = ReadWriteTimeout;
            request.KeepAlive = false;
            request.UsePassive = true;
            if (Proxy.Type == ProxyType.None) request.Proxy = null;
            if (content != null) using (var stream = request.GetRequestStream()) stream.Write(content, 0, content.Length);
            return (FtpWebResponse)request.GetResponse();
        }
    }
}

namespace KellermanSoftware.NetSFtpLibrary
{
    public enum ProxyType { None }

    public class ProxyInfo
    {
        public ProxyType Type { get; set; }
        public string Host { get; set; }
    }

    public class SFTP
    {
        readonly string licenseUser, licenseKey;
        bool connected;

        public SFTP(string licenseUser, string licenseKey) { this.licenseUser = licenseUser; this.licenseKey = licenseKey; }

        public string HostAddress { get; set; }
        public int Port { get; set; } = 22;
        public string UserName { get; set; }
        public string Password { get; set; }
        public string SshKeyFile { get; set; }
        public string SshPassphrase { get; set; }
        public bool OverwriteFiles { get; set; }
        public int ReadWriteTimeout { get; set; } = 30000;
        public ProxyInfo Proxy { get; } = new ProxyInfo();

        /// <summary>Succeeds only when an SSH server answers with its greeting on HostAddress:Port.</summary>
        public void Connect()
        {
            if (string.IsNullOrEmpty(HostAddress)) throw new InvalidOperationException("No SFTP host is set.");
            using (var client = new TcpClient())
            {
                try { if (!client.ConnectAsync(HostAddress, Port).Wait(ReadWriteTimeout)) throw new TimeoutException("No SFTP server answered at " + HostAddress + ":" + Port); }
                catch (AggregateException ex) { throw ex.InnerException; }
                var stream = client.GetStream();
                stream.ReadTimeout = ReadWriteTimeout;
                var buffer = new byte[256];
                int n = stream.Read(buffer, 0, buffer.Length);
                if (!Encoding.ASCII.GetString(buffer, 0, n).StartsWith("SSH-")) throw new IOException("The server at " + HostAddress + ":" + Port + " is not an SSH server.");
            }
            connected = true;
        }

        /// <summary>This stand-in opens no SFTP session, so no folder is ever confirmed.</summary>
        public bool DirectoryExists(string folder)
        {
            if (!connected) throw new InvalidOperationException("Not connected.");
            return false;
        }

        public void Disconnect() => connected = false;
    }
}
