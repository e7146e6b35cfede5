/*
 * Wraps a nsoftware.core.SocksClient in a designer component for a socket connection that can pass
 * through a firewall set by the Firewall properties. Configuration properties forward to the
 * client, Connected and Connect open the link, DataToSend and Send write data, and the client
 * reports back through IIpportEvents, whose methods raise the five public events. Data properties
 * come in pairs, a byte[] form ending in B and a string form converted with TextCodec, plus a Set
 * method taking an offset and length. A CoreException from a wrapped member is rethrown as
 * IPWorksException.
 */
namespace nsoftware.IPWorks {
	using nsoftware.core.Interop;
	using System;

	public sealed partial class Ipport : System.ComponentModel.Component, nsoftware.core.IIpportEvents {
		/// <summary>
		/// Created in the constructor with this component as its event sink, so client callbacks
		/// arrive in the IIpportEvents methods below.
		/// </summary>
		internal nsoftware.core.SocksClient obj;
		/// <summary>
		/// Delegate chains behind the five events; each stays null until a handler is attached, and
		/// the matching callback then builds no event args at all.
		/// </summary>
		private OnConnectedHandler connectedHandler;
		private OnDataInHandler dataInHandler;
		private OnDisconnectedHandler disconnectedHandler;
		private OnErrorHandler errorHandler;
		private OnReadyToSendHandler readyToSendHandler;
		public Ipport() : this((string)null) { }

		/// <summary>
		/// As in Ipinfo, the client is built first, then the license text is checked under a static
		/// lock that serializes constructors of this class.
		/// </summary>
		public Ipport(string runtimeLicense) {
			obj = new nsoftware.core.SocksClient(this, new object());
			lock (licenseManagerLock) {
				nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
			}
		}

		/// <summary>
		/// Disposes the socket client before the base Component cleanup runs.
		/// </summary>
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

		public delegate void OnConnectedHandler(object sender, IpportConnectedEventArgs e);
		public event OnConnectedHandler OnConnected {
			// Synchronized makes add and remove lock this instance, so handler updates from
			// several threads are applied one at a time.
			[System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add {
				connectedHandler += value;
			}
			[System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove {
				connectedHandler -= value;
			}
		}
		public delegate void OnDataInHandler(object sender, IpportDataInEventArgs e);
		public event OnDataInHandler OnDataIn {
			[System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add {
				dataInHandler += value;
			}
			[System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove {
				dataInHandler -= value;
			}
		}
		public delegate void OnDisconnectedHandler(object sender, IpportDisconnectedEventArgs e);
		public event OnDisconnectedHandler OnDisconnected {
			[System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add {
				disconnectedHandler += value;
			}
			[System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove {
				disconnectedHandler -= value;
			}
		}
		public delegate void OnErrorHandler(object sender, IpportErrorEventArgs e);
		public event OnErrorHandler OnError {
			[System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add {
				errorHandler += value;
			}
			[System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove {
				errorHandler -= value;
			}
		}
		public delegate void OnReadyToSendHandler(object sender, IpportReadyToSendEventArgs e);
		public event OnReadyToSendHandler OnReadyToSend {
			[System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add {
				readyToSendHandler += value;
			}
			[System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove {
				readyToSendHandler -= value;
			}
		}

		/// <summary>
		/// Each IIpportEvents member raises the event of its name.
		/// </summary>
		void nsoftware.core.IIpportEvents.OnConnected(int statusCode, nsoftware.core.Interop.StringValue description) {
			// Copies the status code and converted description into new args only when a handler
			// exists.
			if (connectedHandler != null) {
				IpportConnectedEventArgs e = new IpportConnectedEventArgs();
					e._StatusCode = statusCode;
					e._Description = StringValue.ToNativeString(description);
				connectedHandler(this, e);
			}
		}
		/// <summary>
		/// The received array is handed on by reference, not copied here; EOL is the flag the
		/// client passes with the chunk, and the string Text is decoded only when a handler reads
		/// it.
		/// </summary>
		void nsoftware.core.IIpportEvents.OnDataIn(byte[] text, bool EOL) {
			if (dataInHandler != null) {
				IpportDataInEventArgs e = new IpportDataInEventArgs();
					e._TextB = text;
					e._EOL = EOL;
				dataInHandler(this, e);
			}
		}
		void nsoftware.core.IIpportEvents.OnDisconnected(int statusCode, nsoftware.core.Interop.StringValue description) {
			if (disconnectedHandler != null) {
				IpportDisconnectedEventArgs e = new IpportDisconnectedEventArgs();
					e._StatusCode = statusCode;
					e._Description = StringValue.ToNativeString(description);
				disconnectedHandler(this, e);
			}
		}
		/// <summary>
		/// With no OnError handler the client's error code and description are dropped, since
		/// nothing else here records them.
		/// </summary>
		void nsoftware.core.IIpportEvents.OnError(int errorCode, nsoftware.core.Interop.StringValue description) {
			if (errorHandler != null) {
				IpportErrorEventArgs e = new IpportErrorEventArgs();
					e._ErrorCode = errorCode;
					e._Description = StringValue.ToNativeString(description);
				errorHandler(this, e);
			}
		}
		/// <summary>
		/// Carries no data; the args object only fills the event signature.
		/// </summary>
		void nsoftware.core.IIpportEvents.OnReadyToSend() {
			if (readyToSendHandler != null) {
				IpportReadyToSendEventArgs e = new IpportReadyToSendEventArgs();
				readyToSendHandler(this, e);
			}
		}

		/// <summary>
		/// No try/catch here, so exceptions from the client's charset calls pass through without
		/// IPWorksException wrapping.
		/// </summary>
		public int CharsetMode {
			get {
				return obj.GetCharsetMode();
			}
			set { obj.SetCharsetMode(value); }
		}

		[System.ComponentModel.DefaultValueAttribute(true)]
		public bool AcceptData {
			get {
				return obj.GetAcceptData();
			}
			set {
				try {
					obj.SetAcceptData(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		[System.ComponentModel.DefaultValueAttribute(0)]
		public int BytesSent {
			get {
				return obj.GetBytesSent();
			}
		}

		/// <summary>
		/// Assigning passes the flag to OpenOrClose, so setting this property acts on the
		/// connection instead of storing a value; the getter asks IsConnected.
		/// </summary>
		[System.ComponentModel.DefaultValueAttribute(false)]
		public bool Connected {
			get {
				return obj.IsConnected();
			}
			set {
				try {
					obj.OpenOrClose(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}
		/// <summary>
		/// Each read returns a new empty array; only assignment has an effect, handing the bytes to
		/// WriteBytes at once.
		/// </summary>
		public byte[] DataToSendB {
			get { return new byte[0]; }
			set {
				try {
					obj.WriteBytes(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}
		/// <summary>
		/// The string is encoded with TextCodec.EncodeText and then takes the same WriteBytes path
		/// as DataToSendB; reads return an empty string.
		/// </summary>
		public string DataToSend {
			get { return ""; }
			set {
				try {
					obj.WriteBytes(nsoftware.core.Interop.TextCodec.EncodeText(value));
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		/// <summary>
		/// Passes array, offset and length unchanged to WriteRange; no range check is made at this
		/// layer.
		/// </summary>
		public void SetDataToSend(byte[] value, int offset, int length) {
			try {
				obj.WriteRange(value, offset, length);
			}
			catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
		}

		/// <summary>
		/// EOLB and EOL read and write the one value held by the client, with EOL converting
		/// through TextCodec, so setting either form replaces the other.
		/// </summary>
		public byte[] EOLB {
			get {
				return obj.GetEol();
			}
			set {
				try {
					obj.SetEol(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}
		public string EOL {
			get {
				return nsoftware.core.Interop.TextCodec.DecodeText(obj.GetEol());
			}
			set {
				try {
					obj.SetEol(nsoftware.core.Interop.TextCodec.EncodeText(value));
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		/// <summary>
		/// Range form of the EOL setter, passing offset and length to SetEolRange unchanged.
		/// </summary>
		public void SetEOL(byte[] value, int offset, int length) {
			try {
				obj.SetEolRange(value, offset, length);
			}
			catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
		}

		/// <summary>
		/// FirewallDataB, FirewallData and SetFirewallData all write the single firewall data value
		/// on the client, in byte, text and range form.
		/// </summary>
		public byte[] FirewallDataB {
			get {
				return obj.GetFirewallData();
			}
			set {
				try {
					obj.SetFirewallData(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}
		public string FirewallData {
			get {
				return nsoftware.core.Interop.TextCodec.DecodeText(obj.GetFirewallData());
			}
			set {
				try {
					obj.SetFirewallData(nsoftware.core.Interop.TextCodec.EncodeText(value));
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		public void SetFirewallData(byte[] value, int offset, int length) {
			try {
				obj.SetFirewallDataRange(value, offset, length);
			}
			catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
		}

		/// <summary>
		/// Host, password and user strings go to the client as StringValue through FromText and
		/// come back through ToNativeString.
		/// </summary>
		[System.ComponentModel.DefaultValueAttribute("")]
		public string FirewallHost {
			get {
				return StringValue.ToNativeString(obj.GetFirewallHost());
			}
			set {
				try {
					obj.SetFirewallHost(StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		[System.ComponentModel.DefaultValueAttribute("")]
		public string FirewallPassword {
			get {
				return StringValue.ToNativeString(obj.GetFirewallPassword());
			}
			set {
				try {
					obj.SetFirewallPassword(StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		[System.ComponentModel.DefaultValueAttribute(0)]
		public int FirewallPort {
			get {
				return obj.GetFirewallPort();
			}
			set {
				try {
					obj.SetFirewallPort(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		/// <summary>
		/// Enum and int are cast both ways without a check here, so an int outside
		/// IpportFirewallTypes reads back as an unnamed enum value.
		/// </summary>
		[System.ComponentModel.DefaultValueAttribute(0)]
		public IpportFirewallTypes FirewallType {
			get {
				return (IpportFirewallTypes)obj.GetFirewallType();
			}
			set {
				try {
					obj.SetFirewallType((int)value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		[System.ComponentModel.DefaultValueAttribute("")]
		public string FirewallUser {
			get {
				return StringValue.ToNativeString(obj.GetFirewallUser());
			}
			set {
				try {
					obj.SetFirewallUser(StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		/// <summary>
		/// The 2048 in the attribute only tells the designer the default; this code does not apply
		/// it, and the size is forwarded as given.
		/// </summary>
		[System.ComponentModel.DefaultValueAttribute(2048)]
		public int InBufferSize {
			get {
				return obj.GetInBufferSize();
			}
			set {
				try {
					obj.SetInBufferSize(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		[System.ComponentModel.DefaultValueAttribute(false)]
		public bool KeepAlive {
			get {
				return obj.GetKeepAlive();
			}
			set {
				try {
					obj.SetKeepAlive(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		[System.ComponentModel.DefaultValueAttribute(true)]
		public bool Linger {
			get {
				return obj.GetLinger();
			}
			set {
				try {
					obj.SetLinger(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		[System.ComponentModel.DefaultValueAttribute("")]
		public string LocalHost {
			get {
				return StringValue.ToNativeString(obj.GetLocalHost());
			}
			set {
				try {
					obj.SetLocalHost(StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		[System.ComponentModel.DefaultValueAttribute(0)]
		public int LocalPort {
			get {
				return obj.GetLocalPort();
			}
			set {
				try {
					obj.SetLocalPort(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		[System.ComponentModel.DefaultValueAttribute(2048)]
		public int MaxLineLength {
			get {
				return obj.GetMaxLineLength();
			}
			set {
				try {
					obj.SetMaxLineLength(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		[System.ComponentModel.DefaultValueAttribute(2048)]
		public int OutBufferSize {
			get {
				return obj.GetOutBufferSize();
			}
			set {
				try {
					obj.SetOutBufferSize(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		/// <summary>
		/// RemoteHost and RemotePort map to the client's destination host and port.
		/// </summary>
		[System.ComponentModel.DefaultValueAttribute("")]
		public string RemoteHost {
			get {
				return StringValue.ToNativeString(obj.GetDestinationHost());
			}
			set {
				try {
					obj.SetDestinationHost(StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		[System.ComponentModel.DefaultValueAttribute(0)]
		public int RemotePort {
			get {
				return obj.GetDestinationPort();
			}
			set {
				try {
					obj.SetDestinationPort(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		/// <summary>
		/// Returns the client's handle as a plain object, with a null default declared for the
		/// designer.
		/// </summary>
		[System.ComponentModel.DefaultValueAttribute((string)null)]
		public Object SocketHandle {
			get {
				return obj.GetSocketHandle();
			}
		}

		[System.ComponentModel.DefaultValueAttribute(0)]
		public int Timeout {
			get {
				return obj.GetTimeout();
			}
			set {
				try {
					obj.SetTimeout(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		/// <summary>
		/// The host string is converted with StringValue.FromText before the client's Connect
		/// receives it with the port.
		/// </summary>
		public void Connect(string host, int port) {
			try { obj.Connect(StringValue.FromText(host), port); }
			catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
		}
		public void Disconnect() {
			try { obj.Disconnect(); }
			catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
		}
		/// <summary>
		/// Core failures surface as IPWorksException.
		/// </summary>
		public void DoEvents() {
			try { obj.DoEvents(); }
			catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
		}
		/// <summary>
		/// Takes bytes only, so text must be encoded by the caller, unlike the DataToSend string
		/// setter.
		/// </summary>
		public void Send(byte[] text) {
			try { obj.SendBytes(text); }
			catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
		}

		/// <summary>
		/// Created once in the static constructor, before any instance constructor locks on it.
		/// </summary>
		private static readonly object licenseManagerLock;
		static Ipport() {
			licenseManagerLock = new object();
		}
	}
}
