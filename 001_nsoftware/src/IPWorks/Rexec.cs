using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

using System.Security.Cryptography.X509Certificates;
using nsoftware.core;
using nsoftware.core.Interop;

#pragma warning disable 1591
namespace nsoftware.IPWorks {
/// <summary>
/// Carries the status code and description of a connection event. FireConnected fills the internal
/// fields before any handler runs, so handlers see read-only values.
/// </summary>
public class RexecConnectedEventArgs : System.EventArgs {
  public int StatusCode { 
    get {
      return _StatusCode;
    }
  }
  
  public string Description { 
    get {
      return _Description;
    }
  }
  
	#region Private Members
	internal int _StatusCode;
	internal string _Description;
	#endregion
}

/// <summary>
/// Carries the status code and description of a disconnection. It is filled by FireDisconnected
/// only when at least one handler is attached.
/// </summary>
public class RexecDisconnectedEventArgs : System.EventArgs {
  public int StatusCode { 
    get {
      return _StatusCode;
    }
  }
  
  public string Description { 
    get {
      return _Description;
    }
  }
  
	#region Private Members
	internal int _StatusCode;
	internal string _Description;
	#endregion
}

/// <summary>
/// Carries the code and text of an error raised by the relay. It is built only when OnError has a
/// handler.
/// </summary>
public class RexecErrorEventArgs : System.EventArgs {
  public int ErrorCode { 
    get {
      return _ErrorCode;
    }
  }
  
  public string Description { 
    get {
      return _Description;
    }
  }
  
	#region Private Members
	internal int _ErrorCode;
	internal string _Description;
	#endregion
}

/// <summary>
/// Holds one chunk of Standard Error output. TextB is the byte array handed to the OnStderr callback, and Text
/// is a decoded view of it.
/// </summary>
public class RexecStderrEventArgs : System.EventArgs {
  public byte[] TextB { 
    get {
      return _TextB;
    }
  }
  
  public string Text { 
    get {
      // TextCodec runs again on every read and the result is not kept, so a handler that reads
      // Text in a loop decodes each time.
      return nsoftware.core.Interop.TextCodec.DecodeText(TextB);
    }
  }
  
  public bool EOL { 
    get {
      return _EOL;
    }
  }
  
	#region Private Members
	/// <summary>
	/// These fields are internal, so only this assembly can fill them. Handlers get read-only
	/// access through the properties.
	/// </summary>
	internal byte[] _TextB;
	internal bool _EOL;
	#endregion
}

/// <summary>
/// Holds one chunk of Standard Output data. TextB is the byte array handed to FireStdout, and Text
/// is a decoded view of it.
/// </summary>
public class RexecStdoutEventArgs : System.EventArgs {
  public byte[] TextB { 
    get {
      return _TextB;
    }
  }
  
  public string Text { 
    get {
      // The bytes are decoded on each read with no caching. Reading TextB avoids the decode when
      // the raw bytes are enough.
      return nsoftware.core.Interop.TextCodec.DecodeText(TextB);
    }
  }
  
  public bool EOL { 
    get {
      return _EOL;
    }
  }
  
	#region Private Members
	internal byte[] _TextB;
	internal bool _EOL;
	#endregion
}

/// <summary><para>The component used to execute commands using Rexec.</para></summary>
///   <remarks>
///   <para>The Rexec component is used to execute commands on a remote server using the Rexec protocol. The user will need a valid account and password on the remote server in order to execute a command successfully.</para>
///   <para>The <b>Command</b> is sent to the server using <see cref="nsoftware.IPWorks.Rexec.Execute">Execute</see>. The server's output is received via  the OnStdout and OnStderr events.</para>
///   </remarks>
public sealed partial class Rexec : Component
        , nsoftware.core.IRexecEvents	{
  private static readonly object licenseManagerLock = new object();
  /// <summary>
  /// This starts as null, and every property and method dereferences it without a check, so
  /// construction must assign it before any member is used.
  /// </summary>
  internal nsoftware.core.ClientEventRelay obj = null;

	
   // Default constructor.
   public Rexec() : this(null) {
  }

   public Rexec(string runtimeLicense) {
     obj = new nsoftware.core.ClientEventRelay(this, new object());
     lock (licenseManagerLock) {
       nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
     }
   }

  /// <summary>
  /// The relay is released before the base Component disposal, for both values of disposing. If obj
  /// was never assigned, this throws NullReferenceException.
  /// </summary>
  protected override void Dispose(bool disposing) {
    obj.Dispose();
    base.Dispose(disposing);
  }

  /// <summary>
  /// The getter always returns an empty string, and assignments are discarded.
  /// </summary>
  public string About {
    get {
      return "";
    }
    set {}
  }

	#region Events


  /// <summary>
  /// Synchronized makes add and remove lock on this instance, so concurrent subscriptions on one
  /// component do not lose handlers.
  /// </summary>
  public event Rexec.OnConnectedHandler OnConnected {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add { onConnected += value; }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove { onConnected -= value; }
  }
  private Rexec.OnConnectedHandler onConnected = null;


  public event Rexec.OnDisconnectedHandler OnDisconnected {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add { onDisconnected += value; }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove { onDisconnected -= value; }
  }
  private Rexec.OnDisconnectedHandler onDisconnected = null;


  public event Rexec.OnErrorHandler OnError {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add { onError += value; }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove { onError -= value; }
  }
  private Rexec.OnErrorHandler onError = null;


  public event Rexec.OnStderrHandler OnStderr {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add { onStderr += value; }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove { onStderr -= value; }
  }
  private Rexec.OnStderrHandler onStderr = null;


  public event Rexec.OnStdoutHandler OnStdout {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add { onStdout += value; }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove { onStdout -= value; }
  }
  private Rexec.OnStdoutHandler onStdout = null;

  /// <summary>
  /// The relay calls this. The event args are built only when a handler is attached; with none, the
  /// notification is dropped without effect.
  /// </summary>
  void nsoftware.core.IRexecEvents.OnConnected(int statusCode, nsoftware.core.Interop.StringValue description) {
    if (onConnected != null) {
      RexecConnectedEventArgs e = new RexecConnectedEventArgs();
      e._StatusCode = statusCode;
      // The StringValue is converted once here, so every handler on the chain gets the same native
      // string.
      e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
      onConnected(this, e);
    }
  }

  void nsoftware.core.IRexecEvents.OnDisconnected(int statusCode, nsoftware.core.Interop.StringValue description) {
    if (onDisconnected != null) {
      RexecDisconnectedEventArgs e = new RexecDisconnectedEventArgs();
      e._StatusCode = statusCode;
      e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
      onDisconnected(this, e);
    }
  }

  void nsoftware.core.IRexecEvents.OnError(int errorCode, nsoftware.core.Interop.StringValue description) {
    if (onError != null) {
      RexecErrorEventArgs e = new RexecErrorEventArgs();
      e._ErrorCode = errorCode;
      e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
      onError(this, e);
    }
  }

  /// <summary>
  /// The byte array is stored as given and shared by every handler through the same args object, so
  /// a handler that changes it alters what later handlers see.
  /// </summary>
  void nsoftware.core.IRexecEvents.OnStderr(byte[] text, bool EOL) {
    if (onStderr != null) {
      RexecStderrEventArgs e = new RexecStderrEventArgs();
      e._TextB = text;
      e._EOL = EOL;
      onStderr(this, e);
    }
  }

  /// <summary>
  /// This follows the same rule as the OnStderr callback above: nothing is built when OnStdout has no handler, and
  /// all handlers share one args instance and one array.
  /// </summary>
  void nsoftware.core.IRexecEvents.OnStdout(byte[] text, bool EOL) {
    if (onStdout != null) {
      RexecStdoutEventArgs e = new RexecStdoutEventArgs();
      e._TextB = text;
      e._EOL = EOL;
      onStdout(this, e);
    }
  }

	#endregion

  #region Properties
  /// <summary>
  /// Unlike the other setters, a CoreException from SetCharsetMode is not wrapped and reaches the
  /// caller unchanged.
  /// </summary>
  public int CharsetMode {
    get {
      return obj.GetCharsetMode();
    }
    set {
      obj.SetCharsetMode(value);
    }
  }

  /// <summary><para>Indicates the number of bytes sent in the last data packet.</para></summary>
  ///   <remarks>
  ///   <para>This property is read-only and not available at design time.</para>
  ///   </remarks>
  [DefaultValue(0)]
  public int BytesSent {
    get {
      // This property is read-only, and each access queries GetBytesSent on the relay anew.
      return obj.GetBytesSent();
    }
  }

	
  /// <summary><para>The command to be executed on the remote server.</para></summary>
  ///   <remarks>
  ///   <para>The <b>Command</b> is the console command and arguments being sent to the remote server. For simple commands, this property may be all that is required to set. See the documentation for the server you are connecting to for the proper format of the command.</para>
  ///   </remarks>
  [DefaultValue("")]
  public string Command {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetCommand());
    }
    set {
      try {
        // Assigning a command acts on the relay at once. A CoreException is rethrown as
        // IPWorksException, and the other setters and methods map errors the same way.
        obj.SetCommand(nsoftware.core.Interop.StringValue.FromText(value));
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

  /// <summary>Indicates the current status of the connection.</summary>
  /// <remarks>
  ///   <para> Indicates the current status of the connection.</para>
  ///   </remarks>
  [DefaultValue(false)]
  public bool Connected {
    get {
      // This property is read-only. IsConnected is queried on each access, so the value can change
      // between two reads.
      return obj.IsConnected();
    }
  }

  /// <summary><para>If true, the component will subscribe to data received by the remote server's Standard Error.</para></summary>
  ///   <remarks>
  ///   <para>If set to true (default), the component will be notified of data received on the server's Standard Error by the OnStderr event.</para>
  ///   </remarks>
  [DefaultValue(true)]
  public bool EnableStderr {
    get {
      // This is backed by the relay's auto-port flag. DefaultValue(true) only informs designers
      // and sets nothing itself.
      return obj.GetEnableStderr();
    }
    set {
      try {
        obj.SetEnableStderr(value);
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

	
  /// <summary>
  ///   <para>This specifies the marking for line endings sent from the client.</para>
  /// </summary>
  ///   <remarks>
  ///   <para>Defines the EOL marking sent by the client in notification messages. Can be used to specify how lines are terminated.</para>
  ///   </remarks>
  public byte[] EOLB {
    get {
      // EOLB and EOL share the relay's InitialData storage, so assigning either one replaces the
      // value seen through the other.
      return obj.GetEol();
    }
    set {
      try {
        obj.SetEol(value);
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

	/// <summary><see cref="nsoftware.IPWorks.Rexec.EOLB">EOLB</see> property.</summary>
  public string EOL {
    get {
      // This is the string view of EOLB, with bytes decoded by TextCodec on every read and encoded
      // on every write.
      return nsoftware.core.Interop.TextCodec.DecodeText(obj.GetEol());
    }
    set {
      try {
        obj.SetEol(nsoftware.core.Interop.TextCodec.EncodeText(value));
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

  /// <summary>
  ///   <para>This specifies the marking for line endings sent from the client.</para>
  /// </summary>
  public void SetEOL (byte[] value, int offset, int length) {
    try {
      // Only value[offset .. offset+length) is used. For example, offset 2 and length 2 take bytes
      // 2 and 3 of the array.
      obj.SetEolRange(value, offset, length);
    }
    catch (nsoftware.core.CoreException e) {
      throw new IPWorksException(e);
    }
  }

	/// <summary><para>The EOL line marking sent by the server's Standard Error.</para></summary>
  ///   <remarks>
  ///   <para>Sets the EOL line marking sent by the server's Standard Error. Can be used to specify how lines are terminated.</para>
  ///   </remarks>
  public byte[] ErrEOLB {
    get {
      // ErrEOLB and ErrEOL share the relay's payload storage, so setting one changes what the
      // other returns.
      return obj.GetErrEol();
    }
    // The setter casts obj to DatagramClient but the getter does not. If the cast fails,
    // InvalidCastException is thrown, and it is not wrapped in IPWorksException.
    set {
      try {
        ((nsoftware.core.DatagramClient)obj).SetErrEol(value);
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

	/// <summary><see cref="nsoftware.IPWorks.Rexec.ErrEOLB">ErrEOLB</see> property.</summary>
  public string ErrEOL {
    get {
      return nsoftware.core.Interop.TextCodec.DecodeText(obj.GetErrEol());
    }
    set {
      try {
        ((nsoftware.core.DatagramClient)obj).SetErrEol(nsoftware.core.Interop.TextCodec.EncodeText(value));
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

  /// <summary>
  ///   <para>This specifies the marking for line endings sent from the server's Standard Error.</para>
  ///   <para>Sets the EOL line marking sent by the server's Standard Error. Can be used to specify how lines are terminated.</para>
  /// </summary>
  public void SetErrEOL (byte[] value, int offset, int length) {
    try {
      // Only value[offset .. offset+length) is stored. For example, offset 0 and length 1 keep
      // just the first byte.
      obj.SetErrEolRange(value, offset, length);
    }
    catch (nsoftware.core.CoreException e) {
      throw new IPWorksException(e);
    }
  }



  /// <summary><para>The error message from the last error which occurred.</para></summary>
  ///   <remarks>
  ///   <para>If the last method called on the component resulted in an error, this property will be set to a string containing the error message from that error.</para>
  ///   </remarks>
  [DefaultValue("")]
  public string ErrorMessage {
    get {
      // This property is read-only and reflects the relay's reply at the moment of reading.
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetErrorMessage());
    }
  }
	

	/// <summary><para>Specifies optional data to be passed to the proxy server.</para></summary>
  ///   <remarks>
  ///   <para>The meaning of this parameter varies depending on what value is assigned to FirewallType. See the documentation for this property on the appropriate component for more information.</para>
  ///   </remarks>
  public byte[] FirewallDataB {
    get {
      // FirewallDataB, FirewallData and SetFirewallData all write the same ExtraHeaders storage,
      // and the last write wins.
      return obj.GetFirewallData();
    }
    set {
      try {
        obj.SetFirewallData(value);
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

	/// <summary><see cref="nsoftware.IPWorks.Rexec.FirewallDataB">FirewallDataB</see> property.</summary>
  public string FirewallData {
    get {
      return nsoftware.core.Interop.TextCodec.DecodeText(obj.GetFirewallData());
    }
    set {
      try {
        obj.SetFirewallData(nsoftware.core.Interop.TextCodec.EncodeText(value));
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

	/// <summary>Specifies optional data to be passed to the proxy server.</summary>
  public void SetFirewallData (byte[] value, int offset, int length) {
    try {
      // Only value[offset .. offset+length) is passed as proxy data. For example, offset 4 and
      // length 3 pass bytes 4, 5 and 6.
      obj.SetFirewallDataRange(value, offset, length);
    }
    catch (nsoftware.core.CoreException e) {
      throw new IPWorksException(e);
    }
  }



  /// <summary><para>The IP address of the firewall (proxy).</para></summary>
  ///   <remarks>
  ///   <para>Specifies the Internet address (IP) of the host firewall where a connection will be established prior making a connection to the remote server.</para>
  ///   <para>If a firewall is not used, this property should be left at its default value (empty string).</para>
  ///   </remarks>
  [DefaultValue("")]
  public string FirewallHost {
    get {
      // The string is converted through StringValue in both directions, and an empty string is
      // stored as given.
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallHost());
    }
    set {
      try {
        obj.SetFirewallHost(nsoftware.core.Interop.StringValue.FromText(value));
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

  /// <summary><para>A password if authentication is to be used when connecting through the firewall.</para></summary>
  ///   <remarks>
  ///   <para>If a FirewallUser is non-empty, this password will be automatically sent to the firewall component upon connection.</para>
  ///   <para>Specifies a password if authentication is to be used when connecting through the firewall.</para>
  ///   </remarks>
  [DefaultValue("")]
  public string FirewallPassword {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallPassword());
    }
    set {
      try {
        // The password is kept on the relay and the getter returns it as plain text.
        obj.SetFirewallPassword(nsoftware.core.Interop.StringValue.FromText(value));
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

  /// <summary><para>The TCP port for the FirewallHost; the default value is 0.</para></summary>
  ///   <remarks>
  ///   <para>If a firewall is not being used, this property should be left at its default value.</para>
  ///   <para>Specifies the TCP port for the Firewall; the default value is 0.</para>
  ///   </remarks>
  [DefaultValue(0)]
  public int FirewallPort {
    get {
      // The value goes to SetFirewallPort unchecked here, so any range error can only come from the
      // relay.
      return obj.GetFirewallPort();
    }
    set {
      try {
        obj.SetFirewallPort(value);
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

	
  /// <summary><para>Determines the type of firewall to connect through.</para></summary>
  ///   <remarks>
  ///   <para>This property determines what type of firewall (proxy) is to be used when making the connection, and what value the FirewallPort property should contain.</para>
  ///   <para>The following are the possible values:</para>
  ///   <para>ftNone 0 (default) No firewall</para>
  ///   <para>ftTunnel 1 Connect through tunnel</para>
  ///   <para>ftSocks4 2 Connect through SOCKS version 4 proxy</para>
  ///   <para>ftSocks4a 3 Connect through SOCKS version 4a proxy</para>
  ///   <para>ftSocks5 4 Connect through SOCKS version 5 proxy</para>
  ///   </remarks>
  [DefaultValue(0)]
  public RexecFirewallTypes FirewallType {
    get {
      // The int from GetFirewallType is cast without a range check. A value outside
      // RexecFirewallTypes comes back as an undeclared enum value rather than an error.
      return (RexecFirewallTypes) obj.GetFirewallType();
    }
    set {
      try {
        // Any int-backed value, declared in the enum or not, is passed on as its number.
        obj.SetFirewallType((int) value);
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

  /// <summary><para>A user name if authentication is to be used when connecting through a firewall.</para></summary>
  ///   <remarks>
  ///   <para>If FirewallUser is non-empty, the FirewallPassword will be automatically sent to the firewall upon connection.</para>
  ///   <para>When connecting through a SOCKS firewall this value may not exceed 128 bytes</para>
  ///   </remarks>
  [DefaultValue("")]
  public string FirewallUser {
    get {
      // The setter does no length check here, so the documented 128-byte SOCKS limit is enforced
      // only by the relay, if at all.
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallUser());
    }
    set {
      try {
        obj.SetFirewallUser(nsoftware.core.Interop.StringValue.FromText(value));
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

	
  /// <summary><para>Specifies the address of the local host interface to bind to.</para></summary>
  ///   <remarks>
  ///   <para>If empty, the default local interface will be used. Default is an empty string.</para>
  ///   <para>While unusual, a single machine might have multiple connections to the Internet, each associated with a unique IP address. Setting this property specifies the interface to use so the user may select between multiple interfaces. Any outgoing connection made by the component will be made through the specified interface.</para>
  ///   </remarks>
  [DefaultValue("")]
  public string LocalHost {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetLocalHost());
    }
    set {
      try {
        obj.SetLocalHost(nsoftware.core.Interop.StringValue.FromText(value));
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

	/// <summary><para>The local port used to initiate the connection.</para></summary>
  ///   <remarks>
  ///   <para>Specifies the port for the local host interface to bind to. If 0 (the default) a random local port will be selected by the operating system. If a connection is already established this property will reflect the current local port.</para>
  ///   </remarks>
  [DefaultValue(0)]
  public int LocalPort {
    get {
      return obj.GetLocalPort();
    }
    set {
      try {
        obj.SetLocalPort(value);
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

	/// <summary><para>This specifies the maximum length of lines that may be received by the server.</para></summary>
  ///   <remarks>
  ///   <para>Defines the maximum length a data line sent by the server may be. If a line of this length is sent without an EOL, the line will be automatically terminated.</para>
  ///   <para>Specifies the maximum length of lines that may be received by the server.</para>
  ///   </remarks>
  [DefaultValue(2048)]
  public int MaxLineLength {
    get {
      // This is backed by the relay's buffer size. The 2048 in DefaultValue only informs
      // designers.
      return obj.GetMaxLineLength();
    }
    set {
      try {
        obj.SetMaxLineLength(value);
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

	
  /// <summary><para>The domain or ip on the remote server.</para></summary>
  ///   <remarks>
  ///   <para>Used to specify the host name or IP address of the server to connect to.</para>
  ///   </remarks>
  [DefaultValue("")]
  public string RemoteHost {
    get {
      // The host is passed through StringValue unchanged, with no name resolution or validation
      // here.
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetDestinationHost());
    }
    set {
      try {
        obj.SetDestinationHost(nsoftware.core.Interop.StringValue.FromText(value));
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

  /// <summary><para>The password to use when logging onto the remote server.</para></summary>
  ///   <remarks>
  ///   <para>This property should be set to a valid password on the remote machine. The <b>RemoteUser</b> and <b>RemotePassword</b> will be required to log into the remote machine before executing the command.</para>
  ///   </remarks>
  [DefaultValue("")]
  public string RemotePassword {
    get {
      // The password is kept in the relay's data line and returned as plain text by the getter.
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetRemotePassword());
    }
    set {
      try {
        obj.SetRemotePassword(nsoftware.core.Interop.StringValue.FromText(value));
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

  /// <summary><para>The port on the remote server.</para></summary>
  ///   <remarks>
  ///   <para>This property should contain the port number on the remote server to connect to. The default value is 512, which is the Internet standard port for the Rexec service.</para>
  ///   </remarks>
  [DefaultValue(512)]
  public int RemotePort {
    get {
      // The 512 in DefaultValue is only a designer hint; the actual value is whatever the relay
      // returns.
      return obj.GetDestinationPort();
    }
    set {
      try {
        obj.SetDestinationPort(value);
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

  /// <summary><para>The user account to use when logging into the remote server.</para></summary>
  ///   <remarks>
  ///   <para><b>RemoteUser</b> should be set to a valid user account on the remote server. The user and password will be required to log into the remote machine to execute the command.</para>
  ///   </remarks>
  [DefaultValue("")]
  public string RemoteUser {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetRemoteUser());
    }
    set {
      try {
        obj.SetRemoteUser(nsoftware.core.Interop.StringValue.FromText(value));
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

  /// <summary>
  /// Each read calls obj.GetSocketHandle() anew. DefaultValue(null) only informs designers.
  /// </summary>
  [DefaultValue(null)]
  public object SocketHandle {
    get {
      return obj.GetSocketHandle();
    }
  }

  /// <summary><para>The TCP port in the local host where the Standard Error will be sent.</para></summary>
  ///   <remarks>
  ///   <para>This property must be set to a valid TCP port (i.e. between 0 and 65,535) to receive data sent by the server to the Standard Error pipe. This property must be set prior to issuing <see cref="nsoftware.IPWorks.Rexec.Execute">Execute</see>. When the command has been accepted, the server will respond by sending (on the Standard Error) an empty string to this port number.</para>
  ///   </remarks>
  [DefaultValue(0)]
  public int StderrPort {
    // The documented range is 0 to 65,535, and nothing here checks it. The port must be set before
    // Execute for Standard Error data to be received.
    get {
      return obj.GetStderrPort();
    }
    set {
      try {
        obj.SetStderrPort(value);
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

  /// <summary><para>The data to be sent to the server using the Standard Input.</para></summary>
  public byte[] StdinB {
    // Reading always returns a new empty array, never the data last assigned.
    get {
      return new byte[0];
    }
    // Each assignment is a separate SendStdin call through a DatagramClient cast, so assigning
    // the same array twice sends it twice. A failed cast is not wrapped in IPWorksException.
    set {
      try {
        ((nsoftware.core.DatagramClient)obj).SendStdin(value);
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

	/// <summary><see cref="nsoftware.IPWorks.Rexec.StdinB">StdinB</see> property.</summary>
  public string Stdin {
    get {
      // The getter always returns an empty string; the setter encodes with TextCodec and sends at
      // once.
      return "";
    }
    set {
      try {
        ((nsoftware.core.DatagramClient)obj).SendStdin(nsoftware.core.Interop.TextCodec.EncodeText(value));
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }

	/// <summary>Defines the data to be sent to the server using the Standard Input.</summary>
  public void SetStdin (byte[] value, int offset, int length) {
    try {
      // Only value[offset .. offset+length) is sent. For example, offset 10 and length 5 send
      // bytes 10 to 14.
      obj.SendStdinRange(value, offset, length);
    }
    catch (nsoftware.core.CoreException e) {
      throw new IPWorksException(e);
    }
  }
 
	/// <summary><para>A timeout for the component.</para></summary>
  ///   <remarks>
  ///   <para>This property includes a timeout for the component. If the timeout expires and the operation has not yet completed, the component fails with an error. The error can also be trapped in the OnError event. There are three possible values:</para>
  ///   <para>-1 This setting implies no timeout; operations will not time out.</para>
  ///   <para>0 (default) This setting indicates that all operations are to be completed (or time out) based on the individual period associated with the type of action being performed.</para>
  ///   <para>Greater than 0 This value indicates a timeout period (in seconds). All actions that do not complete before this period elapses fail with a timeout error.</para>
  ///   </remarks>
  [DefaultValue(0)]
  public int Timeout {
    get {
      // This is backed by the relay's percent accessors. -1 means no timeout, 0 means per-action
      // periods, and a value above 0 is seconds.
      return obj.GetTimeout();
    }
    set {
      try {
        obj.SetTimeout(value);
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }
  }
  #endregion

  #region Methods

  /// <summary>Disconnects from the server.</summary>
  ///   <remarks>
  ///   <para>Disconnects from the server.</para>
  ///   <para>If the command has not been fully executed, the connection on Stdout will be terminated, otherwise the Stdout connection is left alone. The connection on Stderr and the socket will be closed, and any further data sent to the host will be lost.</para>
  ///   <para>If the component is not connected, this method has no effect.</para>
  ///   </remarks>
  public void Disconnect() {
    try {
      // Errors from the relay surface as IPWorksException. The documented no-op when not connected
      // is left to the relay.
      obj.Disconnect();
    }
    catch (nsoftware.core.CoreException e) {
      throw new IPWorksException(e);
    }
  }

  /// <summary><para>Processes events from the internal message queue.</para></summary>
  ///   <remarks>
  ///   <para>This method processes messages, raising the events of the class as messages are received. A blocking operation continues to block, even as messages are being processed.</para>
  ///   </remarks>
  public void DoEvents() {
    try {
      // Any handler raised while it runs executes on the calling thread inside this call.
      obj.DoEvents();
    }
    catch (nsoftware.core.CoreException e) {
      throw new IPWorksException(e);
    }
  }

	
  /// <summary><para>Sends the specified command to the server.</para></summary>
  ///   <remarks>
  ///   <para>This method calls the remote server and sends the command and argument indicated in the <see cref="nsoftware.IPWorks.Rexec.Command">Command</see> property. When the command has been accepted, the user can send data to the server using the <see cref="nsoftware.IPWorks.Rexec.Send">Send</see> method and data will be sent by the server to the Stderr port and Stdout (see the <see cref="nsoftware.IPWorks.Rexec.StderrPort">StderrPort</see> property and OnStderr and OnStdout events respectively).</para>
  ///   <para>The component will connect to the remote server and logon by authenticating the <see cref="nsoftware.IPWorks.Rexec.RemoteUser">RemoteUser</see> and <see cref="nsoftware.IPWorks.Rexec.RemotePassword">RemotePassword</see> properties if any were given. Executing within the context of the server will be the console command executable as given.</para>
  ///   <para>In most cases, the command sent to the remote server will be a console program. In this situation the program is passed back an environment with a working and valid StdIn, StdOut and StdErr handles.</para>
  ///   </remarks>
  ///   <param name="command">The command to be executed.</param>
  public void Execute(string command) {
    try {
      // Only the command argument is passed to Execute; the Command property is not read here.
      obj.Execute(nsoftware.core.Interop.StringValue.FromText(command));
    }
    catch (nsoftware.core.CoreException e) {
      throw new IPWorksException(e);
    }
  }

	
  /// <summary>Sends the specified data to the server via the open socket.</summary>
  ///   <remarks>
  ///   <para>Used to send data to the remote server's Standard Input pipe.</para>
  ///   </remarks>
  ///   <param name="text">Data to send.</param>
  public void Send(byte[] text) {
    try {
      // The bytes go out through SendBytes, a different relay path from the SendStdin used by
      // the StdinB setter.
      obj.SendBytes(text);
    }
    catch (nsoftware.core.CoreException e) {
      throw new IPWorksException(e);
    }
  }
  #endregion

  /// <summary>
  /// Each Fire method passes this component as sender, so handlers can cast sender to Rexec.
  /// </summary>
  public delegate void OnConnectedHandler(object sender, RexecConnectedEventArgs e);
  public delegate void OnDisconnectedHandler(object sender, RexecDisconnectedEventArgs e);
  public delegate void OnErrorHandler(object sender, RexecErrorEventArgs e);
  public delegate void OnStderrHandler(object sender, RexecStderrEventArgs e);
  public delegate void OnStdoutHandler(object sender, RexecStdoutEventArgs e);

}

}
