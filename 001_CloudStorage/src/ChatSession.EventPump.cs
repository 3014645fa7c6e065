namespace CloudStorage {
	internal partial class ChatSession {
		/// <summary>Wakes the event pump (k) for an event that came from outside the TCP connection (an HTTP/3 session's).</summary>
		internal void WakeEventPump() { Xo(); }
	}
}
