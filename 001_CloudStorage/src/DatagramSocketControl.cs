/*
 * Wraps a UDP socket behind a string-keyed option interface. ExecuteCommandAsync reads and writes
 * settings that are cached in fields, and a few of them are also pushed to the live socket while
 * active. SetActiveAsync(true) runs CreateSocketAsync, which binds, applies the cached options,
 * optionally connects and starts a self-renewing receive loop; deactivating or CloseAsync shuts
 * the socket down. Sends go through SendSegmentAsync, which resolves the remote endpoint lazily
 * and lets one send run at a time through the readyToSend flag. Each received datagram is copied
 * out and passed to the overridable HandleDataAsync before the next receive is posted, and
 * callbacks tied to a replaced socket are ignored by comparing them against the current socket
 * field.
 */
using System;
using System.Collections;
using System.Text;
using System.Threading.Tasks;
using System.Net;
using System.Net.Sockets;

namespace CloudStorage
{
#pragma warning disable CS0219, CS0168, CS1591, CS8632

	/// <summary>
	/// The base class inherited by all Async UDP classes.
	/// </summary>
	internal partial class DatagramSocketControl : IConnectionSettings
	{
		/// <summary>
		/// True only when the runtime version text begins with 4.0.30319; the constructor stores
		/// the result in recreateSendArgs, which makes SendSegmentAsync allocate a new
		/// SocketAsyncEventArgs and AsyncSendOperation for every send.
		/// </summary>
		protected bool IsFramework40()
		{
			if (System.Environment.Version.ToString().StartsWith("4.0.30319"))
			{
				return true;
			}
			else return false;
		}

		/// <summary>
		/// Sets both the receive buffer size and the most bytes one receive can take. It is read
		/// only when CreateSocketAsync allocates receiveBuffer, which is why SetMaxPacketSize
		/// refuses changes while active.
		/// </summary>
		private int maxPacketSize = 4096;
		
		/// <summary>
		/// Reused by every receive on the current socket, so OnReceiveCompleted copies each
		/// datagram out before handing it on.
		/// </summary>
		private byte[] receiveBuffer = new byte[4096];
		
		/// <summary>
		/// Holds the caller's text until a DNS lookup replaces it with the resolved address text;
		/// remoteHostName keeps the caller's text.
		/// </summary>
		private string remoteHost = "";
		
		private string remoteHostName = "";
		
		private int remotePort = 0;
		
		private string localHost = "";
		
		private int localPort = 0;
		
		/// <summary>
		/// Assigned by SetActiveAsync only after CreateSocketAsync returns, so code running during
		/// activation, such as SetLocalHost, still sees false and may change inactive-only
		/// settings.
		/// </summary>
		private bool active = false;
		
		/// <summary>
		/// Zero where the platform major version is 6 or later. ApplySocketOptions and
		/// SetInBufferSize apply only sizes above 2048, so 0 leaves the operating system default in
		/// place.
		/// </summary>
		private int inBufferSize = (PlatformInfo.GetMajorVersion() < 6) ? 65536 : 0;
		
		private int outBufferSize = (PlatformInfo.GetMajorVersion() < 6) ? 65536 : 0;
		
		private bool receiveEnabled = true;
		
		/// <summary>
		/// When true, CreateSocketAsync connects the socket to the remote endpoint, and RemoteHost
		/// and RemotePort can no longer change while active.
		/// </summary>
		private bool connectMode = false;
		
		private bool dontRoute = false;
		protected bool useIPv6 = false;
		/// <summary>
		/// 0 and 1 mirror useIPv6. 2 makes useIPv6 follow the family of whichever local or remote
		/// address was resolved last.
		/// </summary>
		protected int ipVersionSetting = 0;
		
		/// <summary>
		/// Cleared for the duration of each send, so a second send started while one is in flight
		/// fails with code 135.
		/// </summary>
		private bool readyToSend = false;
		protected int timeToLive = 0;
		
		private bool shareLocalPort = false;
		
		protected bool dontFragment = false;
		protected int typeOfService = 0;
		protected short qosTrafficType = 0;
		
		protected int customOption = 0;
		
		protected IntPtr nativeHandle = IntPtr.Zero;
		
		protected int socketFlags = 0;
		
		protected bool acceptConnection = false;
		protected int logLevel = 1;
		/// <summary>
		/// One args object per socket, tagged with that socket through UserToken by
		/// EnsureReceiveArgs.
		/// </summary>
		private SocketAsyncEventArgs receiveEventArgs = null;
		/// <summary>
		/// True while StartReceive runs the handler of a receive that completed synchronously;
		/// receiveAgain records that the handler asked for another receive, so the loop posts it
		/// instead of recursing.
		/// </summary>
		private bool receiveInline = false;
		private bool receiveAgain = false;
		protected SocketAsyncEventArgs sendEventArgs = new SocketAsyncEventArgs();
		protected AsyncSendOperation sendAwaitable = null;
		private int hostVersion = 0;
		protected Socket socket = null;
		
		protected IPAddress localAddress = null;
		
		protected EndPoint localEndPoint = null;
		
		protected IPAddress remoteAddress = null;
		
		protected EndPoint remoteEndPoint = null;
		protected EndPoint receiveEndPoint = null;
		private IPAddress destinationAddress = null;
		
		/// <summary>
		/// Unknown is -1 in the enum and means that GetAddressFamily chooses by useIPv6; any
		/// non-negative value set through the AddressFamily option is used as it stands.
		/// </summary>
		private AddressFamily addressFamily = AddressFamily.Unknown;
		
		/// <summary>
		/// When true, receives use ReceiveMessageFromAsync so the datagram's destination address
		/// can be stored in destinationAddress.
		/// </summary>
		private bool capturePacketInfo = false;
		/// <summary>
		/// When true, SetRemoteHost only stores the text, and the lookup happens in
		/// ResolveRemoteEndPointAsync on the first send or connect.
		/// </summary>
		protected bool delayHostResolution = true;
		protected bool recreateSendArgs = true;
		
		/// <summary>
		/// The send args and their awaitable are created once here and reused, unless
		/// recreateSendArgs is set.
		/// </summary>
		internal DatagramSocketControl(object owner)
			: base(owner)
		{
			sendAwaitable = new AsyncSendOperation(sendEventArgs);
			recreateSendArgs = IsFramework40();
		}

		/// <summary>
		/// Runs synchronously, so the returned task has already completed.
		/// </summary>
		public virtual async Task ResetStateAsync()
		{
			ResetState();
		}
		
		public virtual void Reset()
		{
			this.ResetState();
		}
		
		/// <summary>
		/// Restores field defaults. logLevel, dontFragment, delayHostResolution, acceptConnection,
		/// ipVersionSetting, remoteHostName and recreateSendArgs keep their current values.
		/// </summary>
		protected internal virtual void ResetState()
		{
			maxPacketSize = 4096;
			receiveBuffer = new byte[4096];
			remoteHost = "";
			remotePort = 0;
			localHost = "";
			localPort = 0;
			active = false;
			inBufferSize = (PlatformInfo.GetMajorVersion() < 6) ? 65536 : 0;
			outBufferSize = (PlatformInfo.GetMajorVersion() < 6) ? 65536 : 0;
			receiveEnabled = true;
			connectMode = false;
			dontRoute = false;
			useIPv6 = false;
			readyToSend = false;
			timeToLive = 0;
			shareLocalPort = false;
			typeOfService = 0;
			qosTrafficType = 0;
			customOption = 0;
			nativeHandle = IntPtr.Zero;
			socketFlags = 0;
			hostVersion = 0;
			socket = null;
			localAddress = null;
			localEndPoint = null;
			remoteAddress = null;
			remoteEndPoint = null;
			receiveEndPoint = null;
			destinationAddress = null;
			addressFamily = AddressFamily.Unknown;
			capturePacketInfo = false;
		}
		
		public override void Dispose(bool disposing)
		{
			// Only a non-zero native handle is passed to CloseHandle, after the base disposal has
			// run.
			base.Dispose(disposing);
			if (nativeHandle != IntPtr.Zero) HandleHelper.CloseHandle(ref nativeHandle);
		}
		
		/// <summary>
		/// Each recognised option returns its current value as text for a query and an empty string
		/// after a set; MaxPacketSize and MaxMessageSize are aliases. Names not matched here fall
		/// through to the base class.
		/// </summary>
		protected internal override async Task<string> ExecuteCommandAsync(CommandRequest request)
		{
			if (request.IsOption("MaxPacketSize") || request.IsOption("MaxMessageSize"))
			{
				if (!request.IsQuery())
				{
					this.SetMaxPacketSize(request.GetInt());
					return "";
				}
				else
				{
					return this.GetMaxPacketSize() + "";
				}
			}
			else if (request.IsOption("InBufferSize"))
			{
				if (!request.IsQuery())
				{
					this.SetInBufferSize(request.GetInt());
					return "";
				}
				else
				{
					return this.GetInBufferSize() + "";
				}
			}
			else if (request.IsOption("OutBufferSize"))
			{
				if (!request.IsQuery())
				{
					this.SetOutBufferSize(request.GetInt());
					return "";
				}
				else
				{
					return this.GetOutBufferSize() + "";
				}
			}
			else if (request.IsOption("AbsoluteTimeout"))
			{
				if (!request.IsQuery())
				{
					this.SetAbsoluteTimeout(request.GetBool());
					return "";
				}
				else
				{
					return this.GetAbsoluteTimeout() + "";
				}
			}
			else if (request.IsOption("TimeToLive"))
			{
				if (!request.IsQuery())
				{
					this.SetTimeToLive(request.GetInt());
					return "";
				}
				else
				{
					return this.GetTimeToLive() + "";
				}
			}
			else if (request.IsOption("QOSFlags"))
			{
				if (!request.IsQuery())
				{
					this.SetTypeOfService(request.GetInt());
					return "";
				}
				else
				{
					return this.GetTypeOfService() + "";
				}
			}
			else if (request.IsOption("ShareLocalPort"))
			{
				if (!request.IsQuery())
				{
					this.SetShareLocalPort(request.GetBool());
					return "";
				}
				else
				{
					return this.GetShareLocalPort() + "";
				}
			}
			else if (request.IsOption("SocketHandle"))
			{
				if (!request.IsQuery())
				{
					this.SetSocket(request.GetString());
					return "";
				}
				else
				{
					return this.GetSocket() + "";
				}
			}
			else if (request.IsOption("UseIPv6"))
			{
				if (request.IsQuery())
				{
					return this.useIPv6 + "";
				}
				// The text "2" selects automatic family choice (ipVersionSetting 2, with useIPv6
				// provisionally true); any other text is read as a boolean, giving setting 1 or 0.
				if (request.GetString().Trim().Equals(2 + ""))
				{
					this.useIPv6 = true;
					this.ipVersionSetting = 2;
				}
				else
				{
					this.useIPv6 = request.GetBool();
					this.ipVersionSetting = this.useIPv6 ? 1 : 0;
				}
				return "";
			}
			else if (request.IsOption("QOSTrafficType"))
			{
				if (request.IsQuery())
				{
					return this.qosTrafficType + "";
				}
				// Known names map to 0 through 5 regardless of case, so "voice" gives 4; any other
				// text is read as an integer and narrowed to short.
				if (StringUtil2.EqualsIgnoreCase(request.GetString(),"BestEffort"))
				{
					this.qosTrafficType = 0;
				}
				else if (StringUtil2.EqualsIgnoreCase(request.GetString(),"Background"))
				{
					this.qosTrafficType = 1;
				}
				else if (StringUtil2.EqualsIgnoreCase(request.GetString(),"ExcellentEffort"))
				{
					this.qosTrafficType = 2;
				}
				else if (StringUtil2.EqualsIgnoreCase(request.GetString(),"AudioVideo"))
				{
					this.qosTrafficType = 3;
				}
				else if (StringUtil2.EqualsIgnoreCase(request.GetString(),"Voice"))
				{
					this.qosTrafficType = 4;
				}
				else if (StringUtil2.EqualsIgnoreCase(request.GetString(),"Control"))
				{
					this.qosTrafficType = 5;
				}
				else
				{
					this.qosTrafficType = (short)request.GetInt();
				}
				return "";
			}
			else if (request.IsOption("CaptureIPPacketInfo"))
			{
				if (request.IsQuery())
				{
					return (this.capturePacketInfo) ? "True" : "False";
				}
				this.capturePacketInfo = request.GetBool();
				return "";
			}
			else if (request.IsOption("DestinationAddress"))
			{
				// Read-only: a set is accepted and ignored. OnReceiveCompleted fills the value
				// only while CaptureIPPacketInfo is on.
				if (request.IsQuery())
				{
					return (this.destinationAddress == null) ? "" : this.destinationAddress.ToString();
				}
				return "";
			}
			else if (request.IsOption(""))
			{
				if (request.IsQuery())
				{
					return this.customOption + "";
				}
				this.customOption = request.GetInt();
				return "";
			}
			else if (request.IsOption("LocalHost"))
			{
				if (request.IsQuery())
				{
					return this.GetLocalHostAddress();
				}
				this.SetLocalHost(request.GetString());
				return "";
			}
			else if (request.IsOption("LocalPort"))
			{
				if (request.IsQuery())
				{
					return this.GetLocalPort() + "";
				}
				this.SetLocalPort(request.GetInt());
				return "";
			}
			else if (request.IsOption("LogLevel"))
			{
				if (request.IsQuery())
				{
					return this.GetLogLevel() + "";
				}
				this.SetLogLevel(request.GetInt());
				return "";
			}
			else if (request.IsOption("AddressFamily"))
			{
				if (request.IsQuery())
				{
					// Reported as the enum's integer value. A non-negative number set here forces
					// that family in GetAddressFamily and overrides UseIPv6.
					return ((int)this.addressFamily) + "";
				}
				this.addressFamily = (AddressFamily)request.GetInt();
				return "";
			}
			else if (request.IsOption("DontFragment"))
			{
				if (request.IsQuery())
				{
					return (this.dontFragment) ? "True" : "False";
				}
				this.dontFragment = request.GetBool();
				return "";
			}
			else if (request.IsOption("DelayHostResolution"))
			{
				if (request.IsQuery())
				{
					return (this.delayHostResolution) ? "True" : "False";
				}
				this.delayHostResolution = request.GetBool();
				return "";
			}
			else
			{
				return await base.ExecuteCommandAsync(request);
			}
		}
		
		/// <summary>
		/// When active, the current socket is closed before the new one is adopted.
		/// CreateSocketAsync later reads the adopted socket's endpoints instead of binding it.
		/// </summary>
		internal void SetSocket(object value)
		{
			if (active)
			{
				CloseSocket();
			}
			socket = (Socket)value;
		}
		
		internal object GetSocket()
		{
			return socket;
		}

		/// <summary>
		/// SendAsync, SendAllAsync and SendRangeAsync all delegate to SendSegmentAsync, so they
		/// share its rules for null data, empty data and a busy sender.
		/// </summary>
		public virtual async Task SendAsync(byte[] data)
		{
			await SendSegmentAsync(data, 0, data.Length);
		}
		
		internal async Task SendAllAsync(byte[] data)
		{
			await SendSegmentAsync(data, 0, data.Length);
		}
		
		internal async Task SendRangeAsync(byte[] data, int offset, int length)
		{
			await SendSegmentAsync(data, offset, length);
		}
		
		/// <summary>
		/// Encodes with the configured charset; if encoding yields no bytes, SendBufferAsync sends
		/// nothing.
		/// </summary>
		internal async Task SendStringAsync(string text)
		{
			await SendBufferAsync(ByteEncoder.GetBytes(text, this.GetCharset()));
		}
		
		/// <summary>
		/// When active, refreshes the cached field from the socket. A failed read is ignored, and
		/// the last cached value is returned.
		/// </summary>
		internal virtual int GetTimeToLive()
		{
			if (active)
			{
				try
				{
					timeToLive = (int)socket.GetSocketOption((socket.AddressFamily == AddressFamily.InterNetworkV6) ? SocketOptionLevel.IPv6 : SocketOptionLevel.IP, SocketOptionName.ReuseAddress);
				}
				catch
				{
				}
			}
			return timeToLive;
		}
		
		internal virtual void SetTimeToLive(int value)
		{
			// The cached value is clamped to 0..255, so 300 or -1 is stored as 255. The socket is
			// touched only when active and the value is non-zero, and a failure there surfaces as
			// code 700.
			timeToLive = ((value >= 0) && (value <= 255)) ? value : 255;
			if (active && value != 0)
			{
				try
				{
					socket.SetSocketOption((socket.AddressFamily == AddressFamily.InterNetworkV6) ? SocketOptionLevel.IPv6 : SocketOptionLevel.IP, SocketOptionName.ReuseAddress, value);
				}
				catch (Exception ex)
				{
					string message = "Could not set TimetoLive: " + ApiException.GetErrorMessage(ex);
					throw new ApiException(700, message);
				}
			}
		}
		
		internal int GetTypeOfService()
		{
			if (active)
			{
				try
				{
					typeOfService = (int)socket.GetSocketOption((socket.AddressFamily == AddressFamily.InterNetworkV6) ? SocketOptionLevel.IPv6 : SocketOptionLevel.IP, SocketOptionName.TypeOfService);
				}
				catch
				{
				}
			}
			return typeOfService;
		}
		
		/// <summary>
		/// The value is stored without a range check and is pushed even when zero. A failure while
		/// active throws 700 after the field has already changed.
		/// </summary>
		internal void SetTypeOfService(int value)
		{
			typeOfService = value;
			if (active)
			{
				try
				{
					socket.SetSocketOption((socket.AddressFamily == AddressFamily.InterNetworkV6) ? SocketOptionLevel.IPv6 : SocketOptionLevel.IP, SocketOptionName.TypeOfService, value);
				}
				catch (Exception ex)
				{
					string message = "Could not set QOSFlags: " + ApiException.GetErrorMessage(ex);
					throw new ApiException(700, message);
				}
			}
		}

		/// <summary>
		/// Runs the base close logic first, then shuts down and releases the socket.
		/// </summary>
		internal override async Task CloseAsync()
		{
			await base.CloseAsync();
			CloseSocket();
		}
		
		public virtual async Task ActivateAsync()
		{
			await SetActiveAsync(true);
		}
		
		public virtual async Task DeactivateAsync()
		{
			await SetActiveAsync(false);
		}
		
		/// <summary>
		/// Activating an active control throws 104. active is assigned only after CreateSocketAsync
		/// succeeds, and a failed CreateSocketAsync closes the socket and rethrows, so a failed
		/// activation leaves active false.
		/// </summary>
		public virtual async Task SetActiveAsync(bool value)
		{
			if (value)
			{
				if (IsActive())
				{
					throw new ApiException(104, "Control is already Active.");
				}
				await this.CreateSocketAsync();
			}
			else
			{
				if (IsActive())
				{
					CloseSocket();
				}
			}
			active = value;
		}
		
		public virtual bool IsActive()
		{
			return active;
		}
		
		/// <summary>
		/// Each option is applied in its own try so that one failure does not stop the rest. When a
		/// set fails, the field is overwritten with what the socket reports, so later getters show
		/// the effective value.
		/// </summary>
		protected virtual void ApplySocketOptions()
		{
			try
			{
				if (inBufferSize > 2048)
				{
					socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, inBufferSize);
				}
			}
			catch
			{
				try
				{
					inBufferSize = (int)socket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer);
				}
				catch
				{
				}
			}
			try
			{
				if (outBufferSize > 2048)
				{
					socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer, outBufferSize);
				}
			}
			catch
			{
				try
				{
					outBufferSize = (int)socket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer);
				}
				catch
				{
				}
			}
			try
			{
				if (dontRoute)
				{
					socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontRoute, dontRoute);
				}
			}
			catch
			{
				try
				{
					dontRoute = (bool)socket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontRoute);
				}
				catch
				{
				}
			}
			try
			{
				// Type of service is applied even when it is 0, whereas the buffer sizes and
				// DontRoute are applied only when they differ from their defaults.
				socket.SetSocketOption((socket.AddressFamily == AddressFamily.InterNetworkV6) ? SocketOptionLevel.IPv6 : SocketOptionLevel.IP, SocketOptionName.TypeOfService, typeOfService);
			}
			catch
			{
				try
				{
					typeOfService = (int)socket.GetSocketOption(useIPv6 ? SocketOptionLevel.IPv6 : SocketOptionLevel.IP, SocketOptionName.TypeOfService);
				}
				catch
				{
				}
			}
			try
			{
				this.SetTimeToLive(timeToLive);
			}
			catch
			{
				timeToLive = GetTimeToLive();
			}
			// Brings the broadcast permission into line with the target: on only when
			// remoteAddress is IPAddress.Broadcast, off otherwise.
			bool flag = ((int)socket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast) != 0);
			if (flag != IsBroadcastAddress()) socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, IsBroadcastAddress() ? 1 : 0);
		}
		
		protected virtual bool UseLinkLocalAddress()
		{
			return false;
		}
		
		/// <summary>
		/// Picks the local IPv6 address to bind when a subclass asks for link-local binding, and
		/// throws 118 when none qualifies.
		/// </summary>
		protected IPAddress FindLinkLocalAddress()
		{
			// A remote scope id above 0 pins the choice to the local address with the same scope
			// id. A scope id of 0, or no remote address, selects the first suitable address.
			long scopeId = remoteAddress?.ScopeId ?? 0;
			ArrayList arrayList = AddressCollector.GetLocalAddresses(true);
			string message;
			if (scopeId > 0)
			{
				for (int i = 0; i < arrayList.Count; i++)
				{
					IPAddress iPAddress = (IPAddress)arrayList[i];
					if (scopeId == iPAddress.ScopeId)
					{
						return iPAddress;
					}
				}
			}
			else
			{
				for (int j = 0; j < arrayList.Count; j++)
				{
					IPAddress iPAddress2 = (IPAddress)arrayList[j];
					string text = iPAddress2.ToString();
					if (!text.StartsWith("f", StringComparison.Ordinal))
					{
						continue;
					}
					// Loopback forms such as ::1 and ::1%1 are excluded.
					if (text.EndsWith("::1", StringComparison.Ordinal) || text.IndexOf("::1%", StringComparison.Ordinal) > -1)
					{
						continue;
					}
					if (text.StartsWith("fe80::5efe", StringComparison.Ordinal))
					{
						continue;
					}
					return iPAddress2;
				}
			}
			// Reached when no address matched, including the case of a scope id that no local
			// address shares.
			message = "Could not find a valid IPv6 link local address.";
			throw new ApiException(118, message);
		}
		
		protected virtual bool IsSendAllowed()
		{
			return true;
		}
		
		/// <summary>
		/// IPAddress does not overload ==, so this is a reference check. It holds only for the
		/// IPAddress.Broadcast instance that SetRemoteHostAsync assigns for the literal text
		/// 255.255.255.255.
		/// </summary>
		protected bool IsBroadcastAddress()
		{
			return remoteAddress == IPAddress.Broadcast;
		}

		/// <summary>
		/// Builds remoteEndPoint once and reuses it until SetRemoteHost, SetRemoteHostAsync or
		/// SetRemotePort clears it. With delayed resolution, remoteHost is looked up here. Throws
		/// 102 when no address resolved and 116 when the port is 0.
		/// </summary>
		protected virtual async Task ResolveRemoteEndPointAsync()
		{
			if (remoteEndPoint == null)
			{
				if (delayHostResolution)
				{
					await SetRemoteHostAsync(remoteHost);
				}
				if (remoteAddress == null)
				{
					throw new ApiException(102, "The RemoteHost address is invalid.");
				}
				if (remotePort == 0)
				{
					string message = "RemotePort can't be zero. Please specify a valid service port number.";
					throw new ApiException(116, message);
				}
				remoteEndPoint = new IPEndPoint(remoteAddress, remotePort);
			}
		}
		
		/// <summary>
		/// For IPv6, the empty name leaves localAddress unset, so CreateSocketAsync falls back to
		/// IPv6Any or a link-local address. For IPv4, the machine name is resolved and the socket
		/// binds to one of its addresses.
		/// </summary>
		protected virtual string GetLocalHostName()
		{
			if (useIPv6)
			{
				return "";
			}
			else return Dns.GetHostName();
		}
		
		/// <summary>
		/// A non-negative addressFamily wins; the default, Unknown (-1), falls through to the
		/// useIPv6 choice.
		/// </summary>
		protected virtual AddressFamily GetAddressFamily()
		{
			if (addressFamily >= 0) return addressFamily;
			else if (useIPv6)
			{
				return AddressFamily.InterNetworkV6;
			}
			else return AddressFamily.InterNetwork;
		}
		
		protected virtual SocketType GetSocketType()
		{
			return SocketType.Dgram;
		}
	
		protected virtual ProtocolType GetProtocolType()
		{
			return ProtocolType.Udp;
		}
		
		/// <summary>
		/// Either creates, configures and binds a new socket or adopts one given through SetSocket.
		/// In both cases it then switches to non-blocking mode, sizes the receive buffer, posts the
		/// first receive and opens the send gate.
		/// </summary>
		protected virtual async Task CreateSocketAsync()
		{
			try
			{
				if (socket == null)
				{
					socket = new Socket(GetAddressFamily(), GetSocketType(), GetProtocolType());
					// For IPv6 ICMP with acceptConnection, the socket is created again with
					// ProtocolType.IP.
					if (GetAddressFamily() == AddressFamily.InterNetworkV6 && GetProtocolType() == ProtocolType.IcmpV6 && acceptConnection) 
						socket = new Socket(GetAddressFamily(), GetSocketType(), ProtocolType.IP); 
					// ReuseAddress has to be set before the Bind below for a shared local port to
					// be accepted.
					if (shareLocalPort)
					{
						socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1);
					}
					if (dontFragment)
					{
						socket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.DontFragment, 1);
					}
					if (acceptConnection)
					{
						socket.SetSocketOption((GetAddressFamily() == AddressFamily.InterNetworkV6) ? SocketOptionLevel.IPv6 : SocketOptionLevel.IP, SocketOptionName.AcceptConnection, 1);
					}
					if (localAddress == null && localHost.Length == 0)
					{
						if (remoteHost.Equals("127.0.0.1") || remoteHost.Equals("localhost"))
						{
							this.SetLocalHost("127.0.0.1");
						}
						else if (useIPv6 && (remoteHost.Equals("::1") || remoteHost.Equals("0:0:0:0:0:0:0:1")))
						{
							this.SetLocalHost("::1");
						}
						else
						{
							this.SetLocalHost(this.GetLocalHostName());
						}
					}
					// An address that is still unset means a wildcard bind: IPv6Any or IPv4 Any,
					// or a link-local address when UseLinkLocalAddress returns true.
					if (localAddress == null)
					{
						if (useIPv6)
						{
							if (UseLinkLocalAddress())
							{
								localAddress = FindLinkLocalAddress();
							}
							else
							{
								localAddress = IPAddress.IPv6Any;
							}
						}
						else
						{
							localAddress = IPAddress.Any;
						}
					}
					// A localPort of 0 lets the system pick a port, which GetLocalPort then reads
					// from the bound socket.
					localEndPoint = new IPEndPoint(localAddress, localPort);
					socket.Bind(localEndPoint);
					// Options are applied after Bind and before connecting; in connect mode, a
					// failure to resolve the remote host aborts the whole activation.
					ApplySocketOptions();
					if (connectMode)
					{
						await ResolveRemoteEndPointAsync();
						socket.Connect(remoteEndPoint);
					}
				}
				else
				{
					// An adopted socket keeps its own endpoints; no bind, options or connect are
					// applied to it.
					localEndPoint = socket.LocalEndPoint;
					remoteEndPoint = socket.RemoteEndPoint;
				}
				socket.Blocking = false;
				receiveEndPoint = null;
				// The receive buffer is sized only here, which is why MaxPacketSize is fixed while
				// active.
				receiveBuffer = new byte[maxPacketSize];
				StartReceive();
				readyToSend = true;
			}
			catch (Exception ex)
			{
				// Any failure releases the socket and is rethrown wrapped, leaving readyToSend
				// false.
				CloseSocket();
				throw new ApiException(ex);
			}
		}

		/// <summary>
		/// Shutdown and Close are tried separately so that a failed shutdown still closes. Setting
		/// socket to null makes pending receive completions and WaitConnectAsync loops for the old
		/// socket stop.
		/// </summary>
		protected virtual void CloseSocket()
		{
			if (socket != null)
			{
				try
				{
					socket.Shutdown(SocketShutdown.Both);
				}
				catch
				{
				}
				try
				{
					socket.Close();
				}
				catch
				{
				}
			}
			socket = null;
			readyToSend = false;
		}

		internal void SetConnectMode(bool value)
		{
			if (active)
			{
				throw new ApiException(117, "Cannot change the property while control is Active.");
			}
			connectMode = value;
		}
		
		internal bool GetConnectMode()
		{
			return connectMode;
		}
		
		internal void SetMaxPacketSize(int value)
		{
			if (active)
			{
				throw new ApiException(112, "Cannot change the MaxPacketSize while control is Active.");
			}
			maxPacketSize = value;
		}
		
		internal int GetMaxPacketSize()
		{
			return maxPacketSize;
		}
		
		public virtual async Task SendSegmentAsync(byte[] data, int offset, int length)
		{
			// Null data or a zero length is a silent no-op and is checked before the busy and
			// active tests.
			if (data == null || length == 0)
			{
				return;
			}
			if (!this.readyToSend)
			{
				throw new ApiException(135, "Operation would block.");
			}
			if (!this.active)
			{
				throw new ApiException(109, "Control must be Active for this operation.");
			}
			try
			{
				// Closing the gate before the first await makes a concurrent call fail at the
				// readyToSend check with 135.
				this.readyToSend = false;
				await this.ResolveRemoteEndPointAsync();
				if (this.recreateSendArgs)
				{
					this.sendEventArgs = new SocketAsyncEventArgs(); 
					this.sendAwaitable = new AsyncSendOperation(this.sendEventArgs); 
				}
				this.sendEventArgs.SetBuffer(data, offset, length);
				this.sendEventArgs.SocketFlags = SocketFlags.None;
				this.sendEventArgs.RemoteEndPoint = this.remoteEndPoint;
				// Each send goes to remoteEndPoint, whether or not connect mode is on.
				await AsyncOperationFactory.SendToAsync(this.socket, this.sendAwaitable);
				this.UpdateByteCount(length);
				this.readyToSend = true;
			}
			catch (Exception ex)
			{
				// Would-block leaves readyToSend false and starts WaitWritableAsync in the
				// background, which reopens the gate and calls OnConnected once the socket polls
				// writable; the caller gets 135 at once. Any other error reopens the gate before
				// rethrowing wrapped.
				if (ex is SocketException && ApiException.GetErrorCode(ex) == 10035)
				{
					var waitTask = Task.Run(() => this.WaitWritableAsync());
					throw new ApiException(135, "Operation would block.");
				}
				this.readyToSend = true;
				throw new ApiException(ex);
			}
		}
		
		/// <summary>
		/// target pins the socket being waited on. Each check compares it with the current field,
		/// so the wait ends quietly if the socket is closed or replaced.
		/// </summary>
		private async Task WaitConnectAsync(object target)
		{
			if (socket == null || target != socket)
			{
				return;
			}
			while (!readyToSend && target == socket)
			{
				try
				{
					// Poll takes microseconds, so each attempt waits up to 10 ms for writability.
					// Exceptions are swallowed and the loop retries.
					readyToSend = socket.Poll(10000, SelectMode.SelectWrite);
					await base.DelayAsync(1);
				}
				catch (Exception)
				{
				}
			}
			if (target != socket) { return; }
			readyToSend = true;
			try
			{
				// OnConnected runs on the background task, and its exceptions are discarded.
				this.OnConnected();
			}
			catch
			{
			}
		}

		private async Task WaitWritableAsync()
		{
			await WaitConnectAsync(socket);
		}
		
		public virtual async Task SendBufferAsync(byte[] data)
		{
			if (data != null && data.Length != 0)
			{
				await SendSegmentAsync(data, 0, data.Length);
			}
		}
		
		public bool GetShareLocalPort()
		{
			return shareLocalPort;
		}
		
		public void SetShareLocalPort(bool value)
		{
			shareLocalPort = value;
		}
		
		public override int GetLogLevel()
		{
			return logLevel;
		}
		
		public override void SetLogLevel(int value)
		{
			logLevel = value;
		}
		
		/// <summary>
		/// While active, values above 2048 are applied to the socket first; on failure, code 700 is
		/// thrown and the field keeps its old value. Values of 2048 or less are stored but not
		/// applied.
		/// </summary>
		internal void SetInBufferSize(int value)
		{
			if (active)
			{
				try
				{
					if (value > 2048)
					{
						socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, value);
					}
				}
				catch (Exception ex)
				{
					string message = "Could not set InBufferSize: " + ApiException.GetErrorMessage(ex);
					throw new ApiException(700, message);
				}
			}
			inBufferSize = value;
		}
		
		internal int GetInBufferSize()
		{
			return inBufferSize;
		}
		
		/// <summary>
		/// Follows the same rules as SetInBufferSize, for the send buffer.
		/// </summary>
		internal void SetOutBufferSize(int value)
		{
			if (active)
			{
				try
				{
					if (value > 2048)
					{
						socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer, value);
					}
				}
				catch (Exception ex)
				{
					string message = "Could not set OutBufferSize: " + ApiException.GetErrorMessage(ex);
					throw new ApiException(700, message);
				}
			}
			outBufferSize = value;
		}
		
		internal int GetOutBufferSize()
		{
			return outBufferSize;
		}
		
		internal void SetLocalHost(string value)
		{
			// Blocks the caller until resolution, including any DNS lookup, finishes.
			AsyncHelper.RunSync(ResolveLocalHostAsync(value));
		}
		
		/// <summary>
		/// Throws 107 while active. Null or empty text leaves localAddress null, giving a wildcard
		/// bind. A literal address is used directly without DNS. Any other text is looked up and
		/// then replaced by the chosen address text.
		/// </summary>
		internal async Task ResolveLocalHostAsync(string value)
		{
			if (active)
			{
				throw new ApiException(107, "Cannot change the LocalHost while control is Active.");
			}
			hostVersion++;
			localAddress = null;
			localEndPoint = null;
			localHost = ((value == null) ? "" : value);
			if (localHost.Length != 0)
			{
				if (IPAddress.TryParse(value, out localAddress))
				{
					// With automatic family choice, a literal local address decides useIPv6, so
					// fe80::1 turns it on.
					if (ipVersionSetting == 2) useIPv6 = localAddress.AddressFamily == System.Net.Sockets.AddressFamily.InterNetworkV6;
					return;
				}
				this.ClearPendingLookup();
				IPHostEntry iPHostEntry = await Dns.GetHostEntryAsync(localHost);
				this.ApplyLocalHostEntry(iPHostEntry);
			}
		}
		
		private void ApplyLocalHostEntry(IPHostEntry hostEntry)
		{
			localAddress = hostEntry.AddressList[0];
			for (int i = 0; i < hostEntry.AddressList.Length; i++)
			{
				if (hostEntry.AddressList[i].AddressFamily == ((useIPv6) ? AddressFamily.InterNetworkV6 : AddressFamily.InterNetwork))
				{
					localAddress = hostEntry.AddressList[i];
					break;
				}
			}
			if (ipVersionSetting == 2) useIPv6 = (localAddress.AddressFamily == AddressFamily.InterNetworkV6);
			localHost = localAddress.ToString();
		}
		
		internal string GetLocalHostAddress()
		{
			if (active && socket != null)
			{
				return ((IPEndPoint)socket.LocalEndPoint).Address.ToString();
			}
			else return this.GetLocalHostName();
		}
		
		internal void SetLocalPort(int value)
		{
			// Throws 106 while active; the new port takes effect at the next activation.
			if (active)
			{
				throw new ApiException(106, "Cannot change the LocalPort at this time. A connection is in progress.");
			}
			localEndPoint = null;
			localPort = value;
		}
		
		internal int GetLocalPort()
		{
			// While active, the port is read from the bound socket, so a configured 0 reports the
			// port the system assigned.
			if (active)
			{
				return ((IPEndPoint)socket.LocalEndPoint).Port;
			}
			else
			{
				return localPort;
			}
		}
		
		public async Task ResolveRemoteHostAsync()
		{
			await SetRemoteHostAsync(remoteHost);
		}
		
		/// <summary>
		/// With delayed resolution, this only stores the text and clears the cached address and
		/// endpoint. Otherwise it resolves now and blocks the caller.
		/// </summary>
		public virtual void SetRemoteHost(string value)
		{
			if (delayHostResolution)
			{
				remoteHost = ((value == null) ? "" : value);
				remoteAddress = null;
				remoteEndPoint = null;
			}
			else
			{
				AsyncHelper.RunSync(SetRemoteHostAsync(value));
			}
		}
		
		/// <summary>
		/// Throws 101 only when active in connect mode, so an unconnected control can change its
		/// target at any time. Null becomes an empty host and leaves the address unset.
		/// </summary>
		public virtual async Task SetRemoteHostAsync(string value)
		{
			if (active && connectMode)
			{
				throw new ApiException(101, "Cannot change the RemoteHost at this time. A connection is in progress.");
			}
			hostVersion++;
			remoteAddress = null;
			remoteEndPoint = null;
			remoteHost = ((value == null) ? "" : value);
			remoteHostName = remoteHost;
			if (remoteHost.Length != 0)
			{
				if (socket != null)
				{
					int broadcast = (int)socket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast);
					if (broadcast != 0) socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 0);
				}
				if (value.Equals("255.255.255.255"))
				{
					remoteAddress = IPAddress.Broadcast;
					if (socket != null)
					{
						int t = (int)socket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast);
						if (t != 1) socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1);
					}
				}
				else
				{
					// With automatic family choice, a literal remote address decides useIPv6 and
					// drops a local address of the other family, so the next bind picks a matching
					// one.
					if (IPAddress.TryParse(remoteHost, out remoteAddress))
					{
						if (ipVersionSetting == 2)
						{
							useIPv6 = (remoteAddress.AddressFamily == AddressFamily.InterNetworkV6);
							if (localAddress != null && localAddress.AddressFamily != remoteAddress.AddressFamily) localAddress = null;
						}
					}
					else
					{
						pendingLookup = null;
						IPHostEntry iPHostEntry = await Dns.GetHostEntryAsync(remoteHost);
						this.ApplyRemoteHostEntry(iPHostEntry);
					}
				}
			}
		}
		
		/// <summary>
		/// Unlike the local lookup, this has no fallback: only an entry of the wanted family is
		/// accepted, otherwise 102 is thrown. On success, remoteHost becomes the address text while
		/// remoteHostName keeps the original name.
		/// </summary>
		private void ApplyRemoteHostEntry(IPHostEntry hostEntry)
		{
			for (int i = 0; i < hostEntry.AddressList.Length; i++)
			{
				if (hostEntry.AddressList[i].AddressFamily == ((useIPv6) ? AddressFamily.InterNetworkV6 : AddressFamily.InterNetwork))
				{
					remoteAddress = hostEntry.AddressList[i];
					break;
				}
			}
			if (ipVersionSetting == 2 && remoteAddress != null)
			{
				useIPv6 = (remoteAddress.AddressFamily == AddressFamily.InterNetworkV6);
				if (localAddress != null && localAddress.AddressFamily != remoteAddress.AddressFamily) localAddress = null;
			}
			if (remoteAddress == null)
			{
				throw new ApiException(102, ((useIPv6) ? "IPv6 address" : "Address") + " not found for specified host.");
			}
			remoteHost = remoteAddress.ToString();
		}
		
		internal string GetRemoteHost()
		{
			return remoteHost;
		}
		
		internal string GetRemoteHostName()
		{
			return remoteHostName;
		}
		
		public string GetRemoteAddressString()
		{
			// Prefers the address held in receiveEndPoint and falls back to the configured
			// remoteHost when that is null.
			return (receiveEndPoint != null) ? ((IPEndPoint)receiveEndPoint).Address.ToString() : remoteHost;
		}
		
		internal void SetRemotePort(int value)
		{
			// Throws 100 only when active in connect mode. Clearing remoteEndPoint makes the next
			// send rebuild it with the new port.
			if (active && connectMode)
			{
				throw new ApiException(100, "Cannot change the RemotePort at this time. A connection is in progress.");
			}
			remoteEndPoint = null;
			remotePort = value;
		}
		
		internal int GetRemotePort()
		{
			return remotePort;
		}
		
		public virtual async Task PauseReceiveAsync()
		{
			SetReceiveEnabled(false);
		}
		
		public virtual async Task ResumeReceiveAsync()
		{
			SetReceiveEnabled(true);
		}
		
		public virtual void SetReceiveEnabled(bool value)
		{
			// Pausing does not cancel the pending receive: the next datagram is still received and
			// is then held in OnReceiveCompleted until receiving resumes.
			receiveEnabled = value;
		}
		
		public virtual async Task<bool> IsReceiveEnabledAsync()
		{
			return IsReceiveEnabled();
		}
		
		public virtual bool IsReceiveEnabled()
		{
			return receiveEnabled;
		}
		
		internal void StartReceive()
		{
			// Called from a receive that completed at once: the loop below that handles it starts the next one.
			if (receiveInline)
			{
				receiveAgain = true;
				return;
			}
			// The loop runs again only when a synchronous receive's handler asked for another
			// receive, or when posting threw.
			bool flag = false;
			while (socket != null && !flag)
			{
				try
				{
					// A fresh wildcard endpoint of the matching family is supplied for each
					// receive, for ReceiveFromAsync to fill in with the sender.
					if (useIPv6)
					{
						receiveEndPoint = new IPEndPoint(IPAddress.IPv6Any, 0);
					}
					else
					{
						receiveEndPoint = new IPEndPoint(IPAddress.Any, 0);
					}
					EnsureReceiveArgs(socket);
					receiveEventArgs.SetBuffer(receiveBuffer, 0, maxPacketSize);
					receiveEventArgs.RemoteEndPoint = receiveEndPoint;
					if (capturePacketInfo)
					{
						// false means the receive finished synchronously and Completed will not be
						// raised, so the handler is called here.
						if (!socket.ReceiveMessageFromAsync(receiveEventArgs))
						{
							receiveInline = true;
							OnReceiveCompleted(socket, receiveEventArgs);
							receiveInline = false;
							if (receiveAgain) { receiveAgain = false; continue; }
						}
					}
					else
					{
						if (!socket.ReceiveFromAsync(receiveEventArgs))
						{
							receiveInline = true;
							OnReceiveCompleted(socket, receiveEventArgs);
							receiveInline = false;
							if (receiveAgain) { receiveAgain = false; continue; }
						}
					}
					flag = true;
				}
				catch (Exception ex)
				{
					// A posting failure is reported, and the loop tries again for as long as a
					// socket exists.
					receiveInline = false;
					ApiException ex2 = new ApiException(ex);
					FireError(ex2.GetCode(), ex2.GetMessage());
				}
			}
		}
		
		/// <summary>
		/// Keeps one args object bound to the given socket. When the socket changes, the old args
		/// are unhooked and disposed, and new ones are created with the socket stored as UserToken.
		/// </summary>
		private void EnsureReceiveArgs(object owner)
		{
			if (receiveEventArgs != null && receiveEventArgs.UserToken == owner) return;
			if (receiveEventArgs != null)
			{
				receiveEventArgs.Completed -= OnReceiveCompleted;
				receiveEventArgs.Dispose();
				receiveEventArgs = null;
			}
			if (owner != null)
			{
				receiveEventArgs = new SocketAsyncEventArgs();
				receiveEventArgs.SocketFlags = SocketFlags.None;
				receiveEventArgs.Completed += OnReceiveCompleted;
				receiveEventArgs.UserToken = owner;
			}
		}
		
		private void OnReceiveCompleted(object sender, SocketAsyncEventArgs args)
		{
			// Completions from args tied to a closed or replaced socket are dropped without
			// posting another receive.
			if (args.UserToken != socket)
			{
				return;
			}
			SocketException ex = null;
			if (args.SocketError != SocketError.Success)
			{
				ex = new SocketException((int)args.SocketError);
				if (ex != null)
				{
					int num = ApiException.GetErrorCode(ex);
					// 10035 and 10038 are ignored silently, 10054 is reported as an unreachable
					// destination, and any other code is reported generically. In every case the
					// receive is posted again.
					switch (num)
					{
						case 10035:
							break;
						case 10038:
							break;
						case 10054:
							ReportError(num, "Destination unreachable (service unavailable?).");
							break;
						default:
							ReportError(num, "Winsock error in recv()");
							break;
					}
				}
				StartReceive();
				return;
			}
			try
			{
				if (capturePacketInfo)
				{
					this.destinationAddress = args.ReceiveMessageFromPacketInfo.Address;
				}
				int bytesTransferred = args.BytesTransferred;
				byte[] buffer = args.Buffer;
				// Copies exactly BytesTransferred bytes because the next receive overwrites the
				// shared buffer; a 120-byte datagram in a 4096-byte buffer yields a 120-byte
				// array.
				byte[] array = new byte[bytesTransferred];
				System.Array.Copy(buffer, array, bytesTransferred);
				// While paused, this waits on syncRoot in steps of 100 and drops the datagram if
				// the socket changes meanwhile; no new receive is posted during the wait.
				while (!receiveEnabled)
				{
					CollectionUtil.Wait(syncRoot, 100);
					if (sender != socket) { return; }
				}
				UpdateByteCount(bytesTransferred);
				IPEndPoint iPEndPoint = (IPEndPoint)args.RemoteEndPoint;
				string text = iPEndPoint.Address.ToString();
				int port = iPEndPoint.Port;
				// The handler runs to completion on this thread before the next receive is posted,
				// so datagrams reach HandleDataAsync one at a time and in completion order.
				AsyncHelper.RunSync(HandleDataAsync(array, text, port));
				// If the handler closed or replaced the socket, this stops without posting another
				// receive.
				if (sender != socket) { return; }
			}
			catch (Exception exception)
			{
				// A failure while copying or handling is reported, and receiving continues.
				this.ReportException(new ApiException(exception, "DatagramSocket error in HandleReceive()"));
			}
			StartReceive();
		}
		
		public virtual void ReportError(int code, string message)
		{
			FireError(code, message);
		}
		
		/// <summary>
		/// The default ignores the data; overrides receive each datagram with the sender's address
		/// text and port.
		/// </summary>
		public virtual async Task HandleDataAsync(byte[] data, string host, int port)
		{
		}
		
		/// <summary>
		/// Called once a send that would have blocked finds the socket writable again.
		/// </summary>
		public virtual void OnConnected()
		{
		}
		
		/// <summary>
		/// Errors from ReportError and from the receive loop end here, and this override does
		/// nothing with them.
		/// </summary>
		public override void FireError(int code, string message)
		{
		}
	}
}
