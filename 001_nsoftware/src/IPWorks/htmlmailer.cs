/*
 * Wraps a mail engine object in a component that sends HTML mail, with properties for recipients,
 * subject, body text and HTML, inline images, the mail server and an optional firewall. Nearly all
 * property accessors and methods forward to the single engine instance `obj`. Strings are
 * converted with StringValue.FromText on the way in and ToNativeString on the way out, and most
 * calls turn a CoreException into an IPWorksException. The engine reports back through the
 * ClientContext Fire methods, which fill event-argument objects and invoke whichever handlers are
 * subscribed. The constructor must build `obj` before anything else, because the indexers,
 * ParseHTML and every later call depend on it.
 */
using System;
using nsoftware.core;
using nsoftware.core.Interop;
namespace nsoftware.IPWorks {
/// <summary>The class used to send HTML mail (MIME messages).</summary>
public sealed partial class Htmlmailer : System.ComponentModel.Component
,nsoftware.core.ClientContext
{
	/// <summary>
	/// The one engine instance shared by every property, both indexers and Dispose. It is given
	/// `this` as its context, which is how the ClientContext Fire methods below get called.
	/// </summary>
	internal HtmlMailMessage obj;
	/// <summary>Fires when the transfer ends.</summary>
	public delegate void OnEndTransferHandler(object sender,HtmlmailerEndTransferEventArgs e);
	/// <summary>
	/// Backing delegate for OnEndTransfer, and likewise for each handler field below. It stays null
	/// until the first subscription, so the Fire methods test for null before building any event
	/// arguments.
	/// </summary>
	private OnEndTransferHandler endTransferHandler;
	/// <summary>Fired when information is available about errors during data delivery.</summary>
	public delegate void OnErrorHandler(object sender,HtmlmailerErrorEventArgs e);
	private OnErrorHandler errorHandler;
	/// <summary>Fired every time a PI line is sent or received.</summary>
	public delegate void OnPITrailHandler(object sender,HtmlmailerPITrailEventArgs e);
	private OnPITrailHandler piTrailHandler;
	/// <summary>Fires when the transfer starts.</summary>
	public delegate void OnStartTransferHandler(object sender,HtmlmailerStartTransferEventArgs e);
	private OnStartTransferHandler startTransferHandler;
	/// <summary>Fires several times while sending data.</summary>
	public delegate void OnTransferHandler(object sender,HtmlmailerTransferEventArgs e);
	private OnTransferHandler transferHandler;
	/// <summary>Creates an instance of Htmlmailer.</summary>
	public Htmlmailer(string runtimeLicense) {
		// This must run first. The two indexers capture this reference, and the ParseHTML setter
		// forwards to it, so moving it later would leave them with a null engine.
		obj = new HtmlMailMessage(this, new object());
		_ImageIds = new ImageIdsIndexer(obj);
		_Images = new ImagesIndexer(obj);
		// Set through the property rather than left alone, so the engine's state matches
		// DefaultValueAttribute(true) declared on ParseHTML.
		ParseHTML = true;
		// The license check runs under a static lock, so instances created on different threads
		// validate one at a time.
		lock (licenseManagerLock) {
			nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
		}
	}

	/// <summary>
	/// Delegates to the main constructor with a null license string, so both constructors share the
	/// same setup.
	/// </summary>
	public Htmlmailer() : this((string)null) {}

	/// <summary>
	/// `obj` is disposed for either value of `disposing`, and before the base Component cleanup
	/// runs.
	/// </summary>
	protected override void Dispose(bool disposing) {
		obj.Dispose();
		base.Dispose(disposing);
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.About']/*" />
	public string About {
		// The getter always returns an empty string and the setter discards its value, so this
		// property holds no state.
		get {
			return "";
		}
		set {
		}
	}
	/// <summary>Fires when the transfer ends.</summary>
	public event OnEndTransferHandler OnEndTransfer
	{
		// Synchronized makes each add and remove lock the instance. `+=` on a delegate field is a
		// read-combine-write, so two threads subscribing at once could otherwise lose one handler.
		// The same pattern guards every event below.
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		add {
			
			endTransferHandler += value;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		remove {
			endTransferHandler -= value;
		}
	}
	/// <summary>Fired when information is available about errors during data delivery.</summary>
	public event OnErrorHandler OnError
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		add {
			
			errorHandler += value;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		remove {
			errorHandler -= value;
		}
	}
	/// <summary>Fired every time a PI line is sent or received.</summary>
	public event OnPITrailHandler OnPITrail
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		add {
			
			piTrailHandler += value;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		remove {
			piTrailHandler -= value;
		}
	}
	/// <summary>Fires when the transfer starts.</summary>
	public event OnStartTransferHandler OnStartTransfer
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		add {
			
			startTransferHandler += value;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		remove {
			startTransferHandler -= value;
		}
	}
	/// <summary>Fires several times while sending data.</summary>
	public event OnTransferHandler OnTransfer
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		add {
			
			transferHandler += value;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		remove {
			transferHandler -= value;
		}
	}
	/// <summary>
	/// Called by the engine when sending ends. No argument object is allocated when nothing is
	/// subscribed, and an exception thrown by a handler propagates back into the engine call that
	/// raised it.
	/// </summary>
	void ClientContext.FireDataEnd() {
		if (this.endTransferHandler != null) {
			HtmlmailerEndTransferEventArgs e = new HtmlmailerEndTransferEventArgs();
			endTransferHandler(this, e);
		}
	}

	/// <summary>
	/// Copies the numeric code unchanged and converts the engine's StringValue description into a
	/// .NET string before the handlers see it.
	/// </summary>
	void ClientContext.FireError(int errorCode, StringValue description) {
		if (this.errorHandler != null) {
			HtmlmailerErrorEventArgs e = new HtmlmailerErrorEventArgs();
			e._ErrorCode = errorCode;
			e._Description = StringValue.ToNativeString(description);
			errorHandler(this, e);
		}
	}

	/// <summary>
	/// The engine's progress callback is surfaced as the OnPITrail event, carrying the direction
	/// value and the protocol line as text.
	/// </summary>
	void ClientContext.FireProgress(int direction, StringValue message) {
		if (this.piTrailHandler != null) {
			HtmlmailerPITrailEventArgs e = new HtmlmailerPITrailEventArgs();
			e._Direction = direction;
			e._Message = StringValue.ToNativeString(message);
			piTrailHandler(this, e);
		}
	}

	/// <summary>
	/// Raises OnStartTransfer with an empty argument object, and only when a handler exists.
	/// </summary>
	void ClientContext.FireDataStart() {
		if (this.startTransferHandler != null) {
			HtmlmailerStartTransferEventArgs e = new HtmlmailerStartTransferEventArgs();
			startTransferHandler(this, e);
		}
	}

	/// <summary>
	/// Each packet callback raises OnTransfer once, passing only the byte count the engine
	/// supplied.
	/// </summary>
	void ClientContext.FirePacket(int bytesTransferred) {
		if (this.transferHandler != null) {
			HtmlmailerTransferEventArgs e = new HtmlmailerTransferEventArgs();
			e._BytesTransferred = bytesTransferred;
			transferHandler(this, e);
		}
	}

	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.CharsetMode']/*" />
	public int CharsetMode {
		// Unlike most setters in this class, this one passes the value straight through and does
		// not convert a CoreException into an IPWorksException.
		get {
			return obj.GetCharsetMode();
		}
		set {
			obj.SetCharsetMode(value);
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.Action']/*" />
	[System.ComponentModel.DefaultValueAttribute(0)]
	public HtmlmailerActions Action {
		get {
			// Reads the engine's current state as the Action value, while the setter executes the
			// command whose number is the enum's integer value. Reading Action back therefore
			// reports state, not the last command written.
			return (HtmlmailerActions)obj.CurrentState();
		}
		set {
			// The try/catch wrapping used throughout means callers catch a single IPWorksException
			// type, built from the original CoreException.
			try {
				obj.ExecuteCommand((int)value);
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.BCc']/*" />
	[System.ComponentModel.DefaultValueAttribute("")]
	public string BCc {
		get {
			// BCc, Cc and SendTo each map to a separate address list on the engine, and each is
			// stored and returned as one string.
			return StringValue.ToNativeString(obj.BccAddresses());
		}
		set {
			try {
				obj.BccAddresses(nsoftware.core.Interop.StringValue.FromText(value));
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.Cc']/*" />
	[System.ComponentModel.DefaultValueAttribute("")]
	public string Cc {
		get {
			return StringValue.ToNativeString(obj.CcAddresses());
		}
		set {
			try {
				obj.CcAddresses(nsoftware.core.Interop.StringValue.FromText(value));
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.Date']/*" />
	[System.ComponentModel.DefaultValueAttribute("")]
	public string Date {
		get {
			// Date reads and writes the engine's DateValue, which is separate from what
			// MessageDate uses (the engine's Date). Setting one does not change the other.
			return StringValue.ToNativeString(obj.DateValue());
		}
		set {
			try {
				obj.DateValue(nsoftware.core.Interop.StringValue.FromText(value));
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.FirewallData']/*" />
	public byte[] FirewallDataB {
		// Returns the raw bytes. The FirewallData property below decodes these same bytes as text
		// with TextCodec, so both properties view one stored value.
		get {
			return obj.GetFirewallData();
		}
		set {
			// The setter casts `obj` to SocksClient, so the engine type must derive from it, or
			// this throws InvalidCastException, which the catch does not handle.
			try {
				((SocksClient)obj).SetFirewallData(value);
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.FirewallData']/*" />
	public string FirewallData {
		// The getter does not catch CoreException, so only the setter's errors are wrapped.
		get {
			return TextCodec.DecodeText(obj.GetFirewallData());
		}
		set {
			try {
				((SocksClient)obj).SetFirewallData(nsoftware.core.Interop.TextCodec.EncodeText(value));
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.SetFirewallData']/*" />
	public void SetFirewallData(byte[] value, int offset, int length) {
		// The array, offset and length reach the engine unchanged, and any range checking is left
		// to SetFirewallDataRange.
		try {
			obj.SetFirewallDataRange(value, offset, length);
		}
		catch (nsoftware.core.CoreException ex) {
			throw new IPWorksException(ex);
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.FirewallHost']/*" />
	[System.ComponentModel.DefaultValueAttribute("")]
	public string FirewallHost {
		get {
			return StringValue.ToNativeString(obj.GetFirewallHost());
		}
		set {
			try {
				obj.SetFirewallHost(nsoftware.core.Interop.StringValue.FromText(value));
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.FirewallPassword']/*" />
	[System.ComponentModel.DefaultValueAttribute("")]
	public string FirewallPassword {
		get {
			return StringValue.ToNativeString(obj.GetFirewallPassword());
		}
		set {
			try {
				obj.SetFirewallPassword(nsoftware.core.Interop.StringValue.FromText(value));
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.FirewallPort']/*" />
	[System.ComponentModel.DefaultValueAttribute(0)]
	public int FirewallPort {
		get {
			return obj.GetFirewallPort();
		}
		set {
			try {
				obj.SetFirewallPort(value);
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.FirewallType']/*" />
	[System.ComponentModel.DefaultValueAttribute(0)]
	public HtmlmailerFirewallTypes FirewallType {
		get {
			return (HtmlmailerFirewallTypes)obj.GetFirewallType();
		}
		set {
			try {
				obj.SetFirewallType((int)value);
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.FirewallUser']/*" />
	[System.ComponentModel.DefaultValueAttribute("")]
	public string FirewallUser {
		get {
			return StringValue.ToNativeString(obj.GetFirewallUser());
		}
		set {
			try {
				obj.SetFirewallUser(nsoftware.core.Interop.StringValue.FromText(value));
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.From']/*" />
	[System.ComponentModel.DefaultValueAttribute("")]
	public string From {
		get {
			return StringValue.ToNativeString(obj.From());
		}
		set {
			try {
				obj.From(nsoftware.core.Interop.StringValue.FromText(value));
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.ImageCount']/*" />
	[System.ComponentModel.DefaultValueAttribute(0)]
	public int ImageCount {
		// The image count is held by the engine and read back directly, so it always reflects the
		// engine's value rather than a copy kept here.
		get {
			return obj.GetImageCount();
		}
		set {
			try {
				obj.SetImageCount(value);
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.ImageIds']/*" />
	public class ImageIdsIndexer {
		/// <summary>
		/// Each indexer keeps the same engine reference as its outer class and stores no data
		/// itself, so every element read or write goes straight to the engine.
		/// </summary>
		private HtmlMailMessage obj;
		internal ImageIdsIndexer(HtmlMailMessage obj) { this.obj = obj; }
		public string this[int index] {
			get {
				try {
					// The index is passed to the engine untouched, and an invalid index surfaces
					// as whatever CoreException the engine raises, rewrapped.
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetContentId(index));
				}
				catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
			set {
				try {
					obj.SetContentId(index, nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}
}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.ImageIds']/*" />
	private ImageIdsIndexer _ImageIds;
	/// <summary>
	/// The indexer can be replaced through this public setter, but its constructor is internal.
	/// Assigning null makes any later `ImageIds[i]` throw NullReferenceException. The Images
	/// property below behaves the same way.
	/// </summary>
	public ImageIdsIndexer ImageIds { 
		get {
			return this._ImageIds;
		}
		set {
			this._ImageIds = value;
		}
	}

	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.Images']/*" />
	public class ImagesIndexer {
		private HtmlMailMessage obj;
		internal ImagesIndexer(HtmlMailMessage obj) { this.obj = obj; }
		public string this[int index] {
			get {
				try {
					// Reads the image entry at this position as text, converting from the engine's
					// StringValue.
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetImage(index));
				}
				catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
			set {
				try {
					obj.SetImage(index, nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}
}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.Images']/*" />
	private ImagesIndexer _Images;
	public ImagesIndexer Images { 
		get {
			return this._Images;
		}
		set {
			this._Images = value;
		}
	}

	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.LastReply']/*" />
	[System.ComponentModel.DefaultValueAttribute("")]
	public string LastReply {
		get {
			// Read-only view of the data the engine last received from the server. It has no
			// try/catch, so engine errors are not rewrapped.
			return StringValue.ToNativeString(obj.GetReceivedData());
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.LocalHost']/*" />
	[System.ComponentModel.DefaultValueAttribute("")]
	public string LocalHost {
		get {
			return StringValue.ToNativeString(obj.GetLocalHost());
		}
		set {
			try {
				obj.SetLocalHost(nsoftware.core.Interop.StringValue.FromText(value));
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.MailPort']/*" />
	[System.ComponentModel.DefaultValueAttribute(25)]
	public int MailPort {
		get {
			// The getter and setter call differently named engine methods, GetMailPort and
			// SetPort, for the same property, with 25 as the declared default.
			return obj.GetMailPort();
		}
		set {
			try {
				obj.SetPort(value);
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.MailServer']/*" />
	[System.ComponentModel.DefaultValueAttribute("")]
	public string MailServer {
		get {
			return StringValue.ToNativeString(obj.GetMailServer());
		}
		set {
			try {
				obj.SetMailServer(nsoftware.core.Interop.StringValue.FromText(value));
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.MaxHeaderLength']/*" />
	[System.ComponentModel.DefaultValueAttribute(72)]
	public int MaxHeaderLength {
		get {
			// The header length limit is stored as the engine's LineLength, with 72 as the
			// declared default.
			return obj.LineLength();
		}
		set {
			try {
				obj.LineLength(value);
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.MessageDate']/*" />
	[System.ComponentModel.DefaultValueAttribute("")]
	public string MessageDate {
		get {
			// Maps to the engine's Date, which is distinct from the Date property above, backed by
			// DateValue.
			return StringValue.ToNativeString(obj.Date());
		}
		set {
			try {
				obj.Date(nsoftware.core.Interop.StringValue.FromText(value));
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.MessageHTML']/*" />
	[System.ComponentModel.DefaultValueAttribute("")]
	public string MessageHTML {
		get {
			return StringValue.ToNativeString(obj.GetHtml());
		}
		set {
			try {
				obj.SetHtml(nsoftware.core.Interop.StringValue.FromText(value));
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.MessageText']/*" />
	[System.ComponentModel.DefaultValueAttribute("")]
	public string MessageText {
		get {
			// The getter reads BodyText, while the setter writes through SetText.
			return StringValue.ToNativeString(obj.BodyText());
		}
		set {
			try {
				obj.SetText(nsoftware.core.Interop.StringValue.FromText(value));
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.OtherHeaders']/*" />
	[System.ComponentModel.DefaultValueAttribute("")]
	public string OtherHeaders {
		get {
			// Extra headers are kept as a single string, passed through to the engine unchanged.
			return StringValue.ToNativeString(obj.CustomHeaders());
		}
		set {
			try {
				obj.CustomHeaders(nsoftware.core.Interop.StringValue.FromText(value));
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.ParseHTML']/*" />
	[System.ComponentModel.DefaultValueAttribute(true)]
	public bool ParseHTML {
		get {
			// Reads the flag the constructor set to true, unless it has since been changed.
			return obj.GetParseHtml();
		}
		set {
			try {
				obj.SetParseHtml(value);
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.ReplyTo']/*" />
	[System.ComponentModel.DefaultValueAttribute("")]
	public string ReplyTo {
		get {
			return StringValue.ToNativeString(obj.ReplyTo());
		}
		set {
			try {
				obj.ReplyTo(nsoftware.core.Interop.StringValue.FromText(value));
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.SendTo']/*" />
	[System.ComponentModel.DefaultValueAttribute("")]
	public string SendTo {
		get {
			return StringValue.ToNativeString(obj.ToAddresses());
		}
		set {
			try {
				obj.ToAddresses(nsoftware.core.Interop.StringValue.FromText(value));
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.SocketHandle']/*" />
	[System.ComponentModel.DefaultValueAttribute(null)]
	public object SocketHandle {
		get {
			// Exposes the engine's socket handle as an untyped object and offers no setter.
			return obj.GetSocketHandle();
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.Subject']/*" />
	[System.ComponentModel.DefaultValueAttribute("")]
	public string Subject {
		get {
			return StringValue.ToNativeString(obj.Subject());
		}
		set {
			try {
				obj.Subject(nsoftware.core.Interop.StringValue.FromText(value));
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.Timeout']/*" />
	[System.ComponentModel.DefaultValueAttribute(0)]
	public int Timeout {
		get {
			return obj.GetTimeout();
		}
		set {
			try {
				obj.SetTimeout(value);
			}
			catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.DoEvents']/*" />
	public void DoEvents() {
		try {
			// Forwards to the engine, which may deliver pending callbacks through the Fire methods
			// during this call.
			obj.DoEvents();
		}
		catch (nsoftware.core.CoreException ex) {
			throw new IPWorksException(ex);
		}
	}

	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.Interrupt']/*" />
	public void Interrupt() {
		try {
			// Forwards to the engine. Any failure reaches the caller as an IPWorksException.
			obj.Interrupt();
		}
		catch (nsoftware.core.CoreException ex) {
			throw new IPWorksException(ex);
		}
	}

	/// <include file="IPWorksCF.xml" path="docs/doc[@for='Htmlmailer.Send']/*" />
	public void Send() {
		try {
			// Forwards to the engine's SendMail, which uses the addresses, content, server and
			// firewall settings set earlier. Engine callbacks raise this component's events while
			// it runs.
			obj.SendMail();
		}
		catch (nsoftware.core.CoreException ex) {
			throw new IPWorksException(ex);
		}
	}

	/// <summary>
	/// A single static lock shared by every instance, used only around license validation.
	/// </summary>
	static private readonly object licenseManagerLock;
	/// <summary>
	/// Initializes the lock before any constructor runs, so the instance constructor's `lock`
	/// statement never sees null.
	/// </summary>
	static Htmlmailer()
	{
		licenseManagerLock = new object();
	}
}
}
