using System;
using System.IO;
using System.Net.Sockets;

namespace CloudStorage {
	/// <summary>The async family's error: a numeric code and a message, optionally wrapping the cause.</summary>
	internal class ApiException : Exception {
		private readonly int code;

		public ApiException(int code, string message) : base(message) { this.code = code; }
		public ApiException(Exception cause, int code, string message) : base(message, cause) { this.code = code; }
		public ApiException(string message) : base(message) { code = -1; }
		/// <summary>Wraps an exception with its own code and message.</summary>
		public ApiException(Exception cause) : base(ErrorMessage(cause), cause) { code = ErrorCode(cause); }
		public ApiException(Exception cause, string message) : base(message, cause) { code = ErrorCode(cause); }

		public int GetCode() { return code; }
		public string GetMessage() { return Message; }

		/// <summary>The code of an error: an ApiException's own, a socket's error number, else -1.</summary>
		public static int ErrorCode(Exception ex) {
			for (Exception e = ex; e != null; e = e.InnerException) {
				if (e is ApiException api) return api.code;
				if (e is SocketException se) return se.ErrorCode;
			}
			return -1;
		}
		public static int GetErrorCode(Exception ex) { return ErrorCode(ex); }

		public static string ErrorMessage(Exception ex) { return ex == null ? "" : ex.Message; }
		public static string GetErrorMessage(Exception ex) { return ErrorMessage(ex); }
		public static string GetMessage(Exception ex) { return ErrorMessage(ex); }
	}

	/// <summary>The sync family's error: a numeric code and a message.</summary>
	internal class ServiceException : Exception {
		private readonly int code;

		public ServiceException(int code, string message) : base(message) { this.code = code; }
		public ServiceException(Exception cause, int code, string message) : base(message, cause) { this.code = code; }
		public ServiceException(string message) : base(message) { code = -1; }
		/// <summary>Wraps an exception with its own code and message.</summary>
		public ServiceException(Exception cause) : base(ErrorMessage(cause), cause) { code = ErrorCode(cause); }

		public int getCode() { return code; }
		public int g() { return code; }

		/// <summary>The code of an error: a ServiceException's own, a socket's error number, else -1.</summary>
		public static int ErrorCode(Exception ex) {
			for (Exception e = ex; e != null; e = e.InnerException) {
				if (e is ServiceException se) return se.code;
				if (e is SocketException so) return so.ErrorCode;
			}
			return -1;
		}
		public static string ErrorMessage(Exception ex) { return ex == null ? "" : ex.Message; }
	}
}
