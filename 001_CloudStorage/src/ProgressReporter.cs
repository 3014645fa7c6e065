namespace CloudStorage {
	/// <summary>
	/// Hands a transfer's progress (percent) on to the component that hosts it:
	/// hosts that take progress implement IDecoderOwner.
	/// </summary>
	internal sealed class ProgressReporter {
		private readonly IDecoderOwner host;
		private readonly object config;
		private int last = -1;

		public ProgressReporter(object host, object config) {
			this.host = host as IDecoderOwner;
			this.config = config;
		}

		/// <summary>Reports a percentage; a repeat of the last one is not reported again.</summary>
		public void mA(int percent) {
			if (percent == last) return;
			last = percent;
			if (host != null) host.k(percent);
		}

		/// <summary>Starts over (a client's reinitialization): the next percentage is reported whatever it is.</summary>
		public System.Threading.Tasks.Task Y() {
			last = -1;
			return System.Threading.Tasks.Task.FromResult(0);
		}
	}
}
