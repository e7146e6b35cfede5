/*
 * Exposes UDP multicast as a designer component built on one UdpSocket2 held in obj, together with
 * the event args classes its callbacks fill in. The constructor creates the socket with this
 * instance as its IMcastEvents sink and then checks the license text under a static lock. Incoming
 * datagrams, errors and send readiness come back through the explicit interface members, which
 * raise the public events only when handlers exist. Several setters act at once rather than store
 * a value: assigning DataToSend sends data, assigning MulticastGroup joins a group, and assigning
 * Active opens or closes the socket. Most setters and methods rewrap CoreException in the
 * component's public exception type.
 */
using System;

using System.ComponentModel;
using nsoftware.IPWorks;

namespace nsoftware.IPWorks {
/// <summary>
/// Filled only by the component's OnDataIn callback through the internal fields; handlers can only
/// read it.
/// </summary>
public class McastDataInEventArgs : System.EventArgs {
	
	internal byte[] _DatagramB;
	public byte[] DatagramB {
		get {
			return _DatagramB;
			}
	}
	public string Datagram {
		get {
			// Decodes the raw bytes on every read, with no caching, so repeated reads decode
			// again.
			return nsoftware.core.Interop.TextCodec.DecodeText(DatagramB);
		}
	}

	internal string _SourceAddress;
	public string SourceAddress {
		get {
			return _SourceAddress;
			}
	}

	internal int _SourcePort;
	public int SourcePort {
		get {
			return _SourcePort;
			}
	}
}
/// <summary>
/// Carries an error code and a converted description from the socket's OnError callback.
/// </summary>
public class McastErrorEventArgs : System.EventArgs {
	
	internal int _ErrorCode;
	public int ErrorCode {
		get {
			return _ErrorCode;
			}
	}

	internal string _Description;
	public string Description {
		get {
			return _Description;
			}
	}
}
public sealed partial class Mcast : System.ComponentModel.Component, nsoftware.core.IMcastEvents {
	/// <summary>
	/// The single socket behind every property and method of this component.
	/// </summary>
	internal nsoftware.core.UdpSocket2 obj;

#region EventHandlers
	public delegate void OnDataInHandler(object sender, McastDataInEventArgs e);
	public delegate void OnErrorHandler(object sender, McastErrorEventArgs e);
	public delegate void OnReadyToSendHandler(object sender, McastReadyToSendEventArgs e);
#endregion

	/// <summary>
	/// Same order as the LDAP component: the socket is created, then the license text is checked
	/// under the static lock.
	/// </summary>
	public Mcast(string runtimeLicense) {
		obj = new nsoftware.core.UdpSocket2(this, new object());
		lock (licenseManagerLock) {
			nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
		}
	}

	public Mcast() : this((string)null) {
	}
	
	protected override void Dispose(bool disposing) {
		obj.Dispose();
		base.Dispose(disposing);
	}
	
	public string About {
		get {
			return "";
		}
		set { } 
	}

	private static readonly object licenseManagerLock;
	static Mcast() {
		licenseManagerLock = new object();
	}

	#region Events
	private OnDataInHandler onDataIn;
	public event OnDataInHandler OnDataIn {
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		add { onDataIn += value; }
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		remove { onDataIn -= value; }
	}
	/// <summary>
	/// The handler gets the same datagram array the socket passed in, because no copy is made here.
	/// The source address is converted from a native string value; the port is passed as is.
	/// </summary>
	void nsoftware.core.IMcastEvents.OnDataIn(byte[] datagram, nsoftware.core.Interop.StringValue sourceAddress, int sourcePort) {
		if (onDataIn != null) {
			McastDataInEventArgs e = new McastDataInEventArgs();
			e._DatagramB = datagram;
			e._SourceAddress = nsoftware.core.Interop.StringValue.ToNativeString(sourceAddress);
			e._SourcePort = sourcePort;
			onDataIn(this, e);
		}
	}

	private OnErrorHandler onError;
	public event OnErrorHandler OnError {
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		add { onError += value; }
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		remove { onError -= value; }
	}
	void nsoftware.core.IMcastEvents.OnError(int errorCode, nsoftware.core.Interop.StringValue description) {
		if (onError != null) {
			McastErrorEventArgs e = new McastErrorEventArgs();
			e._ErrorCode = errorCode;
			e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
			onError(this, e);
		}
	}

	private OnReadyToSendHandler onReadyToSend;
	public event OnReadyToSendHandler OnReadyToSend {
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		add { onReadyToSend += value; }
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		remove { onReadyToSend -= value; }
	}
	/// <summary>
	/// The event args carry no data; the event itself is the signal.
	/// </summary>
	void nsoftware.core.IMcastEvents.OnReadyToSend() {
		if (onReadyToSend != null) {
			McastReadyToSendEventArgs e = new McastReadyToSendEventArgs();
			onReadyToSend(this, e);
		}
	}
	#endregion

#region Indexers
	/// <summary>
	/// Not wrapped, so a CoreException from the socket reaches the caller unchanged.
	/// </summary>
	public int CharsetMode {
		get {
			return obj.GetCharsetMode();
		}
		set {
			obj.SetCharsetMode(value);
		}
	}

	[DefaultValue(true)]
	public bool AcceptData {
		get {
			return obj.GetReceiveEnabled();
		}
		set {
			try {
				obj.SetReceiveEnabled(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(false)]
	public bool Active {
		get {
			return obj.IsOpen();
		}
		set {
			try {
				obj.SetOpen(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	/// <summary>
	/// Write-only in effect: each read returns a new empty array, and each assignment sends the
	/// bytes at once.
	/// </summary>
	public byte[] DataToSendB {
		get {
			return new byte[0];
		}
		set {
			try {
				obj.Send(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	/// <summary>
	/// Reading always yields an empty string; assigning encodes the text with TextCodec and sends
	/// it.
	/// </summary>
	public string DataToSend {
		get {
			return "";
		}
		set {
			try {
				obj.Send(nsoftware.core.Interop.TextCodec.EncodeText(value));
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	
	/// <summary>
	/// Sends length bytes of value starting at offset, through the socket's segment send.
	/// </summary>
	public void SetDataToSend(byte[] value, int offset, int length) {
		try {
			 obj.SendSegment(value, offset, length);
		} catch(nsoftware.core.CoreException ex) {
			throw new IPWorksException(ex);
		}
	}

	[DefaultValue(2048)]
	public int InBufferSize {
		get {
			return obj.GetReceiveBufferSize();
		}
		set {
			try {
				obj.SetReceiveBufferSize(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue("")]
	public string LocalHost {
		// Strings pass through unchanged here, unlike the LDAP component, which converts native
		// string values.
		get {
			return obj.GetLocalHost();
		}
		set {
			try {
				obj.SetLocalHost(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(0)]
	public int LocalPort {
		get {
			return obj.GetLocalPort();
		}
		set {
			try {
				obj.SetLocalPort(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(true)]
	public bool Loopback {
		get {
			return obj.GetLoopback();
		}
		set {
			try {
				obj.SetLoopback(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(2048)]
	public int MaxPacketSize {
		get {
			return obj.GetReceiveBufferLength();
		}
		set {
			try {
				obj.SetReceiveBufferLength(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue("")]
	public string MulticastGroup {
		get {
			return obj.GetMulticastAddress();
		}
		set {
			try {
				obj.JoinMulticastGroup(nsoftware.core.Interop.StringValue.FromText(value));
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(2048)]
	public int OutBufferSize {
		get {
			return obj.GetSendBufferSize();
		}
		set {
			try {
				obj.SetSendBufferSize(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(0)]
	public int QOSFlags {
		get {
			return obj.GetQosFlags();
		}
		set {
			try {
				obj.SetQosFlags(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue("")]
	public string ReceiveInterface {
		get {
			return obj.GetReceiveInterface();
		}
		set {
			try {
				obj.SetReceiveInterface(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue("")]
	public string RemoteHost {
		get {
			return obj.GetRemoteHost();
		}
		set {
			try {
				obj.SetRemoteHost(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(0)]
	public int RemotePort {
		get {
			return obj.GetRemotePort();
		}
		set {
			try {
				obj.SetRemotePort(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue("")]
	public string SendInterface {
		get {
			return obj.GetMulticastInterface();
		}
		set {
			try {
				obj.SetMulticastInterface(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(false)]
	public bool ShareLocalPort {
		get {
			return obj.GetReuseAddress();
		}
		set {
			try {
				obj.SetReuseAddress(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(null)]
	public object SocketHandle {
		get {
			return obj.GetSocket();
		}
	}

	[DefaultValue(7)]
	public int TimeToLive {
		get {
			return obj.GetTimeToLive();
		}
		set {
			try {
				obj.SetTimeToLive(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

#endregion

#region Methods

	/// <summary>
	/// Lets the socket process pending work, which is when the IMcastEvents callbacks above can
	/// fire.
	/// </summary>
	public void DoEvents() {
		try {
			 obj.DoEvents();
		} catch(nsoftware.core.CoreException ex) {
			throw new IPWorksException(ex);
		}
	}

	/// <summary>
	/// Sends through SendBytes, a different socket call from the one the DataToSend setters use.
	/// </summary>
	public void Send(byte[] text) {
		try {
			obj.SendBytes(text);
		} catch(nsoftware.core.CoreException ex) {
			throw new IPWorksException(ex);
		}
	}
#endregion
}
}
