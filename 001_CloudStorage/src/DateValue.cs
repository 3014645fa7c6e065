/*
 * Parses and formats dates for the certificate code and wraps one DateTime value. ParseDate tries
 * every pattern in DateFormats with en-US names, retries after swapping a trailing zone
 * abbreviation for a numeric offset, and may shift the result by an hour for daylight saving;
 * every parse failure becomes ServiceException 202. FormatDateTime writes offsets without a colon.
 * Instances hold a local time that the add methods change in place.
 */
namespace CloudStorage {
	using System;
	using System.Globalization;
	using System.Timers;
	using System.Web;
	using System.Net.Sockets;

    internal sealed class DateValue
	{
		/// <summary>
		/// Fixed en-US names keep month and day names the same whatever the machine culture.
		/// </summary>
		private static System.Globalization.DateTimeFormatInfo formatInfo = new System.Globalization.CultureInfo("en-US").DateTimeFormat;
		/// <summary>
		/// ParseExact accepts a text matching any pattern here; the last one is the pattern
		/// Certificate2.CheckValidity passes to FormatNow, so that round trip depends on it staying
		/// in the list.
		/// </summary>
		public static string[] DateFormats = new string[] {
			"ddd, d MMM yy HH:mm:ss zzz",
			"ddd, d MMM yyyy HH:mm:ss zzz",

			"d MMM yy HH:mm:ss zzz",
			"d MMM yyyy HH:mm:ss zzz",

			/* Other common dateformats */
			"MM/dd/yyyy HH:mm:ss",
			"ddd, d MMM yy HH:mm:ss zz",
			"ddd, d MMM yyyy HH:mm:ss zz",
			"ddd, d MMM yy HH:mm:ss zzz",
			"ddd, d MMM yyyy HH:mm:ss zzz",
			"ddd, d MMM yy HH:mm:ss z",
			"ddd, d MMM yyyy HH:mm:ss z",

			"ddd, dd MMM yyyy HH:mm:ss 'GMT'",

			/* Other common dateformats */
			"dddd, MMMM dd, yyyy h:mm:ss tt",
			"dddd, MMMM dd yyyy h:mm tt",

			/* Standard (invariant) formats */
			"R", "s", "U", "u", "G", "g", "F", "f",

			/* Other common dateformats */
			"yyMMddHHmmssZ", "yyyyMMddHHmmssZ",
			"yyMMddHHmmsszzzz", "yyyyMMddHHmmsszzzz", "yyyyMMddHHmmssffff",

			"dd-MMM-yyyy HH:mm:ss"
		};
		/// <summary>
		/// A DateTime of zero ticks means no date; GetUtcOffsetHours swaps it for the current time.
		/// </summary>
		private static readonly System.DateTime Empty = new System.DateTime(0);
		private static bool IsEmpty(System.DateTime date) { return date == Empty; }
		public static string FormatNow(string format) { return new DateValue().Format(format); }
		internal static System.DateTime ParseDate(string text) { return ParseWithFormats(text, true); }
		internal static System.DateTime ParseWithFormats(string text, bool adjustDaylight)
		{
			return ParseDateString(text, DateFormats, adjustDaylight);
		}
		internal static System.DateTime ParseDateString(string text, string[] formats, bool adjustDaylight)
		{
			try
			{
				System.DateTime result;
				try
				{
					result = System.DateTime.ParseExact(text, formats, formatInfo, System.Globalization.DateTimeStyles.AllowWhiteSpaces);
				}
				catch (System.Exception ex)
				{
					// Pairs of zone abbreviation and offset. The first abbreviation in table order
					// that the upper-cased text ends with is replaced, so text ending in CEST
					// matches CEST before EST, and 12:00:00 EST becomes 12:00:00 -05:00 before the
					// second attempt.
					string[] zones = new string[] {
						"ACDT", "+10:30", "ACST", "+09:30", "ADT", "-03:00", "AEDT", "+11:00", "AEST", "+10:00",
						"AHDT", "-09:00", "AHST", "-10:00", "AST", "-04:00", "AT", "-02:00", "AWDT", "+09:00",
						"AWST", "+08:00", "BAT", "+03:00", "BDST", "+02:00", "BET", "-11:00", "BST", "-03:00",
						"BT", "+03:00", "BZT2", "-03:00", "CADT", "+10:30", "CAST", "+09:30", "CAT", "-10:00",
						"CCT", "+08:00", "CDT", "-05:00", "CED", "+02:00", "CET", "+01:00", "CEST", "+02:00",
						"CST", "-06:00", "EAST", "+10:00", "EDT", "-04:00", "EED", "+03:00", "EET", "+02:00",
						"EEST", "+03:00", "EST", "-05:00", "FST", "+02:00", "FWT", "+01:00", "GMT", "+00:00",
						"GST", "+10:00", "HDT", "-09:00", "HST", "-10:00", "IDLE", "+12:00", "IDLW", "-12:00",
						"IST", "+05:30", "IT", "+03:30", "JST", "+09:00", "JT", "+07:00", "MDT", "-06:00",
						"MED", "+02:00", "MET", "+01:00", "MEST", "+02:00", "MEWT", "+01:00", "MST", "-07:00",
						"MT", "+08:00", "NDT", "-02:30", "NFT", "-03:30", "NT", "-11:00", "NST", "+06:30",
						"NZ", "+11:00", "NZST", "+12:00", "NZDT", "+13:00", "NZT", "+12:00", "PDT", "-07:00",
						"PST", "-08:00", "ROK", "+09:00", "SAD", "+10:00", "SAST", "+09:00", "SAT", "+09:00",
						"SDT", "+10:00", "SST", "+02:00", "SWT", "+01:00", "USZ3", "+04:00", "USZ4", "+05:00",
						"USZ5", "+06:00", "USZ6", "+07:00", "UT", "-00:00", "UTC", "-00:00", "UZ10", "+11:00",
						"WAT", "-01:00", "WET", "-00:00", "WST", "+08:00", "YDT", "-08:00", "YST", "-09:00",
						"ZP4", "+04:00", "ZP5", "+05:00", "ZP6", "+06:00", "Z", "+00:00"
					};
					bool found = false;
					int index;
					for (index = 0; index < zones.Length; index += 2)
					{
						if (text.ToUpper().EndsWith(zones[index], StringComparison.Ordinal))
						{
							found = true;
							break;
						}
					}

					if (found)
					{
						text = text.Substring(0, text.Length - zones[index].Length) + zones[index + 1];
						result = System.DateTime.ParseExact(text, formats, formatInfo, System.Globalization.DateTimeStyles.AllowWhiteSpaces);
					}
					else
					{
						// With no known zone the first parse error is rethrown, and the outer
						// catch turns it into 202.
						throw ex;
					}
				}

				// When the registry does not disable dynamic daylight time, a result whose
				// daylight state differs from the current one is moved one hour: a date in
				// daylight time read while daylight time is off loses an hour, and the reverse
				// gains one. Registry errors leave the result unchanged.
				if (adjustDaylight)
				{
					if (!StringUtil.I())
					{
						try
						{
							Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\Control\\TimeZoneInformation");
							if (key != null)
							{
								bool dynamicDaylightDisabled = ((int)key.GetValue("DynamicDaylightTimeDisabled", 0)) == 1;
								if (!dynamicDaylightDisabled)
								{

									System.TimeZone zone = System.TimeZone.CurrentTimeZone;
									if (zone.IsDaylightSavingTime(result) && !zone.IsDaylightSavingTime(System.DateTime.Now))
									{
										result = result.AddHours(-1.0);
									}
									else if (!zone.IsDaylightSavingTime(result) && zone.IsDaylightSavingTime(System.DateTime.Now))
									{
										result = result.AddHours(1.0);
									}
								}
								key.Close();
							}
						}
						catch
						{
							// Chicken out
						}
					}
				}
				return result;
			}
			catch (System.Exception)
			{
				throw new ServiceException(202, "Date string is in an unknown format.");
			}
		}

		/// <summary>
		/// Formats with en-US names, then removes the colon from any sign, two digits, colon, two
		/// digits offset, so +05:30 becomes +0530; any failure throws 202.
		/// </summary>
		internal static string FormatDateTime(System.DateTime date, string format)
		{
			try
			{
				string text = date.ToString(format, formatInfo);
				string result = PatternMatcher.Replace(text, "([+-]\\d\\d):(\\d\\d)", "$1$2");
				return result;
			}
			catch (System.Exception)
			{
			}
			throw new ServiceException(202, "Could not understand date format string.");
		}
		public static int GetUtcOffsetHours(System.DateTime date)
		{
			System.TimeZone zone = System.TimeZone.CurrentTimeZone;
			int hours = zone.GetUtcOffset(IsEmpty(date) ? System.DateTime.Now : date).Hours;
			return hours;
		}
		//Factory Methods
		public static DateValue Current()
		{
			return new DateValue();
		}

		//Constructors
		public DateValue() : this(System.DateTime.Now)
		{
		}
		public DateValue(System.DateTime date)
		{
			this.value = date;
		}
		/// <summary>
		/// Counts milliseconds from the Unix epoch in UTC and stores the local time, so 0 gives the
		/// epoch itself shown in the local zone; ToUnixMilliseconds reverses the conversion.
		/// </summary>
		public DateValue(long milliseconds)
		{
			System.DateTime date = new System.DateTime(1970, 1, 1, 0, 0, 0, System.DateTimeKind.Utc);
			date = date.AddMilliseconds(milliseconds);
			this.value = date.ToLocalTime();
		}
		/// <summary>
		/// Parses with just the given pattern and no daylight adjustment.
		/// </summary>
		public DateValue(string text, string format) : this(ParseDateString(text, new string[] { format }, false))
		{
		}

		//Instance Methods
		public override string ToString() { return this.Format("MM/dd/yyyy HH:mm:ss"); }
		public string Format(string format)
		{
			return FormatDateTime(this.ToDateTime(), format);
		}

		public System.DateTime ToDateTime() { return this.value; }

		public long ToUnixMilliseconds()
		{
			System.DateTime epoch = new System.DateTime(1970, 1, 1, 0, 0, 0, System.DateTimeKind.Utc);

			return (long)((this.value.ToUniversalTime() - epoch).TotalMilliseconds);
		}
		public string FormatUtc(string format)
		{
			return FormatDateTime(this.value.ToUniversalTime(), format);
		}

		public int GetOffsetHours()
		{
			return GetUtcOffsetHours(this.ToDateTime());
		}
		/// <summary>
		/// Both add methods change this instance and return it, so calls can be chained.
		/// </summary>
		public DateValue AddHours(int hours)
		{
			this.value = this.value.AddHours(hours);
			return this;
		}
		public DateValue AddSeconds(int seconds)
		{
			this.value = this.value.AddSeconds(seconds);
			return this;
		}
		public int CompareTo2(DateValue other)
		{
			return this.ToDateTime().CompareTo(other.ToDateTime());
		}



		//Instance Variables
		private System.DateTime value;
	};
}
