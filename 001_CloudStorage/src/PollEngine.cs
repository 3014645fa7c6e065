using System;
using System.Globalization;

namespace CloudStorage {
	/// <summary>A point in time (UTC) of the async clients: now, a deadline some seconds ahead, a
	/// date parsed from or written in a .NET format, milliseconds since the Unix epoch.</summary>
	internal sealed class PollEngine {
		private static readonly DateTime Epoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
		private readonly DateTime time;

		/// <summary>Now.</summary>
		public PollEngine() : this(DateTime.UtcNow) {
		}

		/// <summary>The date in value, written in format (e.g. the HTTP date form).</summary>
		public PollEngine(string value, string format) {
			time = DateTime.ParseExact(value.Trim(), format, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal | DateTimeStyles.AdjustToUniversal);
		}

		private PollEngine(DateTime time) {
			this.time = time;
		}

		/// <summary>Now.</summary>
		public static PollEngine Now() {
			return new PollEngine();
		}

		/// <summary>This time plus some seconds.</summary>
		public PollEngine AddSeconds(int seconds) {
			return new PollEngine(time.AddSeconds(seconds));
		}

		/// <summary>Compares with another time: negative when earlier, 0 when equal, positive when later.</summary>
		public int CompareTo(PollEngine other) {
			return time.CompareTo(other.time);
		}

		/// <summary>Milliseconds since 1970-01-01 UTC.</summary>
		public long ToUnixMilliseconds() {
			return (long)(time - Epoch).TotalMilliseconds;
		}

		/// <summary>The time written in a .NET format.</summary>
		public string Format(string format) {
			return time.ToString(format, CultureInfo.InvariantCulture);
		}
	}
}
