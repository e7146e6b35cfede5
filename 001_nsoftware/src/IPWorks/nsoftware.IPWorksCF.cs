using System;

using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
	/// <summary>
	/// Values are assigned through the internal fields just before OnPITrail is raised, so handlers
	/// can only read them.
	/// </summary>
	public class PopPITrailEventArgs : System.EventArgs {
		public int Direction {get {return _Direction;} }
		public string Message {get {return _Message;} }
		internal int _Direction;
		internal string _Message;
	}
}

namespace nsoftware.IPWorks {
	/// <summary>
	/// Values are assigned through the internal fields just before the event is raised, so handlers
	/// only see them through the read-only properties.
	/// </summary>
	public class PopTransferEventArgs : System.EventArgs {
		public int BytesTransferred { get { return _BytesTransferred; } }
		public byte[] TextB {get {return _TextB;} }
		/// <summary>
		/// Text decodes TextB again on every read, so a handler that needs the string more than
		/// once should keep the result.
		/// </summary>
		public string Text {get { return nsoftware.core.Interop.TextCodec.DecodeText(TextB); } }
		public bool EOL {get {return _EOL;} }
		internal int _BytesTransferred;
		internal byte[] _TextB;
		internal bool _EOL;
	}
}

namespace nsoftware.IPWorks {
	/// <summary><para>The POP component is used to retrieve mail from a POP3 server.</para>
	/// <para><b>Retrieving Mail</b></para>
	/// <para>Retrieving mail generally goes as follows:</para>
	/// <para>&nbsp;&nbsp;&nbsp;&nbsp;Connect() to the server</para>
	/// <para>&nbsp;&nbsp;&nbsp;&nbsp;Set MessageNumber to the number of a message on the server</para>
	/// <para>&nbsp;&nbsp;&nbsp;&nbsp;Call Retrieve() to get the message headers and/or message text</para>
	/// <para>&nbsp;&nbsp;&nbsp;&nbsp;Repeat for more messages, or Disconnect()</para>
	/// <para><b>Deleting Messages</b></para>
	/// <para>Once you have retrieved a message, you may want to delete it from the server. The Delete method can be used for this purpose.</para></summary>
	public sealed partial class Pop : System.ComponentModel.Component , nsoftware.core.IPop3Events{
	
		/// <summary>
		/// Chains to the one-argument constructor with null. obj must be assigned there, because
		/// Dispose and every member below call it without a null check.
		/// </summary>
		public Pop() : this(null) {}

		public Pop(string runtimeLicense) {
			obj = new nsoftware.core.Pop3Client(this, new object());
			lock (licenseManagerLock) {
				nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
			}
		}

		internal nsoftware.core.Pop3Client obj;
		/// <summary>
		/// obj is disposed whatever the value of disposing, and before the base component is
		/// disposed.
		/// </summary>
		protected override void Dispose(bool disposing) {
			obj.Dispose();
			base.Dispose(disposing);
		}

		/// <summary>
		/// Reads always return an empty string, and assigned values are ignored.
		/// </summary>
		public string About {
			get { return ""; }
			set {  }
		}

		public delegate void OnEndTransferHandler(object sender, PopEndTransferEventArgs e);
		public delegate void OnErrorHandler(object sender, PopErrorEventArgs e);
		public delegate void OnHeaderHandler(object sender, PopHeaderEventArgs e);
		public delegate void OnPITrailHandler(object sender, PopPITrailEventArgs e);
		public delegate void OnStartTransferHandler(object sender, PopStartTransferEventArgs e);
		public delegate void OnTransferHandler(object sender, PopTransferEventArgs e);
		private OnEndTransferHandler mOnEndTransfer;
		private OnErrorHandler mOnError;
		private OnHeaderHandler mOnHeader;
		private OnPITrailHandler mOnPITrail;
		private OnStartTransferHandler mOnStartTransfer;
		private OnTransferHandler mOnTransfer;
		/// <summary>
		/// Add and remove are marked Synchronized, so each locks on this instance and subscribers
		/// on different threads do not drop each other's handlers. The same holds for every event
		/// below.
		/// </summary>
		public event OnEndTransferHandler OnEndTransfer {
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add {
				mOnEndTransfer += value;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove {
				mOnEndTransfer -= value;
			}
		}
		public event OnErrorHandler OnError {
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add {
				mOnError += value;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove {
				mOnError -= value;
			}
		}
		public event OnHeaderHandler OnHeader {
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add {
				mOnHeader += value;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove {
				mOnHeader -= value;
			}
		}
		public event OnPITrailHandler OnPITrail {
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add {
				mOnPITrail += value;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove {
				mOnPITrail -= value;
			}
		}
		public event OnStartTransferHandler OnStartTransfer {
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add {
				mOnStartTransfer += value;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove {
				mOnStartTransfer -= value;
			}
		}
		public event OnTransferHandler OnTransfer {
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add {
				mOnTransfer += value;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove {
				mOnTransfer -= value;
			}
		}




		/// <summary>
		/// Each IPop3Events member raises the event of its name.
		/// </summary>
		void nsoftware.core.IPop3Events.OnEndTransfer() {
			if (mOnEndTransfer != null) {
				PopEndTransferEventArgs e = new PopEndTransferEventArgs();
				mOnEndTransfer(this, e);
			}
		}

		/// <summary>
		/// Raises OnError with the description converted to a .NET string. When no handler is
		/// attached, nothing is built or converted.
		/// </summary>
		void nsoftware.core.IPop3Events.OnError(int errorCode, nsoftware.core.Interop.StringValue description) {
			if (mOnError != null) {
				PopErrorEventArgs e = new PopErrorEventArgs();
				e._ErrorCode = errorCode;
				e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
				mOnError(this, e);
			}
		}

		/// <summary>
		/// Raises OnHeader once per field and value pair, with both converted to .NET strings only
		/// when a handler is attached.
		/// </summary>
		void nsoftware.core.IPop3Events.OnHeader(nsoftware.core.Interop.StringValue field, nsoftware.core.Interop.StringValue value) {
			if (mOnHeader != null) {
				PopHeaderEventArgs e = new PopHeaderEventArgs();
				e._Field = nsoftware.core.Interop.StringValue.ToNativeString(field);
				e._Value = nsoftware.core.Interop.StringValue.ToNativeString(value);
				mOnHeader(this, e);
			}
		}

		/// <summary>
		/// Raises OnPITrail. direction is passed on as the int received, with no mapping in this
		/// class.
		/// </summary>
		void nsoftware.core.IPop3Events.OnPITrail(int direction, nsoftware.core.Interop.StringValue message) {
			if (mOnPITrail != null) {
				PopPITrailEventArgs e = new PopPITrailEventArgs();
				e._Direction = direction;
				e._Message = nsoftware.core.Interop.StringValue.ToNativeString(message);
				mOnPITrail(this, e);
			}
		}

		void nsoftware.core.IPop3Events.OnStartTransfer() {
			if (mOnStartTransfer != null) {
				PopStartTransferEventArgs e = new PopStartTransferEventArgs();
				mOnStartTransfer(this, e);
			}
		}

		/// <summary>
		/// Raises OnTransfer. The text array is stored by reference, so TextB gives every handler
		/// the same array the caller passed, and a handler that writes into it changes what later
		/// handlers see.
		/// </summary>
		void nsoftware.core.IPop3Events.OnTransfer(int bytesTransferred, byte[] text, bool EOL) {
			if (mOnTransfer != null) {
				PopTransferEventArgs e = new PopTransferEventArgs();
				e._BytesTransferred = bytesTransferred;
				e._TextB = text;
				e._EOL = EOL;
				mOnTransfer(this, e);
			}
		}



		/// <summary>
		/// Unlike the other setters, this one has no try/catch, so a CoreException from obj reaches
		/// the caller unwrapped.
		/// </summary>
		public int CharsetMode {
			get { return obj.GetCharsetMode(); }
			set { obj.SetCharsetMode(value); }
		}

		private static readonly object licenseManagerLock = new object();

		/// <summary>Indicates the processing flow of mail to be handled.</summary>
		
		[System.ComponentModel.DefaultValueAttribute(PopActions.popIdle)]
		public PopActions Action {
			// The cast accepts any int that obj returns, so a value outside PopActions comes back
			// unchecked. DefaultValueAttribute only tells the designer which value needs no
			// serialization; it never assigns obj.
			get { return (PopActions) obj.GetCurrentAction();}
			// Assigning Action runs it at once through ExecuteAction. Setting the same value twice
			// runs it twice, and setting it in the designer runs it when the form initializes the
			// component.
			set {
				// Core failures are rethrown as IPWorksException with the original inside, so
				// callers only need to catch that one type. Every wrapper below follows the same
				// pattern.
				try {
					obj.ExecuteAction((int) value);
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>Sends a raw POP command to the server.</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string Command {
			// Reads always return an empty string. Assigning sends the text as a command at once,
			// so the same string assigned twice is sent twice, and the last command cannot be read
			// back.
			get { return ""; }
			set {
				try {
					obj.SendCustomCommand(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>True if the component is connected, false otherwise.</summary>
		
		[System.ComponentModel.DefaultValueAttribute(false)]
		public bool Connected {
			get { return obj.IsConnected();}
		}

		/// <summary>The firewall data.</summary>
		public byte[] FirewallDataB {
			// FirewallDataB, FirewallData and SetFirewallData all read and write the same bytes in
			// obj. The string form goes through TextCodec in both directions, so a value set as
			// bytes and read as a string is decoded text.
			get {
				return obj.GetFirewallData();
			}
			set {
				try {
					obj.SetFirewallData(value);
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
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
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}
		/// <summary>
		/// Stores length bytes of value starting at offset, so part of a larger buffer can be
		/// passed without first cutting it out.
		/// </summary>
		public void SetFirewallData(byte[] value, int offset, int length) {
			try {
				obj.SetFirewallDataRange(value, offset, length);
			}
			catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
		}

		/// <summary>Name or IP address of firewall (optional).</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string FirewallHost {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallHost()); }
			set {
				try {
					obj.SetFirewallHost(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>Password for firewall (optional).</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string FirewallPassword {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallPassword()); }
			set {
				try {
					obj.SetFirewallPassword(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>TCP port for the FirewallHost.</summary>
		
		[System.ComponentModel.DefaultValueAttribute(0)]
		public int FirewallPort {
			get { int n=obj.GetFirewallPort(); ; return n;}
			set {
				try {
					obj.SetFirewallPort(value);
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>Type of firewall (optional).</summary>
		
		[System.ComponentModel.DefaultValueAttribute(PopFirewallTypes.fwNone)]
		public PopFirewallTypes FirewallType {
			get { return (PopFirewallTypes) obj.GetFirewallType();}
			set {
				try {
					obj.SetFirewallType((int) value);
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>Username for firewall (optional).</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string FirewallUser {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallUser()); }
			set {
				try {
					obj.SetFirewallUser(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>The response line received from the server.</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string LastReply {
			// Read-only. It is filled by obj from the server's replies and has no setter here.
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetReceivedData()); }
		}

		/// <summary>The file to be read from when transferring messages.</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string LocalFile {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFilePath()); }
			set {
				try {
					obj.SetFilePath(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>The name of the local host or user-assigned IP interface through which connections are initiated or accepted.</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string LocalHost {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetLocalHost()); }
			set {
				try {
					obj.SetLocalHost(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>The TCP port for the mail server.</summary>
		
		[System.ComponentModel.DefaultValueAttribute(110)]
		public int MailPort {
			get { int n=obj.GetMailPort(); ; return n;}
			set {
				try {
					obj.SetMailPort(value);
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>The name or IP address of the mail server to connect to.</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string MailServer {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetMailServer()); }
			set {
				try {
					obj.SetMailServer(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary><para>The maximum length of incoming characters that are allowed on the control channel.</para></summary>
		
		[System.ComponentModel.DefaultValueAttribute(2048)]
		public int MaxLineLength {
			get { int n=obj.GetMaxLineLength(); ; return n;}
			set {
				try {
					obj.SetMaxLineLength(value);
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary><para>The maximum number of lines to download from a message's body.</para></summary>
		
		[System.ComponentModel.DefaultValueAttribute(0)]
		public int MaxLines {
			get { int n=obj.GetTopLines(); ; return n;}
			set {
				try {
					obj.SetTopLines(value);
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>The total number of messages on the server.</summary>
		
		[System.ComponentModel.DefaultValueAttribute(0)]
		public int MessageCount {
			// Read-only. MessageCount, MessageSize, TotalSize, MessageUID and the message text
			// properties only report what obj holds and cannot be assigned.
			get { int n=obj.GetMessageCount(); ; return n;}
		}

		/// <summary><para>The headers of the retrieved message.</para></summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string MessageHeaders {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetMessageHeaders()); }
		}

		/// <summary><para>The number of the message to be retrieved.</para></summary>
		
		[System.ComponentModel.DefaultValueAttribute(0)]
		public int MessageNumber {
			get { int n=obj.GetMessageNumber(); ; return n;}
			set {
				try {
					obj.SetMessageNumber(value);
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>The size in bytes of the current message.</summary>
		
		[System.ComponentModel.DefaultValueAttribute(0)]
		public int MessageSize {
			get { int n=obj.GetMessageSize(); ; return n;}
		}

		/// <summary>The full text of the message (including headers).</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string MessageText {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetMessageText()); }
		}

		/// <summary><para>The UID of the message.</para></summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string MessageUID {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetUniqueId()); }
		}

		/// <summary>Password associated with the above user.</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string Password {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetPassword()); }
			set {
				try {
					obj.SetPassword(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>The socket's handle.</summary>
		
		[System.ComponentModel.DefaultValueAttribute((string)null)]
		public object SocketHandle {
			// Returns whatever obj.GetSocketHandle yields, typed as object so callers must cast it
			// themselves. The designer default is null.
			get { Object handle = obj.GetSocketHandle();; return handle; }
		}

		/// <summary>Timeout (in seconds) for calls to the component.</summary>
		
		[System.ComponentModel.DefaultValueAttribute(0)]
		public int Timeout {
			get { int n=obj.GetTimeout(); ; return n;}
			set {
				try {
					obj.SetTimeout(value);
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>The total size of all messages on the server, in bytes.</summary>
		
		[System.ComponentModel.DefaultValueAttribute(0)]
		public int TotalSize {
			get { int n=obj.GetMailboxSize(); ; return n;}
		}

		/// <summary>The username of the user account to log in with.</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string User {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetUser()); }
			set {
				try {
					obj.SetUser(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		///<summary>Connects to the server specified by <see cref="Nsoftware.IPWorks.Pop.MailServer">MailServer</see> on port <see cref="Nsoftware.IPWorks.Pop.MailPort">MailPort</see>.</summary>
		public void Connect() { 
			// Only wraps obj.Login and turns its CoreException into IPWorksException. Any
			// connection settings must already be assigned when this is called.
			try {
				obj.Login();
			}
			catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }

		}

		///<summary>Deletes the currently selected mail message ( <see cref="Nsoftware.IPWorks.Pop.MessageNumber">MessageNumber</see>) from the server.</summary>
		public void Delete() { 
			try {
				obj.Delete();
			}
			catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }

		}

		///<summary>Disconnects from the server.</summary>
		public void Disconnect() { 
			try {
				obj.Disconnect();
			}
			catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }

		}

		///<summary>Allows the underlying operating system to perform background processing.</summary>
		public void DoEvents() { 
			try {
				obj.DoEvents();
			}
			catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }

		}

		///<summary>Cancels the currently executing method.</summary>
		public void Interrupt() { 
			try {
				// Interrupt wraps obj.Cancel. A failure surfaces as IPWorksException like any
				// other call.
				obj.Cancel();
			}
			catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }

		}

		///<summary>This method resets the component.</summary>
		public void Reset() { 
			try {
				obj.Reset();
			}
			catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }

		}

		///<summary>Retrieves the currently selected mail message ( <see cref="Nsoftware.IPWorks.Pop.MessageNumber">MessageNumber</see>) from the server.</summary>
		public void Retrieve() { 
			try {
				obj.Retrieve();
			}
			catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }

		}

	}
}

namespace nsoftware.IPWorks {
	/// <summary>
	/// Connected and Disconnected arguments have the same shape: a status code and a description
	/// already converted to a .NET string.
	/// </summary>
	public class RcpConnectedEventArgs : System.EventArgs {
		public int StatusCode {get {return _StatusCode;} }
		public string Description {get {return _Description;} }
		internal int _StatusCode;
		internal string _Description;
	}
}

namespace nsoftware.IPWorks {
	public class RcpDisconnectedEventArgs : System.EventArgs {
		public int StatusCode {get {return _StatusCode;} }
		public string Description {get {return _Description;} }
		internal int _StatusCode;
		internal string _Description;
	}
}

namespace nsoftware.IPWorks {
	public class RcpErrorEventArgs : System.EventArgs {
		public int ErrorCode {get {return _ErrorCode;} }
		public string Description {get {return _Description;} }
		internal int _ErrorCode;
		internal string _Description;
	}
}

namespace nsoftware.IPWorks {
	public class RcpProgressEventArgs : System.EventArgs {
		public int PercentDone {get {return _PercentDone;} }
		internal int _PercentDone;
	}
}

namespace nsoftware.IPWorks {


	/// <summary><para>The Rcp component is used for downloading and uploading files to and from a remote computer.</para></summary>
	public sealed partial class Rcp : System.ComponentModel.Component , nsoftware.core.IRcpEvents{
	
		/// <summary>
		/// Chains to the one-argument constructor with null. obj must be assigned there, because
		/// every member below calls it without a null check.
		/// </summary>
		public Rcp() : this(null) {}

		public Rcp(string runtimeLicense) {
			obj = new nsoftware.core.RemoteFileUploader(this, new object());
			lock (licenseManagerLock) {
				nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
			}
		}

		internal nsoftware.core.RemoteFileUploader obj;
		/// <summary>
		/// obj is disposed whatever the value of disposing, and before the base component is
		/// disposed.
		/// </summary>
		protected override void Dispose(bool disposing) {
			obj.Dispose();
			base.Dispose(disposing);
		}

		/// <summary>
		/// Reads always return an empty string, and assigned values are ignored.
		/// </summary>
		public string About {
			get { return ""; }
			set {  }
		}

		public delegate void OnConnectedHandler(object sender, RcpConnectedEventArgs e);
		public delegate void OnDisconnectedHandler(object sender, RcpDisconnectedEventArgs e);
		public delegate void OnErrorHandler(object sender, RcpErrorEventArgs e);
		public delegate void OnProgressHandler(object sender, RcpProgressEventArgs e);
		private OnConnectedHandler mOnConnected;
		private OnDisconnectedHandler mOnDisconnected;
		private OnErrorHandler mOnError;
		private OnProgressHandler mOnProgress;
		/// <summary>
		/// Add and remove lock on this instance through MethodImplOptions.Synchronized, as for
		/// every event in this class.
		/// </summary>
		public event OnConnectedHandler OnConnected {
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add {
				mOnConnected += value;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove {
				mOnConnected -= value;
			}
		}
		public event OnDisconnectedHandler OnDisconnected {
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add {
				mOnDisconnected += value;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove {
				mOnDisconnected -= value;
			}
		}
		public event OnErrorHandler OnError {
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add {
				mOnError += value;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove {
				mOnError -= value;
			}
		}
		public event OnProgressHandler OnProgress {
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add {
				mOnProgress += value;
			}
			[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove {
				mOnProgress -= value;
			}
		}




		/// <summary>
		/// Raises OnConnected.
		/// </summary>
		void nsoftware.core.IRcpEvents.OnConnected(int statusCode, nsoftware.core.Interop.StringValue description) {
			if (mOnConnected != null) {
				RcpConnectedEventArgs e = new RcpConnectedEventArgs();
				e._StatusCode = statusCode;
				e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
				mOnConnected(this, e);
			}
		}

		void nsoftware.core.IRcpEvents.OnDisconnected(int statusCode, nsoftware.core.Interop.StringValue description) {
			if (mOnDisconnected != null) {
				RcpDisconnectedEventArgs e = new RcpDisconnectedEventArgs();
				e._StatusCode = statusCode;
				e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
				mOnDisconnected(this, e);
			}
		}

		/// <summary>
		/// Raises OnError with the description converted to a .NET string, only when a handler is
		/// attached.
		/// </summary>
		void nsoftware.core.IRcpEvents.OnError(int errorCode, nsoftware.core.Interop.StringValue description) {
			if (mOnError != null) {
				RcpErrorEventArgs e = new RcpErrorEventArgs();
				e._ErrorCode = errorCode;
				e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
				mOnError(this, e);
			}
		}

		/// <summary>
		/// percentDone is passed on as given, with no clamping here, so handlers should not assume
		/// it stays within a fixed range.
		/// </summary>
		void nsoftware.core.IRcpEvents.OnProgress(int percentDone) {
			if (mOnProgress != null) {
				RcpProgressEventArgs e = new RcpProgressEventArgs();
				e._PercentDone = percentDone;
				mOnProgress(this, e);
			}
		}



		/// <summary>
		/// Like the Pop property of the same name, this setter has no try/catch, so a CoreException
		/// from obj reaches the caller unwrapped.
		/// </summary>
		public int CharsetMode {
			get { return obj.GetCharsetMode(); }
			set { obj.SetCharsetMode(value); }
		}

		private static readonly object licenseManagerLock = new object();

		/// <summary>A setting indicating the type of action when file transferring.</summary>
		
		[System.ComponentModel.DefaultValueAttribute(RcpActions.rcpIdle)]
		public RcpActions Action {
			// The cast accepts any int that obj returns, so a value outside RcpActions comes back
			// unchecked.
			get { return (RcpActions) obj.GetActiveAction();}
			// Assigning Action runs it at once through ExecuteAction, so every assignment, even of
			// the same value, runs it again.
			set {
				try {
					obj.ExecuteAction((int) value);
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>Indicates whether client should create a separate socket for receiving stderr.</summary>
		
		[System.ComponentModel.DefaultValueAttribute(true)]
		public bool EnableStderr {
			get { return obj.GetEnableStderr();}
			// The setter casts obj to DatagramClient. A failed cast throws InvalidCastException,
			// and the catch below only turns CoreException into IPWorksException, so that one
			// reaches the caller as is.
			set {
				try {
				((nsoftware.core.DatagramClient)obj).SetEnableStderr(value);
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>The file mode or permissions to assign to uploaded files.</summary>
		
		[System.ComponentModel.DefaultValueAttribute("0600")]
		public string FileMode {
			// Kept as a string, so leading zeros such as those in the default "0600" survive,
			// which an int would drop.
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetPermissions()); }
			set {
				try {
					obj.SetPermissions(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>The firewall data.</summary>
		public byte[] FirewallDataB {
			get {
				return obj.GetFirewallData();
			}
			set {
				try {
					obj.SetFirewallData(value);
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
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
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}
		/// <summary>
		/// Stores length bytes of value starting at offset, the same storage as FirewallData and
		/// FirewallDataB.
		/// </summary>
		public void SetFirewallData(byte[] value, int offset, int length) {
			try {
				obj.SetFirewallDataRange(value, offset, length);
			}
			catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
		}

		/// <summary>Name or IP address of firewall (optional).</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string FirewallHost {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallHost()); }
			set {
				try {
					obj.SetFirewallHost(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>Password for firewall (optional).</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string FirewallPassword {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallPassword()); }
			set {
				try {
					obj.SetFirewallPassword(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>TCP port for the FirewallHost.</summary>
		
		[System.ComponentModel.DefaultValueAttribute(0)]
		public int FirewallPort {
			get { int n=obj.GetFirewallPort(); ; return n;}
			set {
				try {
					obj.SetFirewallPort(value);
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>Type of firewall (optional).</summary>
		
		[System.ComponentModel.DefaultValueAttribute(RcpFirewallTypes.fwNone)]
		public RcpFirewallTypes FirewallType {
			get { return (RcpFirewallTypes) obj.GetFirewallType();}
			set {
				try {
					obj.SetFirewallType((int) value);
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>Username for firewall (optional).</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string FirewallUser {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallUser()); }
			set {
				try {
					obj.SetFirewallUser(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>The fully qualified name of the local file.</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string LocalFile {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFilePath()); }
			set {
				try {
					obj.SetFilePath(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>The name of the local host or user-assigned IP interface through which connections are initiated or accepted.</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string LocalHost {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetLocalHost()); }
			set {
				try {
					obj.SetLocalHost(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>The source port for sending the rcp command.</summary>
		
		[System.ComponentModel.DefaultValueAttribute(0)]
		public int LocalPort {
			get { int n=obj.GetLocalPort(); ; return n;}
			set {
				try {
					obj.SetLocalPort(value);
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>Password to send with connection (optional).</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string Password {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetPassword()); }
			set {
				try {
					obj.SetPassword(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>The protocol to use in transferring files to and from the server.</summary>
		
		[System.ComponentModel.DefaultValueAttribute(RcpProtocols.protRexec)]
		public RcpProtocols Protocol {
			get { return (RcpProtocols) obj.GetProtocol();}
			set {
				try {
					obj.SetProtocol((int) value);
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>The fully qualified name of the remote file.</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string RemoteFile {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetRemotePath()); }
			set {
				try {
					obj.SetRemotePath(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>The name or IP address of the remote host.</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string RemoteHost {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetDestinationHost()); }
			set {
				try {
					obj.SetDestinationHost(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>The TCP port for the service on the remote host.</summary>
		
		[System.ComponentModel.DefaultValueAttribute(0)]
		public int RemotePort {
			get { int n=obj.GetDestinationPort(); ; return n;}
			set {
				try {
					obj.SetDestinationPort(value);
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>The socket's handle.</summary>
		
		[System.ComponentModel.DefaultValueAttribute((string)null)]
		public object SocketHandle {
			// Returns whatever obj.GetSocketHandle yields, typed as object so callers must cast it
			// themselves.
			get { Object handle = obj.GetSocketHandle();; return handle; }
		}

		/// <summary>The port where the sender is going to send all stderr.</summary>
		
		[System.ComponentModel.DefaultValueAttribute(0)]
		public int StderrPort {
			get { int n=obj.GetStderrPort(); ; return n;}
			set {
				try {
					obj.SetStderrPort(value);
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>Timeout (in seconds) for calls to the component.</summary>
		
		[System.ComponentModel.DefaultValueAttribute(0)]
		public int Timeout {
			get { int n=obj.GetTimeout(); ; return n;}
			set {
				try {
					obj.SetTimeout(value);
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		/// <summary>The username to send with connection.</summary>
		
		[System.ComponentModel.DefaultValueAttribute("")]
		public string User {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetUser()); }
			set {
				try {
					obj.SetUser(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }
			}
		}

		///<summary>Allows the underlying operating system to perform background processing.</summary>
		public void DoEvents() { 
			try {
				obj.DoEvents();
			}
			catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }

		}

		///<summary>Downloads the file specified by <see cref="Nsoftware.IPWorks.Rcp.RemoteFile">RemoteFile</see> to <see cref="Nsoftware.IPWorks.Rcp.LocalFile">LocalFile</see>.</summary>
		public void GetFile() { 
			try {
				obj.GetFile();
			}
			catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }

		}

		///<summary>Cancels the currently executing method.</summary>
		public void Interrupt() { 
			try {
				// Interrupt wraps obj.CancelTransfer. A failure surfaces as IPWorksException like
				// any other call.
				obj.CancelTransfer();
			}
			catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }

		}

		///<summary>Uploads the file specified by <see cref="Nsoftware.IPWorks.Rcp.LocalFile">LocalFile</see> to <see cref="Nsoftware.IPWorks.Rcp.RemoteFile">RemoteFile</see>.</summary>
		public void PutFile() { 
			try {
				obj.PutFile();
			}
			catch (nsoftware.core.CoreException ex) { throw new IPWorksException(ex); }

		}

	}
}
#if DUPLICATE_EVENT_ARGS // these classes are built from Rexec.cs
namespace nsoftware.IPWorks {
	public class RexecConnectedEventArgs : System.EventArgs {
		public int StatusCode {get {return _StatusCode;} }
		public string Description {get {return _Description;} }
		internal int _StatusCode;
		internal string _Description;
	}
}

namespace nsoftware.IPWorks {
	public class RexecDisconnectedEventArgs : System.EventArgs {
		public int StatusCode {get {return _StatusCode;} }
		public string Description {get {return _Description;} }
		internal int _StatusCode;
		internal string _Description;
	}
}

namespace nsoftware.IPWorks {
	public class RexecErrorEventArgs : System.EventArgs {
		public int ErrorCode {get {return _ErrorCode;} }
		public string Description {get {return _Description;} }
		internal int _ErrorCode;
		internal string _Description;
	}
}

namespace nsoftware.IPWorks {
	/// <summary>
	/// Text decodes TextB again on every read, so a handler that needs the string more than once
	/// should keep the result.
	/// </summary>
	public class RexecStderrEventArgs : System.EventArgs {
		public byte[] TextB {get {return _TextB;} }
		public string Text {get { return nsoftware.core.Interop.TextCodec.DecodeText(TextB); } }
		public bool EOL {get {return _EOL;} }
		internal byte[] _TextB;
		internal bool _EOL;
	}
}

namespace nsoftware.IPWorks {
	/// <summary>
	/// Text decodes TextB again on every read, so a handler that needs the string more than once
	/// should keep the result.
	/// </summary>
	public class RexecStdoutEventArgs : System.EventArgs {
		public byte[] TextB {get {return _TextB;} }
		public string Text {get { return nsoftware.core.Interop.TextCodec.DecodeText(TextB); } }
		public bool EOL {get {return _EOL;} }
		internal byte[] _TextB;
		internal bool _EOL;
	}
}
#endif
