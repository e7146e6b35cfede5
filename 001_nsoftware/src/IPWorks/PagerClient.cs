namespace nsoftware.IPWorks {
	using System;
	using System.ComponentModel;
	using System.Runtime.CompilerServices;
	using System.IO;
	using System.Windows.Forms;
	using System.Security.Cryptography.X509Certificates;
	using nsoftware.IPWorks;

	/// <summary>
	///   The PagerClient component simplifies SNPP-based client/server communication.
	/// 
	/// <p>The SNPP component makes it easy to send a message to a pager via a third-party SNPP ("Simple Network Paging Protocol") server.</p>
	/// 
	/// <p>To send a message, set the <span style="bold">Message</span> and <span style="bold">PagerId</span> properties and call Send.</p>
	/// 
	/// <p>The <span style="bold">FirewallType</span> property can be set to allow connections through firewalls.  The <span style="bold">ServerPort</span> property can be set to
	/// try connecting on nonstandard ports.</p></summary>
	public sealed partial class PagerClient : System.ComponentModel.Component, core.ISnppListener {

		/// <summary>
		/// Engine that does all protocol work. Every property and method below passes straight
		/// through to it, and this wrapper keeps no settings of its own, only the event handler
		/// lists.
		/// </summary>
		internal core.SnppClient obj;

		#region Shared

		#region Member Variables

		private static readonly object licenseManagerLock;

		#endregion

		static PagerClient() {
			licenseManagerLock = new object();
		}

		#endregion

		#region Constructors & Destructor

		public PagerClient(string runtimeLicense) {
			obj = new core.SnppClient(this, new object());
			lock (licenseManagerLock) {
				nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
			}
		}

		/// <summary>
		///   Creates an instance of PagerClient.
		/// </summary>
		public PagerClient() : this(null) { }
		protected override void Dispose(bool disposing) {
			obj.Dispose();
			base.Dispose(disposing);
		}

		#endregion

		#region Properties



		/// <summary>
		///   Always returns an empty string; assigned values are ignored.
		/// </summary>
		public string About {
			get {
				return "";
			}
			set {}
		}
		#endregion

		#region Events

		#region OnError

		public delegate void OnErrorHandler(object sender, SnppErrorEventArgs e);
		private OnErrorHandler onError;
		public event OnErrorHandler OnError {
			// MethodImplOptions.Synchronized on an instance accessor locks on this component.
			// Concurrent add and remove calls therefore cannot lose a subscription. Every
			// synchronized accessor on the instance shares that one lock.
			[MethodImpl(MethodImplOptions.Synchronized)]
			add {
				onError += value;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove {
				onError -= value;
			}
		}

		/// <summary>
		/// Called by the engine through ISnppListener. The explicit implementation keeps it off
		/// PagerClient's public surface.
		/// </summary>
		void core.ISnppListener.OnError(int errorCode, core.Interop.StringValue description) {
			// The event data, including the string conversion, is built only when at least one
			// handler is attached, so nothing is allocated when nobody listens.
			if (onError != null) {
				SnppErrorEventArgs e = new SnppErrorEventArgs();
				e._ErrorCode = errorCode;
				e._Description = core.Interop.StringValue.ToNativeString(description);
				onError(this, e);
			}
		}

		#endregion

		#region OnPITrail

		public delegate void OnPITrailHandler(object sender, SnppPITrailEventArgs e);
		private OnPITrailHandler onPITrail;
		public event OnPITrailHandler OnPITrail {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add {
				onPITrail += value;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove {
				onPITrail -= value;
			}
		}

		/// <summary>
		/// Works the same way as the OnError callback above. The direction value is passed through as the int the
		/// engine supplied.
		/// </summary>
		void core.ISnppListener.OnStatus(int direction, core.Interop.StringValue message) {
			if (onPITrail != null) {
				SnppPITrailEventArgs e = new SnppPITrailEventArgs();
				e._Direction = direction;
				e._Message = core.Interop.StringValue.ToNativeString(message);
				onPITrail(this, e);
			}
		}

		#endregion

		/// <summary>
		///   Character set to be used for all messages.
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
		///   The types of commands that can be sent to an SNPP server.
		/// 
		/// <p>This property dictates the type of command that will be sent to the SNPP server.</p></summary>
		[System.ComponentModel.DefaultValue(0)]
		public SnppActions Action {
			get {
				// Reports the engine's current operation state cast to SnppActions. An int with no
				// matching member still casts without error.
				return (SnppActions) obj.OperationState();
			}
			// Setting Action starts the operation at once rather than storing a value. Any failure
			// of that operation comes out of this setter.
			set {
				try {
					obj.Run((int) value);
				}
				catch (core.CoreException ex) {
					// Each core.CoreException is rewrapped as IPWorksException so callers deal
					// with one public exception type. Exceptions of any other type pass through
					// unchanged. The same pattern appears in every setter and method below.
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		///   The identifier of the person sending the message.
		/// 
		/// <p>This property contains the CALL ID of the person sending the message.  If provided, the SNPP server should supply it to the pager in conjunction with the message to
		/// identify the person originating the request.</p></summary>
		[System.ComponentModel.DefaultValue("")]
		public string CallerId {
			get {
				return core.Interop.StringValue.ToNativeString(obj.CallbackNumber());
			}
			set {
				try {
					// How a null value is treated is left to StringValue.FromText and the engine.
					obj.SetCallbackNumber(core.Interop.StringValue.FromText(value));
				}
				catch (core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		///   The raw command to be sent.
		/// 
		/// <p>This property allows the user to send commands to a third-party SNPP server.  Reading it always returns an empty string.</p></summary>
		[System.ComponentModel.DefaultValue("")]
		public string Command {
			// Reads always give an empty string, so a command cannot be read back after it is set.
			get {
				return "";
			}
			// The text is handed to the engine and not kept here.
			set {
				try {
					obj.SetCommand(core.Interop.StringValue.FromText(value));
				}
				catch (core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		///   <b>(read-only)</b> Whether the component is connected.
		/// 
		/// <p>This property reflects whether the component is connected to an SNPP server.</p></summary>
		[System.ComponentModel.DefaultValue(false)]
		public bool Connected {
			get {
				// Queried from the engine on every read and never cached, so the value can change
				// between two reads.
				return obj.IsConnected();
			}
		}

		/// <summary>
		/// Byte form of FirewallData. The bytes are passed to the engine without conversion.
		/// </summary>
		public byte[] FirewallDataB {
			get {
				return obj.GetFirewallData();
			}
			set {
				try {
					obj.SetFirewallData(value);
				}
				catch (core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		/// FirewallData and FirewallDataB read and write the same byte store. The string form goes
		/// through TextCodec in both directions, so text the codec cannot represent may not come
		/// back unchanged.
		/// </summary>
		public string FirewallData {
			get {
				return core.Interop.TextCodec.DecodeText(obj.GetFirewallData());
			}
			set {
				try {
					obj.SetFirewallData(core.Interop.TextCodec.EncodeText(value));
				}
				catch (core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		///   Sets the firewall data in raw form.
		/// 
		/// <p>This property allows a continuous stream of bytes that represents the firewall data.  SetFirewallData allows the contents of FirewallData to be set directly, avoiding most of
		/// the overhead that comes with transforming FirewallData into a byte array.</p>
		/// 
		/// <p>To use SetFirewallData, supply the buffer containing the content of FirewallData, the index representing the starting position in the byte array to read from, and the number
		/// of bytes to read.  FirewallData will be filled with the values passed in, starting at offset and spanning length bytes.</p></summary>
		public void SetFirewallData(byte[] value, int offset, int length) {
			try {
				// Only value[offset] through value[offset + length - 1] are used. For example,
				// offset 2 and length 3 take bytes 2, 3 and 4. This wrapper does no range checks
				// and leaves them to the engine.
				obj.SetFirewallDataRange(value, offset, length);
			}
			catch (core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}

		/// <summary>
		///   The IP address or the name of the firewall server.
		/// 
		/// <p>This property works in conjunction with FirewallType.  Please see the FirewallType property for more information.</p></summary>
		[System.ComponentModel.DefaultValue("")]
		public string FirewallHost {
			get {
				return core.Interop.StringValue.ToNativeString(obj.GetFirewallHost());
			}
			set {
				try {
					obj.SetFirewallHost(core.Interop.StringValue.FromText(value));
				}
				catch (core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		///   Password to be sent to the firewall for authentication.
		/// 
		/// <p>This property is a string value that is used in conjunction with the FirewallUser property to login to the specified firewall server.  Please see the FirewallType property
		/// and FirewallUser for more information.</p></summary>
		[System.ComponentModel.DefaultValue("")]
		public string FirewallPassword {
			get {
				return core.Interop.StringValue.ToNativeString(obj.GetFirewallPassword());
			}
			set {
				try {
					obj.SetFirewallPassword(core.Interop.StringValue.FromText(value));
				}
				catch (core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		///   The port number on the firewall that is used for making connections.
		/// 
		/// <p>This property is an integer value that defines the TCP port on the firewall to which a connection should be made.  This value can be changed to allow connections through
		/// firewalls running on non-standard ports.  Please see the FirewallType property for more information.</p></summary>
		[System.ComponentModel.DefaultValue(0)]
		public int FirewallPort {
			get {
				return obj.GetFirewallPort();
			}
			set {
				try {
					obj.SetFirewallPort(value);
				}
				catch (core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		///   Firewall type that will be used for client/server operation.
		/// 
		/// <p>This property specifies the type of firewall the component will attempt to communicate through.</p>
		/// 
		/// <p>Please see the FirewallHost, FirewallPort, FirewallPassword, and FirewallUser properties for more specific information on how to configure the component for use with a
		/// firewall.</p></summary>
		[System.ComponentModel.DefaultValue(0)]
		public SnppFirewallTypes FirewallType {
			get {
				return (SnppFirewallTypes) obj.GetFirewallType();
			}
			set {
				try {
					obj.SetFirewallType((int) value);
				}
				catch (core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		///   Username to be sent to the firewall for authentication.
		/// 
		/// <p>This property is a string value that may be used in conjunction with the FirewallPassword property to login to the specified firewall server.  Please see the FirewallType
		/// property and FirewallPassword for more information.</p></summary>
		[System.ComponentModel.DefaultValue("")]
		public string FirewallUser {
			get {
				return core.Interop.StringValue.ToNativeString(obj.GetFirewallUser());
			}
			set {
				try {
					obj.SetFirewallUser(core.Interop.StringValue.FromText(value));
				}
				catch (core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		///   <b>(read-only)</b> SNPP reply information returned by the server after an action has been completed.
		/// 
		/// <p>This property contains the last reply received from the SNPP server.</p></summary>
		[System.ComponentModel.DefaultValue("")]
		public string LastReply {
			get {
				return core.Interop.StringValue.ToNativeString(obj.GetReceivedData());
			}
		}

		/// <summary>
		///   The name of the local host or user-assigned name of the desired network interface.
		/// </summary>
		[System.ComponentModel.DefaultValue("")]
		public string LocalHost {
			get {
				return core.Interop.StringValue.ToNativeString(obj.GetLocalHost());
			}
			set {
				try {
					obj.SetLocalHost(core.Interop.StringValue.FromText(value));
				}
				catch (core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		///   This property sets or retrieves the actual message being sent.
		/// 
		/// <p>This property allows the user to retrieve or set the value of the message to be sent.  When Send is called, the component sends the message property to the pager specified by the
		/// PagerID property.</p></summary>
		[System.ComponentModel.DefaultValue("")]
		public string Message {
			get {
				return core.Interop.StringValue.ToNativeString(obj.MessageText());
			}
			set {
				try {
					obj.SetMessageText(core.Interop.StringValue.FromText(value));
				}
				catch (core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		///   The identifier of the pager to which the message will be sent.
		/// 
		/// <p>When Action is set to actionSend, PagerId must be set to identify the pager that will receive the message and delivery method specified in the Message property.</p></summary>
		[System.ComponentModel.DefaultValue("")]
		public string PagerId {
			get {
				return core.Interop.StringValue.ToNativeString(obj.PagerNumber());
			}
			set {
				try {
					obj.SetPagerNumber(core.Interop.StringValue.FromText(value));
				}
				catch (core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		///   The IP address or domain name of the SNPP server.
		/// 
		/// <p>This property should be set to the IP address or domain name of the SNPP server, which resolves the recipients of the message being sent.  This is the server to which all
		/// actions of the component will be directed.</p></summary>
		[System.ComponentModel.DefaultValue("")]
		public string ServerName {
			get {
				return core.Interop.StringValue.ToNativeString(obj.ServerHost());
			}
			set {
				try {
					obj.SetServerName(core.Interop.StringValue.FromText(value));
				}
				catch (core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		///   The TCP port for the component.
		/// 
		/// <p>This property specifies the TCP port for the SNPP server.  The default value is 444.</p></summary>
		[System.ComponentModel.DefaultValue(444)]
		public int ServerPort {
			get {
				return obj.GetServerPort();
			}
			set {
				try {
					obj.SetServerPort(value);
				}
				catch (core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		/// <summary>
		///   <b>(read-only)</b> This property returns the socket handle of the component.
		/// </summary>
		[System.ComponentModel.DefaultValue(null)]
		public object SocketHandle {
			get {
				return obj.GetSocketHandle();
			}
		}

		/// <summary>
		///   A timeout for the component.
		/// 
		/// <p>This property sets a timeout for the component.  A timeout is a period of time that the component will wait for an operation (such as Connect or Receive) to complete.</p></summary>
		[System.ComponentModel.DefaultValue(0)]
		public int Timeout {
			get {
				return obj.GetTimeout();
			}
			set {
				try {
					obj.SetTimeout(value);
				}
				catch (core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}
		#endregion

		#region Methods
		public void Connect() {
			try {
				obj.Connect();
			}
			catch (core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}

		public void Disconnect() {
			try {
				obj.Disconnect();
			}
			catch (core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}

		/// <summary>
		///   Processes events from the internal message queue.
		/// 
		/// <p>This method implements the familiar message-loop paradigm by checking the queue for messages, and processing them until the queue is empty.</p></summary>
		public void DoEvents() {
			try {
				obj.DoEvents();
			}
			catch (core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}

		/// <summary>
		///   This method resets the component to its initial state.
		/// </summary>
		public void Reset() {
			try {
				obj.Reset();
			}
			catch (core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}

		/// <summary>
		///   Sends and processes the message as specified by the current configuration.
		/// 
		/// <p>Attempts to deliver the Message to the SNPP server specified in ServerName, on the ServerPort.</p></summary>
		public void Send() {
			try {
				obj.SendPage();
			}
			catch (core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
		#endregion

	}

	/// <summary>
	/// In all the event data classes below, the fields are internal, so only code in this assembly
	/// fills them in. Handlers see read-only properties holding whatever values were set before the
	/// event was raised. Nothing is validated here.
	/// </summary>
	public class SoapConnectedEventArgs : System.EventArgs {
		public int StatusCode {
			get {
				return _StatusCode;
			}
		}
		internal int _StatusCode;
		public string Description {
			get {
				return _Description;
			}
		}
		internal string _Description;
	}
	/// <summary>
	/// Has the same shape as SoapConnectedEventArgs: a status code and a description.
	/// </summary>
	public class SoapDisconnectedEventArgs : System.EventArgs {
		public int StatusCode {
			get {
				return _StatusCode;
			}
		}
		internal int _StatusCode;
		public string Description {
			get {
				return _Description;
			}
		}
		internal string _Description;
	}

	/// <summary>
	/// Error code and description as supplied by the code that raises the event. They are not
	/// checked or mapped here.
	/// </summary>
	public class SoapErrorEventArgs : System.EventArgs {
		public int ErrorCode {
			get {
				return _ErrorCode;
			}
		}
		internal int _ErrorCode;
		public string Description {
			get {
				return _Description;
			}
		}
		internal string _Description;
	}

	/// <summary>
	/// Holds one header as a separate field name and value.
	/// </summary>
	public class SoapHeaderEventArgs : System.EventArgs {
		public string Field {
			get {
				return _Field;
			}
		}
		internal string _Field;
		public string Value {
			get {
				return _Value;
			}
		}
		internal string _Value;
	}

	/// <summary>
	/// Each cookie attribute is kept as given. Expires is a string, not a parsed date, so no date
	/// conversion happens here.
	/// </summary>
	public class SoapSetCookieEventArgs : System.EventArgs {
		public string Name {
			get {
				return _Name;
			}
		}
		internal string _Name;
		public string Value {
			get {
				return _Value;
			}
		}
		internal string _Value;
		public string Expires {
			get {
				return _Expires;
			}
		}
		internal string _Expires;
		public string Domain {
			get {
				return _Domain;
			}
		}
		internal string _Domain;
		public string Path {
			get {
				return _Path;
			}
		}
		internal string _Path;
		public bool Secure {
			get {
				return _Secure;
			}
		}
		internal bool _Secure;
	}

	/// <summary>
	/// Holds a byte count as an int.
	/// </summary>
	public class SoapTransferEventArgs : System.EventArgs {
		public int BytesTransferred {
			get {
				return _BytesTransferred;
			}
		}
		internal int _BytesTransferred;
	}
}
