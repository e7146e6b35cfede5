/*
 * Wraps one DatagramSocket held in obj and exposes it as a component. Property accessors and
 * public methods forward to obj, and obj is given this instance, which implements
 * DatagramCallbacks; those callback methods turn raw values into event-args objects and raise
 * OnDataIn, OnError or OnReadyToSend. Every setter except those of CharsetMode and About, and
 * every public method, rethrows CoreException as IPWorksException; getters let it through
 * unchanged. The socket is built in the constructor before the license text is checked, and it is
 * released in Dispose.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Security;
using System.Security.Permissions;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
public sealed partial class Icmpport : Component, DatagramCallbacks {
	/// <summary>
	/// Every property and method works through this socket, so members assume the constructor has
	/// set it; it receives this instance as its first argument.
	/// </summary>
	internal nsoftware.core.DatagramSocket obj = null;

	/// <summary>
	/// The socket is created first. The license text, which is null when the parameterless
	/// constructor is used, is then passed to ValidateLicenseText inside a static lock, so
	/// concurrent constructions validate one at a time.
	/// </summary>
	public Icmpport(string runtimeLicense) {
		obj = new nsoftware.core.DatagramSocket(this, new object());
		lock (licenseManagerLock) {
			nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
		}
	}

	/// <summary>
	/// Chains to the main constructor with a null license text.
	/// </summary>
	public Icmpport() : this(null) {

	}

	public delegate void OnDataInHandler(object sender, IcmpportDataInEventArgs e);
	public delegate void OnErrorHandler(object sender, IcmpportErrorEventArgs e);
	public delegate void OnReadyToSendHandler(object sender, IcmpportReadyToSendEventArgs e);

	/// <summary>
	/// Backing delegates for the three events; each stays null until a handler is added, and the
	/// callbacks test for that before building event args.
	/// </summary>
	private OnDataInHandler onDataInHandler; 
	private OnErrorHandler onErrorHandler; 
	private OnReadyToSendHandler onReadyToSendHandler; 

  /// <summary>
  /// Disposes the wrapped socket whatever the value of disposing, then lets Component run its own
  /// cleanup.
  /// </summary>
  protected override void Dispose(bool disposing)
  {
    obj.Dispose();
    base.Dispose(disposing);
  }

  /// <summary>
  /// Static, so the lock is shared by every instance and license checks across all constructions
  /// are serialized.
  /// </summary>
  private static readonly object licenseManagerLock = new object();



		/// <summary>
		/// Reading gives an empty string, and assigned values are ignored.
		/// </summary>
		public string About {
			get {
				return "";
			}
			
			set {

			}
		}



	/// <summary>
	/// Synchronized accessors lock on this instance, so concurrent add and remove calls on these
	/// events cannot lose a subscription to a race on the delegate field.
	/// </summary>
	public event OnDataInHandler OnDataIn {
        [MethodImplAttribute(MethodImplOptions.Synchronized)]

		add {
			this.onDataInHandler += value;
		}
        [MethodImplAttribute(MethodImplOptions.Synchronized)]
		remove {
			this.onDataInHandler -= value;
		}
	}
	public event OnErrorHandler OnError {
        [MethodImplAttribute(MethodImplOptions.Synchronized)]

		add {
			this.onErrorHandler += value;
		}
        [MethodImplAttribute(MethodImplOptions.Synchronized)]
		remove {
			this.onErrorHandler -= value;
		}
	}
	public event OnReadyToSendHandler OnReadyToSend {
        [MethodImplAttribute(MethodImplOptions.Synchronized)]

		add {
			this.onReadyToSendHandler += value;
		}
        [MethodImplAttribute(MethodImplOptions.Synchronized)]
		remove {
			this.onReadyToSendHandler -= value;
		}
	}

	/// <summary>
	/// Invoked with each received message; the integers are passed on unchanged, the source address
	/// is converted with StringValue.ToNativeString, and the handlers run synchronously on the
	/// thread that made this call.
	/// </summary>
	void DatagramCallbacks.OnDataIn(int messageType, int messageSubType, byte[] messageData, int checksum, StringValue sourceAddress) {
		if (this.onDataInHandler != null ) {
			IcmpportDataInEventArgs e = new IcmpportDataInEventArgs();
			e._MessageType =  messageType;   

			e._MessageSubType =  messageSubType;   

			e._MessageDataB =  messageData;   

			e._Checksum =  checksum;   

			e._SourceAddress =  StringValue.ToNativeString(sourceAddress);   

			this.onDataInHandler(this, e);
		}
	}

	/// <summary>
	/// Same pattern as the OnDataIn callback above: nothing is allocated when no handler is attached.
	/// </summary>
	void DatagramCallbacks.OnError(int errorCode, StringValue description) {
		if (this.onErrorHandler != null ) {
			IcmpportErrorEventArgs e = new IcmpportErrorEventArgs();
			e._ErrorCode =  errorCode;   

			e._Description =  StringValue.ToNativeString(description);   

			this.onErrorHandler(this, e);
		}
	}

	/// <summary>
	/// Raises OnReadyToSend with an args object that carries no data.
	/// </summary>
	void DatagramCallbacks.OnReadyToSend() {
		if (this.onReadyToSendHandler != null )
      {
			IcmpportReadyToSendEventArgs e = new IcmpportReadyToSendEventArgs();
			this.onReadyToSendHandler(this, e);
		} 
	}

		/// <summary>
		/// Unlike the other setters, this one has no try block, so a CoreException from
		/// SetCharsetMode reaches the caller unwrapped.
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
		/// DefaultValue attributes only tell designers and serializers what the default is; they do
		/// not set the value. AcceptData maps to the socket's receive-enabled flag.
		/// </summary>
		[System.ComponentModel.DefaultValueAttribute(true)]
		public bool AcceptData {
		get {  
					return obj.GetReceiveEnabled();
		}
		
		set {   
					try {
						obj.SetReceiveEnabled(value);
					}
					catch(nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
		}
		}
		/// <summary>
		/// Reading asks obj.IsOpen, and assigning calls SetOpen, so opening and closing happen as
		/// side effects of the setter.
		/// </summary>
		[System.ComponentModel.DefaultValueAttribute(false)]
		public bool Active {
		get {  
					return obj.IsOpen();
		}
		
		set {   
					try {
						obj.SetOpen(value);
					}
					catch(nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
		}
		}
		/// <summary>
		/// Assigning sends the bytes at once through SendPacket, and reading always returns a new
		/// empty array rather than the last value sent.
		/// </summary>
		public byte[] DataToSendB {
		get {  
					return new byte[0];
		}
		
		set {   
					try {
						obj.SendPacket(value);
					}
					catch(nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
		}
		}

		/// <summary>
		/// The string is turned into bytes by TextCodec.EncodeText and sent through SendPacket;
		/// reading always yields an empty string.
		/// </summary>
		public string DataToSend {
		get {  
					return "";
		}
		
		set {   
					try {
						obj.SendPacket(TextCodec.EncodeText(value));
					}
					catch(nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
		}
		}


		/// <summary>
		/// Passes the buffer, offset and length to SendRange unchanged, so the caller does not need
		/// to copy out a sub-array first.
		/// </summary>
		public void SetDataToSend(byte[] value, int offset, int length) {
					try {
						obj.SendRange(value, offset, length);
					}
					catch(nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
		}

		[System.ComponentModel.DefaultValueAttribute(false)]
		public bool DontRoute {
		get {  
					return obj.GetDontRoute();
		}
		
		set {   
					try {
						obj.SetDontRoute(value);
					}
					catch(nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
		}
		}
		/// <summary>
		/// Buffer sizes are forwarded as given; if the socket rejects a value with a CoreException,
		/// the caller sees an IPWorksException.
		/// </summary>
		[System.ComponentModel.DefaultValueAttribute(2048)]
		public int InBufferSize {
		get {  
					return obj.GetReceiveBufferSize();
		}
		
		set {   
					try {
						obj.SetReceiveBufferSize(value);
					}
					catch(nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
		}
		}
		[System.ComponentModel.DefaultValueAttribute("")]
		public string LocalHost {
		get {  
					return obj.GetLocalHost();
		}
		
		set {   
					try {
						obj.SetLocalHost(value);
					}
					catch(nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
		}
		}
		/// <summary>
		/// MaxMessageSize maps to the socket's MaxDataLength.
		/// </summary>
		[System.ComponentModel.DefaultValueAttribute(2048)]
		public int MaxMessageSize {
		get {  
					return obj.GetMaxDataLength();
		}
		
		set {   
					try {
						obj.SetMaxDataLength(value);
					}
					catch(nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
		}
		}
		/// <summary>
		/// MessageSubType is stored as the socket's message code and MessageType as its message
		/// type; OnDataIn reports received messages with the same pair of values.
		/// </summary>
		[System.ComponentModel.DefaultValueAttribute(0)]
		public int MessageSubType {
		get {  
					return obj.GetMessageCode();
		}
		
		set {   
					try {
						obj.SetMessageCode(value);
					}
					catch(nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
		}
		}
		[System.ComponentModel.DefaultValueAttribute(0)]
		public int MessageType {
		get {  
					return obj.GetMessageType();
		}
		
		set {   
					try {
						obj.SetMessageType(value);
					}
					catch(nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
		}
		}
		[System.ComponentModel.DefaultValueAttribute(2048)]
		public int OutBufferSize {
		get {  
					return obj.GetSendBufferSize();
		}
		
		set {   
					try {
						obj.SetSendBufferSize(value);
					}
					catch(nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
		}
		}
		/// <summary>
		/// QOSFlags maps to the socket's type-of-service value.
		/// </summary>
		[System.ComponentModel.DefaultValueAttribute(0)]
		public int QOSFlags {
		get {  
					return obj.GetTypeOfService();
		}
		
		set {   
					try {
						obj.SetTypeOfService(value);
					}
					catch(nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
		}
		}
		[System.ComponentModel.DefaultValueAttribute("")]
		public string RemoteHost {
		get {  
					return obj.GetRemoteHost();
		}
		
		set {   
					try {
						obj.SetRemoteHost(value);
					}
					catch(nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
		}
		}
		/// <summary>
		/// Read-only: returns whatever obj.GetSocket yields, and the designer default is null.
		/// </summary>
		[System.ComponentModel.DefaultValueAttribute(null)]
		public object SocketHandle {
		get {  
					return obj.GetSocket();
		}
		
		}
		[System.ComponentModel.DefaultValueAttribute(0)]
		public int TimeToLive {
		get {  
					return obj.GetTimeToLive();
		}
		
		set {   
					try {
						obj.SetTimeToLive(value);
					}
					catch(nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
		}
		}
		/// <summary>
		/// UseConnection maps to the socket's UseConnect setting.
		/// </summary>
		[System.ComponentModel.DefaultValueAttribute(false)]
		public bool UseConnection {
		get {  
					return obj.GetUseConnect();
		}
		
		set {   
					try {
						obj.SetUseConnect(value);
					}
					catch(nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
		}
		}
		public void DoEvents() {
					try {
						obj.DoEvents();
					}
					catch(nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
		}
		/// <summary>
		/// Sends through SendData, which is a different socket call from the SendPacket used by
		/// DataToSend and DataToSendB.
		/// </summary>
		public void Send(byte[] text) {
					try {
						obj.SendData(text);
					}
					catch(nsoftware.core.CoreException ex) {
						throw new IPWorksException(ex);
					}
		}
 }
}
