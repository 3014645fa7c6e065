/*
 * Holds a set of device and locale strings plus two integer dimensions, each read and written
 * through its own Get/Set pair, and can push some of them into an OAuthClient2 passed to the
 * constructor. BuildProfile copies six fields into the client: platform becomes the client id,
 * user agent the auth URL, width the client profile, height the grant type, language the client
 * secret and manufacturer the scope. It then returns the client's authorization URL. Reset returns
 * every field to empty or zero but keeps the client reference.
 */
using System.Runtime.CompilerServices;
namespace CloudStorage {
	/// <summary>
	/// A container class for a client profile
	/// <remarks>
	/// This class exposes the properties of a client profile.
	/// </remarks>
	/// </summary>
	 internal sealed class ClientProfile : CloneableBase {
		#region Private Fields
		private string deviceId = "";
		private string deviceName = "";
		private string manufacturer = "";
		private string platform = "";
		private string locale = "";
		private int width = 0;
		private int height = 0;
		private string timezone = "";
		private string language = "";
		private string userAgent = "";
		private string region = "";
		/// <summary>
		/// Set only by the one-argument constructor; while it is null, BuildProfile returns an
		/// empty string and sets nothing.
		/// </summary>
		private OAuthClient2 client = null;
		#endregion

		#region Constructors
		public ClientProfile() {}

		public ClientProfile(OAuthClient2 client) {
			this.client = client;
		}
		#endregion

		#region Properties

		public string GetDeviceId() {
			return deviceId;
		}

		public string GetDeviceName() {
			return this.deviceName;
		}

		public string GetManufacturer() {
			return manufacturer;
		}

		public string GetPlatform() {
			return platform;
		}

		public string GetLocale() {
			return locale;
		}

		public int GetWidth() {
			return width;
		}

		public int GetHeight() {
			return height;
		}

		public string GetTimezone() {
			return timezone;
		}

		public string GetLanguage() {
			return language;
		}

		public string GetUserAgent() {
			return userAgent;
		}

		public string GetRegion() {
			return this.region;
		}

		/// <summary>
		/// The null check runs before the width check, so a profile without a client returns ""
		/// even when width is 2. With a client, width 2 raises ServiceException 202 before any
		/// setter runs, which leaves the client unchanged.
		/// </summary>
		public string BuildProfile() {
			if (this.client == null) return "";
			if (this.GetWidth() == 2) { 
				throw new ServiceException(202, "Unsupported client profile Device.");
			}
			this.client.SetClientId(this.GetPlatform());
			this.client.SetAuthURL(this.GetUserAgent());
			this.client.SetClientProfile(this.GetWidth());
			this.client.SetGrantType(this.GetHeight());
			this.client.SetClientSecret(this.GetLanguage());
			this.client.SetScope(this.GetManufacturer());
			return this.client.GetAuthorizationURL();
		}
		#endregion

		#region Internal Methods
		public void SetDeviceId(string value) {
			deviceId = value;
		}

		public void SetDeviceName(string value) {
			deviceName = value;
		}

		public void SetManufacturer(string value) {
			manufacturer = value;
		}

		public void SetPlatform(string value) {
			platform = value;
		}

		public void SetLocale(string value) {
			locale = value;
		}

		public void SetWidth(int value) {
			width = value;
		}

		public void SetHeight(int value) {
			height = value;
		}

		public void SetTimezone(string value) {
			timezone = value;
		}

		public void SetLanguage(string value) {
			language = value;
		}

		public void SetUserAgent(string value) {
			userAgent = value;
		}

		public void SetRegion(string value) {
			region = value;
		}

		/// <summary>
		/// The client is not cleared, so a reset profile can be filled again and built against the
		/// same OAuthClient2.
		/// </summary>
		public void Reset() {
			deviceId = "";
			deviceName = "";
			manufacturer = "";
			platform = "";
			locale = "";
			width = 0;
			height = 0;
			timezone = "";
			language = "";
			userAgent = "";
			region = "";
		}
		
		#endregion
	}
}
