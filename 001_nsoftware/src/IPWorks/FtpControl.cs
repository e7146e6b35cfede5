using System;
using System.ComponentModel;

namespace nsoftware.IPWorks {
public sealed partial class Ftp : System.ComponentModel.Component, nsoftware.core.IFtpEventSink {
	/// <summary>
	/// Every property and method forwards to this core client, so it must be set before any member
	/// is used.
	/// </summary>
	internal nsoftware.core.FtpClient obj = null;

	private static readonly object licenseManagerLock = new object();

	public Ftp(string runtimeLicense) {
		obj = new nsoftware.core.FtpClient(this, new object());
		lock (licenseManagerLock) {
			nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
		}
	}

	public Ftp() : this( null ) {}

	/// <summary>
	/// The core client is released before the base component runs its own cleanup.
	/// </summary>
	protected override void Dispose( bool disposing ) {
		obj.Dispose();
		base.Dispose( disposing );
	}


	/// <summary>
	/// About always reads as an empty string and ignores anything assigned to it; nothing is
	/// stored.
	/// </summary>
	public string About {
		get {
			return "";
		}
		set {
		}
	}

	
	public event OnDirListHandler OnDirList; 	
	public delegate void OnDirListHandler( object sender, FtpDirListEventArgs e );

	public event OnEndTransferHandler OnEndTransfer; 	
	public delegate void OnEndTransferHandler( object sender, FtpEndTransferEventArgs e );

	public event OnErrorHandler OnError; 	
	public delegate void OnErrorHandler( object sender, FtpErrorEventArgs e );

	public event OnPITrailHandler OnPITrail; 	
	public delegate void OnPITrailHandler( object sender, FtpPITrailEventArgs e );

	public event OnStartTransferHandler OnStartTransfer; 	
	public delegate void OnStartTransferHandler( object sender, FtpStartTransferEventArgs e );

	public event OnTransferHandler OnTransfer; 	
	public delegate void OnTransferHandler( object sender, FtpTransferEventArgs e );

	/// <summary>
	/// Raised by the core once per directory entry. The argument object is built only when a
	/// handler is attached. Each core string is converted to a .NET string first, so handlers never
	/// receive core string values.
	/// </summary>
	void nsoftware.core.IFtpEventSink.OnDirList( nsoftware.core.Interop.StringValue dirEntry, nsoftware.core.Interop.StringValue fileName, bool isDir, int fileSize, nsoftware.core.Interop.StringValue fileTime ) {
		if ( OnDirList != null ) {
			FtpDirListEventArgs e = new FtpDirListEventArgs();
			e._DirEntry = nsoftware.core.Interop.StringValue.ToNativeString( dirEntry );
			e._FileName = nsoftware.core.Interop.StringValue.ToNativeString( fileName );
			e._IsDir = isDir;
			e._FileSize = fileSize;
			e._FileTime = nsoftware.core.Interop.StringValue.ToNativeString( fileTime );

			OnDirList( this, e );
		}
	}

	/// <summary>
	/// The start and end transfer notifications carry no data, so their argument objects have no
	/// fields to fill.
	/// </summary>
	void nsoftware.core.IFtpEventSink.OnEndTransfer() {
		if ( OnEndTransfer != null ) {
			FtpEndTransferEventArgs e = new FtpEndTransferEventArgs();

			OnEndTransfer( this, e );
		}
	}

	/// <summary>
	/// The core error code and description reach OnError unchanged; no mapping to other codes
	/// happens here.
	/// </summary>
	void nsoftware.core.IFtpEventSink.OnError( int errorCode, nsoftware.core.Interop.StringValue description ) {
		if ( OnError != null ) {
			FtpErrorEventArgs e = new FtpErrorEventArgs();
			e._ErrorCode = errorCode;
			e._Description = nsoftware.core.Interop.StringValue.ToNativeString( description );

			OnError( this, e );
		}
	}

	/// <summary>
	/// Each protocol line the core sends or receives is forwarded with its direction as a plain
	/// int, exactly as the core reports it.
	/// </summary>
	void nsoftware.core.IFtpEventSink.OnPITrail( int direction, nsoftware.core.Interop.StringValue message ) {
		if ( OnPITrail != null ) {
			FtpPITrailEventArgs e = new FtpPITrailEventArgs();
			e._Direction = direction;
			e._Message = nsoftware.core.Interop.StringValue.ToNativeString( message );

			OnPITrail( this, e );
		}
	}

	void nsoftware.core.IFtpEventSink.OnStartTransfer() {
		if ( OnStartTransfer != null ) {
			FtpStartTransferEventArgs e = new FtpStartTransferEventArgs();

			OnStartTransfer( this, e );
		}
	}

	/// <summary>
	/// The byte array is stored as the same reference the core passed in. A handler that writes
	/// into it changes that buffer.
	/// </summary>
	void nsoftware.core.IFtpEventSink.OnTransfer( int bytesTransferred, byte[] text ) {
		if ( OnTransfer != null ) {
			FtpTransferEventArgs e = new FtpTransferEventArgs();
			e._BytesTransferred = bytesTransferred;
			e._TextB = text;

			OnTransfer( this, e );
		}
	}

	/* int CharsetMode Property (Ftp Class) */
	/// <summary>
	/// The character set mode that should be used by the component.
	/// </summary>
	public int CharsetMode {
		get {
			return obj.GetCharsetMode();
		}
		set {
			obj.SetCharsetMode( value );
		}
	}

	/* FtpActions Action Property (Ftp Class) */
	/// <summary>
	/// The custom action to perform.
	/// 
	///  This property specifies the desired custom action to perform.  Use this
	///  property only when no other method exactly fits the need.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute(0)]
	public FtpActions Action {
		get {
			// Reading Action returns the core state cast to FtpActions. Setting it runs the
			// operation at once, so assigning the same value twice runs it twice.
			return (FtpActions) (obj.GetState());
		}
		set {
			try {
				obj.RunOperation( (int) value );
			}
			catch ( nsoftware.core.CoreException e ) {
				// Every core failure in this class is rethrown as IPWorksException wrapping the
				// original, so callers need to catch one type. Exceptions other than CoreException
				// pass through unwrapped.
				throw new IPWorksException( e );
			}
		}
	}

	/* String AltFile Property (Ftp Class) */
	/// <summary>
	/// An alternate file to transfer.
	/// 
	///  This property specifies the alternate file to transfer.  This file will be
	///  used if RemoteFile or LocalFile is not set.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( "" )]
	public string AltFile {
		get {
			// AltFile is kept in the core's rename-to value, so reading and writing AltFile
			// touches that same value.
			return nsoftware.core.Interop.StringValue.ToNativeString( obj.GetRenameTo() );
		}
		set {
			try {
				obj.SetRenameTo( nsoftware.core.Interop.StringValue.FromText( value ) );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/* String Command Property (Ftp Class) */
	/// <summary>
	/// A command to be sent to the FTP server.
	/// 
	///  This property is used when Action is set to "Custom".  Use this property
	///  only when no other method exactly fits your need.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( "" )]
	public string Command {
		get {
			// Reading Command always returns an empty string. Assigning it sends the text to the
			// server at once through SendRawCommand and keeps no copy.
			return "";
		}
		set {
			try {
				obj.SendRawCommand( nsoftware.core.Interop.StringValue.FromText( value ) );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/* bool Connected Property (Ftp Class) */
	/// <summary>
	/// Indicates the connection status.
	/// 
	///  This property indicates the status of the network connection.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( false )]
	public bool Connected {
		get {
			// Queried from the core on every read; nothing is cached in this class.
			return obj.IsConnected();
		}
	}

	/* byte[] FirewallData Property (Ftp Class) */
	public byte[] FirewallDataB {
		get {
			// This returns the core bytes without decoding. FirewallData decodes the same bytes
			// through TextCodec, so the two properties are two views of one stored value.
			return obj.GetFirewallData();
		}
		set {
			// The setter casts obj to SocksClient. If that cast fails, InvalidCastException
			// escapes unwrapped because only CoreException is caught.
			try {
				((nsoftware.core.SocksClient) obj).SetFirewallData( value );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/* String FirewallData Property (Ftp Class) */
	public string FirewallData {
		get {
			// Text is converted to and from bytes through TextCodec, so a string round-trips only
			// as far as that codec preserves it.
			return nsoftware.core.Interop.TextCodec.DecodeText( obj.GetFirewallData() );
		}
		set {
			try {
				((nsoftware.core.SocksClient) obj).SetFirewallData( nsoftware.core.Interop.TextCodec.EncodeText(value) );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/// <summary>
	/// Only length bytes starting at offset are taken. For example, offset 2 and length 3 take
	/// value[2] through value[4].
	/// </summary>
	public void SetFirewallData( byte[] value, int offset, int length ) {
		try {
			obj.SetFirewallDataRange( value, offset, length );
		}
		catch ( nsoftware.core.CoreException e ) {
			throw new IPWorksException( e );
		}
	}

	/* String FirewallHost Property (Ftp Class) */
	/// <summary>
	/// A string of characters representing the host name or IP address of the firewall.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( "" )]
	public string FirewallHost {
		get {
			return nsoftware.core.Interop.StringValue.ToNativeString( obj.GetFirewallHost() );
		}
		set {
			try {
				obj.SetFirewallHost( nsoftware.core.Interop.StringValue.FromText( value ) );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/* String FirewallPassword Property (Ftp Class) */
	/// <summary>
	/// The password by which to authenticate to a Firewall.
	/// 
	///  This property includes the password to be used for authentication when
	///  connecting to a firewall.  If the firewall does not require a password,
	///  leave this property blank.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( "" )]
	public string FirewallPassword {
		get {
			return nsoftware.core.Interop.StringValue.ToNativeString( obj.GetFirewallPassword() );
		}
		set {
			try {
				obj.SetFirewallPassword( nsoftware.core.Interop.StringValue.FromText( value ) );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/* int FirewallPort Property (Ftp Class) */
	/// <summary>
	/// The TCP port for the FirewallHost.
	/// 
	///  This property specifies the port as indicated by the FirewallType property
	///  setting.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( 0 )]
	public int FirewallPort {
		get {
			return obj.GetFirewallPort();
		}
		set {
			try {
				obj.SetFirewallPort( value );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/* FtpFirewallTypes FirewallType Property (Ftp Class) */
	/// <summary>
	/// Determines the type of firewall to connect through.
	/// 
	///  This property, along with FirewallHost, FirewallPort, FirewallUser, and
	///  FirewallPassword, is used to connect to a firewall.  FirewallType indicates
	///  the type of firewall to connect through.  To connect directly, set the
	///  FirewallType property to "None".
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( 0 )]
	public FtpFirewallTypes FirewallType {
		get {
			// The enum cast does not check the range. A core value with no matching
			// FtpFirewallTypes member comes back as an unnamed enum value instead of an error.
			return (FtpFirewallTypes) (obj.GetFirewallType());
		}
		set {
			try {
				obj.SetFirewallType( (int) value );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/* String FirewallUser Property (Ftp Class) */
	/// <summary>
	/// The user name by which to authenticate to a Firewall.
	/// 
	///  This property contains the username sent to the firewall when
	///  authentication is performed.  To perform anonymous authentication, leave
	///  this property and FirewallPassword empty.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( "" )]
	public string FirewallUser {
		get {
			// FirewallUser shares no storage with User. Leaving both firewall fields empty gives
			// anonymous firewall authentication.
			return nsoftware.core.Interop.StringValue.ToNativeString( obj.GetFirewallUser() );
		}
		set {
			try {
				obj.SetFirewallUser( nsoftware.core.Interop.StringValue.FromText( value ) );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/* String LastReply Property (Ftp Class) */
	/// <summary>
	/// The last reply from the server.
	/// 
	///  This property returns the last reply sent from the server.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( "" )]
	public string LastReply {
		get {
			// This is read-only and holds whatever the core last received; nothing here clears it
			// between commands.
			return nsoftware.core.Interop.StringValue.ToNativeString( obj.GetReceivedData() );
		}
	}

	/* String LocalFile Property (Ftp Class) */
	/// <summary>
	/// The name of the local file to upload or download.
	/// 
	///  This property indicates the name of the local file involved in a file
	///  transfer.  This property is required when Upload or Download is called.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( "" )]
	public string LocalFile {
		get {
			return nsoftware.core.Interop.StringValue.ToNativeString( obj.GetFilePath() );
		}
		set {
			try {
				obj.SetFilePath( nsoftware.core.Interop.StringValue.FromText( value ) );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/* String LocalHost Property (Ftp Class) */
	/// <summary>
	/// The local host name or IP address of the user's machine.
	/// 
	///  This property contains the name or IP address of a local network interface
	///  that should be used.  Normally this will be left unspecified, and the OS
	///  will choose a suitable interface.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( "" )]
	public string LocalHost {
		get {
			return nsoftware.core.Interop.StringValue.ToNativeString( obj.GetLocalHost() );
		}
		set {
			try {
				obj.SetLocalHost( nsoftware.core.Interop.StringValue.FromText( value ) );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/* bool Passive Property (Ftp Class) */
	/// <summary>
	/// This option should be set to true if a passive mode connection is desired.
	/// 
	///  This option should be set to true if an FTP passive mode connection is
	///  required (such as for connecting through a firewall).  Set to false to use
	///  an active connection (the default).
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( false )]
	public bool Passive {
		get {
			return obj.IsPassiveMode();
		}
		set {
			try {
				obj.SetPassiveMode( value );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/* String Password Property (Ftp Class) */
	/// <summary>
	/// The password by which to authenticate.
	/// 
	///  When a user name is specified in the User property, this property is used
	///  to indicate the password by which to connect.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( "" )]
	public string Password {
		get {
			// This is the server logon password, stored apart from FirewallPassword and read by
			// the core at logon.
			return nsoftware.core.Interop.StringValue.ToNativeString( obj.GetPassword() );
		}
		set {
			try {
				obj.SetPassword( nsoftware.core.Interop.StringValue.FromText( value ) );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/* String RemoteFile Property (Ftp Class) */
	/// <summary>
	/// The name of the remote file to be manipulated.
	/// 
	///  This property indicates the name of the file involved in the file transfer.
	///  If Upload is being used, this is the name of the file into which the
	///  LocalFile will be uploaded on the Server.  An empty string will cause the
	///  component to use the same name as LocalFile.  For all other FTP functions
	///  this is the name of the file to transfer, rename, delete, download, etc.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( "" )]
	public string RemoteFile {
		get {
			return nsoftware.core.Interop.StringValue.ToNativeString( obj.GetRemoteFile() );
		}
		set {
			try {
				// An empty RemoteFile on upload makes the component reuse the LocalFile name, so
				// clearing this property is meaningful and not an error.
				obj.SetRemoteFile( nsoftware.core.Interop.StringValue.FromText( value ) );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/* String RemoteHost Property (Ftp Class) */
	/// <summary>
	/// The name or IP address of the FTP server.
	/// 
	///  This property specifies the server to connect to.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( "" )]
	public string RemoteHost {
		get {
			return nsoftware.core.Interop.StringValue.ToNativeString( obj.GetDestinationHost() );
		}
		set {
			try {
				obj.SetDestinationHost( nsoftware.core.Interop.StringValue.FromText( value ) );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/* String RemotePath Property (Ftp Class) */
	/// <summary>
	/// Indicates the remote directory.
	/// 
	///  This property indicates the remote directory used in a file transfer.  If
	///  not specified, the FTP server will operate on the current working
	///  directory.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( "" )]
	public string RemotePath {
		get {
			// RemotePath is stored as the core's current directory. An empty value leaves the
			// server on its working directory.
			return nsoftware.core.Interop.StringValue.ToNativeString( obj.GetCurrentDirectory() );
		}
		set {
			try {
				obj.SetCurrentDirectory( nsoftware.core.Interop.StringValue.FromText( value ) );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/* int RemotePort Property (Ftp Class) */
	/// <summary>
	/// The port for the FTP server.
	/// 
	///  This property specifies the port for the server as a numeric value.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( 21 )]
	public int RemotePort {
		get {
			return obj.GetDestinationPort();
		}
		set {
			try {
				obj.SetDestinationPort( value );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/* Object SocketHandle Property (Ftp Class) */
	/// <summary>
	/// The underlying socket handle of the component. Read-only.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( null )]
	public object SocketHandle {
		get {
			return obj.GetSocketHandle();
		}
	}

	/* String StartByte Property (Ftp Class) */
	/// <summary>
	/// The byte at which the transfer should begin.
	/// 
	///  When uploading or downloading files, setting this property to anything
	///  other than "0" indicates that the component should resume the transfer,
	///  starting at byte indicated.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( "0" )]
	public string StartByte {
		get {
			// StartByte is passed as text, so an offset beyond the int range goes through this
			// class without overflow. "0" starts at the beginning; "1024" resumes the transfer at
			// byte 1024.
			return nsoftware.core.Interop.StringValue.ToNativeString( obj.GetRestartOffset() );
		}
		set {
			try {
				obj.SetRestartOffset( nsoftware.core.Interop.StringValue.FromText( value ) );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/* int Timeout Property (Ftp Class) */
	/// <summary>
	/// A timeout for the component.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( 0 )]
	public int Timeout {
		get {
			return obj.GetTimeout();
		}
		set {
			try {
				obj.SetTimeout( value );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/* FtpTransferModes TransferMode Property (Ftp Class) */
	/// <summary>
	/// Specifies the mode in which files are transferred.
	/// 
	///  This property contains an indication of the mode in which files are to be
	///  transferred.  ASCII for ASCII mode, Binary for binary (image) mode.  For
	///  example, to upload a text file, ASCII should be used.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( 0 )]
	public FtpTransferModes TransferMode {
		get {
			// The cast does not validate the value, so an unknown core value becomes an undefined
			// FtpTransferModes value.
			return (FtpTransferModes) (obj.GetTransferMode());
		}
		set {
			try {
				obj.SetTransferMode( (int) value );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}

	/* String User Property (Ftp Class) */
	/// <summary>
	/// The user name by which to authenticate.
	/// 
	///  When using the Logon method to access a protected FTP site, the user
	///  should specify the username in this property.  The Password
	///  property is then used to indicate the password by which to
	///  connect.
	/// </summary>
	[System.ComponentModel.DefaultValueAttribute( "" )]
	public string User {
		get {
			// User is sent together with Password, separately from the firewall credentials.
			return nsoftware.core.Interop.StringValue.ToNativeString( obj.GetUser() );
		}
		set {
			try {
				obj.SetUser( nsoftware.core.Interop.StringValue.FromText( value ) );
			}
			catch ( nsoftware.core.CoreException e ) {
				throw new IPWorksException( e );
			}
		}
	}
	/// <summary>
	/// This method aborts the current file transfer.
	/// </summary>
	public void Abort() {
		// Each method below is a single core call. The only added behaviour is the
		// CoreException-to-IPWorksException wrapping, so core failures surface as
		// IPWorksException.
		try {
			obj.Abort();
		}
		catch ( nsoftware.core.CoreException e ) {
			throw new IPWorksException( e );
		}
	}

	/// <summary>
	/// This method appends LocalFile to the end file named by RemoteFile
	/// (creating RemoteFile if it does not already exist).
	/// </summary>
	public void Append() {
		try {
			// Append, Upload, Download and StoreUnique read LocalFile, RemoteFile, RemotePath,
			// TransferMode and StartByte at call time, so set them before calling.
			obj.AppendFile();
		}
		catch ( nsoftware.core.CoreException e ) {
			throw new IPWorksException( e );
		}
	}

	/// <summary>
	/// Deletes the file specified in RemoteFile.
	/// </summary>
	public void DeleteFile() {
		try {
			obj.DeleteFile();
		}
		catch ( nsoftware.core.CoreException e ) {
			throw new IPWorksException( e );
		}
	}

	/// <summary>
	/// Processes events from the internal message queue.
	/// </summary>
	public void DoEvents() {
		try {
			obj.DoEvents();
		}
		catch ( nsoftware.core.CoreException e ) {
			throw new IPWorksException( e );
		}
	}

	/// <summary>
	/// This method will download RemoteFile, saving it as LocalFile,
	/// using the FTP transfer mode specified by TransferMode.
	/// </summary>
	public void Download() {
		try {
			obj.GetFile();
		}
		catch ( nsoftware.core.CoreException e ) {
			throw new IPWorksException( e );
		}
	}

	/// <summary>
	/// This method interrupts (times out) the current call (without closing the control connection).
	/// </summary>
	public void Interrupt() {
		try {
			obj.Interrupt();
		}
		catch ( nsoftware.core.CoreException e ) {
			throw new IPWorksException( e );
		}
	}

	/// <summary>
	/// Lists all of the contents of a directory.
	/// </summary>
	public void ListDirectory() {
		try {
			obj.ListNames();
		}
		catch ( nsoftware.core.CoreException e ) {
			throw new IPWorksException( e );
		}
	}

	/// <summary>
	/// Get a more detailed listing of the current working directory on the remote server.
	/// </summary>
	public void ListDirectoryLong() {
		try {
			obj.ListDetails();
		}
		catch ( nsoftware.core.CoreException e ) {
			throw new IPWorksException( e );
		}
	}

	/// <summary>
	/// This method disconnects from the FTP server.
	/// </summary>
	public void Logoff() {
		try {
			// Logoff and Logon map to Logoff and Connect; the firewall settings must be in
			// place before Logon for them to take effect.
			obj.Logoff();
		}
		catch ( nsoftware.core.CoreException e ) {
			throw new IPWorksException( e );
		}
	}

	/// <summary>
	/// This method connects to the FTP server at RemoteHost.
	/// </summary>
	public void Logon() {
		try {
			obj.Connect();
		}
		catch ( nsoftware.core.CoreException e ) {
			throw new IPWorksException( e );
		}
	}

	/// <summary>
	/// Creates a new directory on the server.
	/// </summary>
	public void MakeDirectory() {
		try {
			obj.MakeDirectory();
		}
		catch ( nsoftware.core.CoreException e ) {
			throw new IPWorksException( e );
		}
	}

	/// <summary>
	/// Removes an existing directory on the server.
	/// </summary>
	public void RemoveDirectory() {
		try {
			obj.RemoveDirectory();
		}
		catch ( nsoftware.core.CoreException e ) {
			throw new IPWorksException( e );
		}
	}

	/// <summary>
	/// Renames or moves a file on the server.
	/// </summary>
	public void RenameFile() {
		try {
			// RenameFile renames RemoteFile; the target comes from the core's rename-to value,
			// which AltFile writes.
			obj.RenameFile();
		}
		catch ( nsoftware.core.CoreException e ) {
			throw new IPWorksException( e );
		}
	}

	/// <summary>
	/// This method transfers the file specified in LocalFile to the server and
	/// instructs the server to store it with a unique filename.
	/// </summary>
	public void StoreUnique() {
		try {
			obj.StoreUnique();
		}
		catch ( nsoftware.core.CoreException e ) {
			throw new IPWorksException( e );
		}
	}

	/// <summary>
	/// This method will upload the file specified set by the LocalFile property, saving
	/// it as RemoteFile, using the Ftp transfer mode specified by TransferMode.
	/// </summary>
	public void Upload() {
		try {
			obj.PutFile();
		}
		catch ( nsoftware.core.CoreException e ) {
			throw new IPWorksException( e );
		}
	}

	/// <summary>
	/// The static constructor is empty; having one at all keeps the type from being marked
	/// beforefieldinit, so static fields are initialised on first use.
	/// </summary>
	static Ftp() {
	}

}

}
