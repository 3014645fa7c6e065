namespace CloudStorage {
	/// <summary>Receives the events of the HTTP component: the owner that creates an HttpRequestSender
	/// (the public component) implements it and is handed in as the sender's owner.</summary>
	internal interface EventListener {
		/// <summary>Error.</summary>
		void b(int errorCode, string description);
		/// <summary>EndTransfer.</summary>
		void C(int direction);
		/// <summary>StartTransfer.</summary>
		void f(int direction);
		void FireSSLServerAuthentication(byte[] certEncoded, string certSubject, string certIssuer, string status, bool[] accept);
		void FireSSLStatus(string message);
		/// <summary>Log.</summary>
		void L(int logLevel, string message, string logType);
		/// <summary>SetCookie.</summary>
		void m(string name, string value, string domain, string path, string expires, bool secure);
		/// <summary>Redirect: the handler may clear accept[0] to refuse it.</summary>
		void m(string location, bool[] accept);
		/// <summary>ConnectionStatus.</summary>
		void n(string connectionEvent, int statusCode, string description);
		/// <summary>Error raised by the async operations.</summary>
		void o(int errorCode, string description);
		/// <summary>Header.</summary>
		void q(string field, string value);
		/// <summary>DoProgress of an HTTP/2 or HTTP/3 stream.</summary>
		void S(int streamId, string text);
		/// <summary>Transfer.</summary>
		void v(int direction, long bytesTransferred, int percentDone, byte[] text);
		/// <summary>Status: HTTP version, status code and description.</summary>
		void y(string httpVersion, int statusCode, string description);
	}
}
