namespace nsoftware.IPWorks {
public sealed partial class Udpport : System.ComponentModel.Component, nsoftware.core.IUdpEvents {
	/// <summary>
	/// Every property and method below forwards to this socket, and Dispose releases it.
	/// </summary>
	internal nsoftware.core.UdpSocket obj;

	private static readonly object licenseManagerLock;
	public Udpport(string runtimeLicense) {
		obj = new nsoftware.core.UdpSocket(this, new object());
		lock (licenseManagerLock) {
			nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
		}
	}

	public Udpport() : this(null) {
	
	}
	protected override void Dispose(bool disposing) {
		obj.Dispose();
		base.Dispose(disposing);
	}

	/// <summary>
	///   Information about the component.
	/// </summary>
	public string About { 
		get {
			return ""; 
		}
		set { } 
	}
	#region Events
	public delegate void OnDataInHandler(object sender, UdpportDataInEventArgs e);

	private OnDataInHandler _OnDataIn;
	/// <summary>
	///   Fired when data arrives from a remote host.
	/// </summary>
	public event OnDataInHandler OnDataIn {
		// Synchronized locks on the instance, so concurrent add and remove calls cannot lose a
		// subscription.
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		add { _OnDataIn += value;}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		remove {_OnDataIn -= value;}
	}

	/// <summary>
	/// The datagram array is put into the event arguments as is, not copied. Only the source
	/// address is converted from the core string type before handlers run.
	/// </summary>
	void nsoftware.core.IUdpEvents.DatagramIn(byte[] datagram, nsoftware.core.Interop.StringValue sourceAddress, int sourcePort) {
		if (_OnDataIn != null) {
			UdpportDataInEventArgs e = new UdpportDataInEventArgs();
			e._DatagramB = datagram;
			e._SourceAddress = nsoftware.core.Interop.StringValue.ToNativeString(sourceAddress);
			e._SourcePort = sourcePort;
			_OnDataIn(this, e);
		}

	}


	public delegate void OnErrorHandler(object sender, UdpportErrorEventArgs e);

	private OnErrorHandler _OnError;
	/// <summary>
	///   When an error occurs, this event will be fired.
	/// </summary>
	public event OnErrorHandler OnError {
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		add { _OnError += value;}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		remove {_OnError -= value;}
	}

	void nsoftware.core.IUdpEvents.Message(int errorCode, nsoftware.core.Interop.StringValue description) {
		if (_OnError != null) {
			UdpportErrorEventArgs e = new UdpportErrorEventArgs();
			e._ErrorCode = errorCode;
			e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
			_OnError(this, e);
		}

	}


	public delegate void OnReadyToSendHandler(object sender, UdpportReadyToSendEventArgs e);

	private OnReadyToSendHandler _OnReadyToSend;
	/// <summary>
	///   Reports that the component is ready to send datagram.
	/// </summary>
	public event OnReadyToSendHandler OnReadyToSend {
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		add { _OnReadyToSend += value;}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		remove {_OnReadyToSend -= value;}
	}

	/// <summary>
	/// The arguments carry no data; the event only signals that sending can proceed.
	/// </summary>
	void nsoftware.core.IUdpEvents.FireReadyToSend() {
		if (_OnReadyToSend != null) {
			UdpportReadyToSendEventArgs e = new UdpportReadyToSendEventArgs();
			_OnReadyToSend(this, e);
		}

	}


	#endregion
	#region Properties
	/// <summary>
	///   Sets the character set that will be used to convert the error descriptions.
	/// </summary>
	public int CharsetMode { 
		get {
			return obj.GetCharsetMode();
		}
		set {
			obj.SetCharsetMode(value);

		}
	}

	/// <summary>
	///   Whether datagrams are accepted or not.
	/// </summary>
	[System.ComponentModel.DefaultValue(true)]
	public bool AcceptData { 
		get {
			return obj.IsReceiveReady();
		}
		set {
			try {
				obj.SetReceiveReady(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	/// <summary>
	///   Whether the component is activated for UDP traffic.
	/// </summary>
	[System.ComponentModel.DefaultValue(false)]
	public bool Active { 
		get {
			return obj.IsOpen();
		}
		// Both true and false go to the client's open state. A failure to open or close reaches
		// the caller as IPWorksException.
		set {
			try {
				obj.SetOpen(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	/// <summary>
	///   The data to send.
	/// </summary>
	public byte[] DataToSendB { 
		// The getter always returns a new empty array, never the last data sent, so this property
		// works only as a send trigger.
		get {
			return new byte[0];
		}
		// Each assignment calls SendAll once with the given bytes, so assigning the same array
		// twice sends it twice.
		set {
			try {
				obj.SendAll(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	/// <summary>
	///   The data to send.
	/// </summary>
	public string DataToSend { 
		// The getter always returns an empty string.
		get {
			return "";
		}
		// The string is encoded to bytes with TextCodec before sending, so the bytes sent depend
		// on that codec.
		set {
			try {
				obj.SendAll(nsoftware.core.Interop.TextCodec.EncodeText(value));
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}
	/// <summary>
	/// Only the slice starting at offset is passed. For a 20-byte array with offset 4 and length
	/// 10, bytes 4 through 13 go to SendTo. No range check is made at this layer.
	/// </summary>
	public void SetDataToSend(byte[] value, int offset, int length) {
		try {
			obj.SendTo(value, offset, length);
			return;
		} catch (nsoftware.core.CoreException e) {
			throw new IPWorksException(e);
		}
	}

	/// <summary>
	///   Whether the local socket routes packets.
	/// </summary>
	[System.ComponentModel.DefaultValue(false)]
	public bool DontRoute { 
		get {
			return obj.GetDontRoute();
		}
		set {
			try {
				obj.SetDontRoute(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	/// <summary>
	///   The size of the input buffer.
	/// </summary>
	[System.ComponentModel.DefaultValue(2048)]
	public int InBufferSize { 
		get {
			return obj.GetReceiveBufferSize();
		}
		set {
			try {
				obj.SetReceiveBufferSize(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	/// <summary>
	///   The host name or IP address of the local socket.
	/// </summary>
	[System.ComponentModel.DefaultValue("")]
	public string LocalHost { 
		get {
			return obj.GetLocalHost();
		}
		set {
			try {
				obj.SetLocalHost(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	/// <summary>
	///   The local port of the component.
	/// </summary>
	[System.ComponentModel.DefaultValue(0)]
	public int LocalPort { 
		get {
			return obj.GetLocalPort();
		}
		set {
			try {
				obj.SetLocalPort(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	/// <summary>
	///   The maximum size of data packets to send.
	/// </summary>
	[System.ComponentModel.DefaultValue(2048)]
	public int MaxPacketSize { 
		// This maps to the client's general buffer size, which is separate from the receive and
		// send buffer sizes behind InBufferSize and OutBufferSize.
		get {
			return obj.GetBufferSize();
		}
		set {
			try {
				obj.SetBufferSize(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	/// <summary>
	///   The size of the output buffer.
	/// </summary>
	[System.ComponentModel.DefaultValue(2048)]
	public int OutBufferSize { 
		get {
			return obj.GetSendBufferSize();
		}
		set {
			try {
				obj.SetSendBufferSize(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	/// <summary>
	///   A value containing quality of service related switches.
	/// </summary>
	[System.ComponentModel.DefaultValue(0)]
	public int QOSFlags { 
		get {
			return obj.GetTypeOfService();
		}
		set {
			try {
				obj.SetTypeOfService(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	/// <summary>
	///   The host name or IP address of the remote host.
	/// </summary>
	[System.ComponentModel.DefaultValue("")]
	public string RemoteHost { 
		get {
			return obj.GetRemoteHost();
		}
		set {
			try {
				obj.SetRemoteHost(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	/// <summary>
	///   The remote port to sent data to.
	/// </summary>
	[System.ComponentModel.DefaultValue(0)]
	public int RemotePort { 
		get {
			return obj.GetRemotePort();
		}
		set {
			try {
				obj.SetRemotePort(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	/// <summary>
	///   Whether to share the component's localport locally.
	/// </summary>
	[System.ComponentModel.DefaultValue(false)]
	public bool ShareLocalPort { 
		get {
			// ShareLocalPort is the client's address-reuse option under another name.
			return obj.GetReuseAddress();
		}
		set {
			try {
				obj.SetReuseAddress(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	/// <summary>
	///   Returns the WinSock handle.
	/// </summary>
	[System.ComponentModel.DefaultValue(null)]
	public object SocketHandle { 
		get {
			// Returned as object and has no setter.
			return obj.GetSocket();
		}
	}

	/// <summary>
	///   The value of this socket option (default 0).
	/// </summary>
	[System.ComponentModel.DefaultValue(0)]
	public int TimeToLive { 
		get {
			return obj.GetTtl();
		}
		set {
			try {
				obj.SetTtl(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	/// <summary>
	///   Whether connections are connected or not.
	/// </summary>
	[System.ComponentModel.DefaultValue(false)]
	public bool UseConnection { 
		get {
			// UseConnection is the client's connect-on-bind option under another name.
			return obj.GetConnectOnBind();
		}
		set {
			try {
				obj.SetConnectOnBind(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}
	#endregion
	#region Methods
	/// <summary>
	///   Processes events from the internal message queue.
	/// </summary>
	public void DoEvents() {
		try {
			obj.DoEvents();
			return;
		} catch (nsoftware.core.CoreException e) {
			throw new IPWorksException(e);
		}
	}

	/// <summary>
	///   Sends data to a remote host.
	/// </summary>
	public void Send(byte[] text) {
		// Bytes go to the client unchanged. Unlike the DataToSend setter, no text encoding is
		// applied, and there is no null check here.
		try {
			obj.Send(text);
			return;
		} catch (nsoftware.core.CoreException e) {
			throw new IPWorksException(e);
		}
	}
	#endregion
	/// <summary>
	/// The static constructor runs once per type, so all instances share this one lock object.
	/// </summary>
	static Udpport() {
		licenseManagerLock = new object();
	}
}

}
