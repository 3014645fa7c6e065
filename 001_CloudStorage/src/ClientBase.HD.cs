using System;
using System.Globalization;
using System.Threading.Tasks;

namespace CloudStorage {
	/// <summary>ClientBase's names that the WebHDFS client calls and the contracts do not hold yet:
	/// the response JSON selected by path, its i-th child ("path/[i]"), its values, and the request body.</summary>
	internal abstract partial class ClientBase {
		/// <summary>Selects the index-th child (1-based) of a path.</summary>
		protected internal void SelectChild(string path, int index) { ResponseJson.SelectXPath(path + "/[" + index.ToString(CultureInfo.InvariantCulture) + "]"); }
		/// <summary>Selects a path under the index-th child (1-based) of a path.</summary>
		protected internal void SelectUnderChild(string path, int index, string suffix) {
			ResponseJson.SelectXPath(path + "/[" + index.ToString(CultureInfo.InvariantCulture) + "]" + suffix);
		}
	}
}
