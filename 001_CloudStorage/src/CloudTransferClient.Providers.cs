using System;
using System.Text;
using System.Text.RegularExpressions;

namespace CloudStorage {
	/// <summary>The other half of CloudTransferClient: the back ends it creates on first use, the config
	/// lines it hands to each of them, and the sink through which they report.</summary>
	internal sealed partial class CloudTransferClient : ITransferSink {
		FtpTransfer ftpTransfer;
		DigitalOceanSpacesTransfer digitalOceanTransfer;
		GoogleDriveTransfer googleDriveTransfer;
		HttpTransfer httpTransfer;
		SftpTransfer sftpTransfer;
		WebDavTransfer webDavTransfer;
		readonly StringList configLines = new StringList();

		/// <summary>Runs a "name" or "name=value" request; the lines that set a value are kept and handed to the
		/// back end before each action.</summary>
		public new string Config(string line) {
			string result = GetOrSetConfig(new ConfigLine(line));
			if ((line ?? "").IndexOf('=') > 0) configLines.Add(line);
			return result;
		}

		string GetConfigSettings() {
			StringBuilder text = new StringBuilder();
			for (int i = 0; i < configLines.count(); i++) text.Append(configLines.get(i)).Append("\r\n");
			return text.ToString();
		}
	}

	/// <summary>An item of CloudTransferClient's FileList.</summary>
	internal sealed class DirectoryEntry {
		private readonly string fileName, modified, extra;
		private readonly bool isDir;
		private readonly long size;
		public DirectoryEntry(string fileName, string modified, bool isDir, long size, string extra) {
			this.fileName = fileName ?? ""; this.modified = modified ?? ""; this.isDir = isDir; this.size = size; this.extra = extra ?? "";
		}
		public string getFileName() { return fileName; }
		public string getModified() { return modified; }
		public bool getIsDir() { return isDir; }
		public long getSize() { return size; }
		/// <summary>The back end's own name of the item (a key, href or id), else the file name.</summary>
		public string getNormalizedFileName() { return extra.Length > 0 ? extra : fileName; }
	}

	/// <summary>File masks: * any run of chars, ? one char.</summary>
	internal static class PathMatcher {
		public static bool Matches(string file, string pattern, bool ignoreCase) {
			string regex = "^" + Regex.Escape(pattern ?? "").Replace("\\*", ".*").Replace("\\?", ".") + "$";
			return Regex.IsMatch(file ?? "", regex, ignoreCase ? RegexOptions.IgnoreCase : RegexOptions.None);
		}
	}
}
