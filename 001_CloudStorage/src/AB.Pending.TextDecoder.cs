using System.Text;

namespace CloudStorage {
	/// <summary>
	/// TextDecoder's names that the HTTP stack calls and part AB's TextDecoder does not hold yet (part AH, pending):
	/// extension methods, so that members of the same names in TextDecoder itself take their place. Delete this
	/// file once TextDecoder declares them.
	/// </summary>
	internal static class TextDecoderPending {
		/// <summary>The charset's .NET encoding (UTF-8 when the name is unknown).</summary>
		public static Encoding GetEncoding(this TextDecoder decoder) {
			try {
				return Encoding.GetEncoding(decoder.q());
			} catch (System.ArgumentException) {
				return Encoding.UTF8;
			}
		}

		/// <summary>Decodes count bytes of data from offset.</summary>
		public static string I(this TextDecoder decoder, byte[] data, int offset, int count) {
			byte[] part = new byte[count];
			System.Buffer.BlockCopy(data, offset, part, 0, count);
			return decoder.Y(part);
		}
	}
}
