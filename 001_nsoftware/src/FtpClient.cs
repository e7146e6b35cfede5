/*
 * Runs an FTP session over a control connection and opens a separate data connection for transfers
 * and listings. Every public action becomes an operation code that Execute runs under LockObject.
 * Execute rejects overlapping work, connects first when needed, and dispatches to a command
 * sequence. In its finally block it restores the previous operation, closes any data connection
 * and rethrows the first stored error. SendCommand writes a command and reads reply lines until it
 * gets a final 1xx–3xx reply. Transfers and listings go through PASV or PORT setup, and a
 * DataConnection then writes the data to a file, forwards it as events, or parses listing lines
 * into entries for the event sink.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;

namespace nsoftware
{
	namespace core
	{

		/// <summary>
		/// Control-connection side of the client; state such as dataConnection, currentOperation,
		/// transferMode, restartOffset and PendingError is shared by the operation methods and the
		/// DataConnection it creates.
		/// </summary>
		internal class FtpClient : ConnectionBase {

			/// <summary>
			/// Operation codes dispatched by Execute; 0 also means idle, because Execute treats a
			/// nonzero currentOperation as busy, and OpReset is never stored since it only cancels.
			/// </summary>
			internal const int OpReset = 0;
			internal const int OpAbort = 1;
			internal const int OpConnect = 2;
			internal const int OpDisconnect = 3;
			internal const int OpGetFile = 4;
			internal const int OpPutFile = 5;
			internal const int OpDeleteFile = 6;
			internal const int OpRenameFile = 7;
			internal const int OpListNames = 8;
			internal const int OpListDetails = 9;
			internal const int OpMakeDirectory = 10;
			internal const int OpRemoveDirectory = 11;
			internal const int OpAppendFile = 12;
			internal const int OpStoreUnique = 13;
			internal const int OpSetAsciiType = 14;
			internal const int OpSetBinaryType = 15;
			internal const int OpChangeDirectory = 16;
			internal const int OpPrintWorkingDirectory = 17;
			internal const int OpSendRaw = 18;

			internal const int TraceOff = 0;
			internal const int TraceError = 1;
			internal const int TraceVerbose = 2;

			/// <summary>
			/// Passed to DataConnection.BeginMode and equal to its ModeListNames and
			/// ModeListDetails values, which pick how each received line is handled.
			/// </summary>
			private const int ListModeNames = 2;
			private const int ListModeDetails = 3;

            /// <summary>
            /// Default control port, used unless the owner is a MessageSource.
            /// </summary>
            internal const int FtpPort = 21;

			internal const int ImplicitFtpsPort = 990;

			/// <summary>
			/// Set by OpenPassiveData or OpenActiveData, and set back to null by SendFile's and
			/// Execute's finally blocks; SetTimeout and CancelOperation forward to it only while it
			/// is non-null.
			/// </summary>
			private DataConnection dataConnection = null;
			/// <summary>
			/// Holds the line SendRawCommand hands to the OpSendRaw case of Execute.
			/// </summary>
			private nsoftware.core.Interop.StringValue rawCommand = nsoftware.core.Interop.StringValue.FromText("");

			private nsoftware.core.Interop.StringValue userName;
			private nsoftware.core.Interop.StringValue password;
			private nsoftware.core.Interop.StringValue currentDirectory;
			private nsoftware.core.Interop.StringValue remoteFile;
			private nsoftware.core.Interop.StringValue renameTo;
			/// <summary>
			/// Execute saves this before it starts and restores it afterwards. A nested call, such
			/// as an automatic connect or a TYPE change during a listing, therefore leaves the
			/// outer operation's code in place.
			/// </summary>
			private int currentOperation = 0;
			/// <summary>
			/// Read by DataConnection.StartTransfer and by SendFile to decide whether data is
			/// treated as CRLF-delimited lines.
			/// </summary>
			internal int transferMode = 0; // transferType
			/// <summary>
			/// Text form of the resume position; "0" means no REST command is sent, and the value
			/// is parsed as a long when a transfer starts.
			/// </summary>
			private nsoftware.core.Interop.StringValue restartOffset = nsoftware.core.Interop.StringValue.FromText("0");
			/// <summary>
			/// Chooses between OpenPassiveData (PASV) and OpenActiveData (PORT) in
			/// OpenDataConnection.
			/// </summary>
			private bool passiveMode = false;
			/// <summary>
			/// Non-null only when the owner implements IFtpEventSink; every On* notification below
			/// does nothing while it is null.
			/// </summary>
			private IFtpEventSink eventSink = null;
			/****************************************************************
			 * constructor
			 ***************************************************************/
			public FtpClient( Object owner, Object context ) : base(owner, context) {
            // An owner that implements the sink interface receives all session events.
            if( owner is IFtpEventSink ) {
                this.eventSink = (IFtpEventSink)owner;
            }

				// MessageSource owners get the implicit port and all others get port 21; a
				// CoreException from either call is swallowed, so construction still completes.
				if( owner is MessageSource ) {
					try {
						SetDestinationPort( ImplicitFtpsPort );
					}
					catch( CoreException e ) {
					}
				}
				else {
					try {
						SetDestinationPort( FtpPort );
					}
					catch( CoreException e ) {
					}
				}

				// Starts every string field as an empty value, so the Length() checks in later
				// methods never meet null.
				ClearFields();

				// Control replies are split at CRLF, so SendCommand sees one reply line at a time
				// in receivedData.
				SetEol(nsoftware.core.ComponentBase.CrLfPattern);
			}


			/// <summary>
			/// Each public action maps to one operation code through RunOperation; Interrupt passes
			/// OpReset, which cancels the running work instead of starting a new operation.
			/// </summary>
			public void Abort() {
				RunOperation(OpAbort);
			}
			public void AppendFile() {
				RunOperation(OpAppendFile);
			}
			public void DeleteFile() {
				RunOperation(OpDeleteFile);
			}
			public void GetFile() {
				RunOperation(OpGetFile);
			}
			public void Interrupt() {
				RunOperation(OpReset);
			}
			public void ListNames() {
				RunOperation(OpListNames);
			}
			public void ListDetails() {
				RunOperation(OpListDetails);
			}
			public void Logoff() {
				RunOperation(OpDisconnect);
			}
			public void Connect() {
				RunOperation(OpConnect);
			}
			public void MakeDirectory() {
				RunOperation(OpMakeDirectory);
			}
			public void RemoveDirectory() {
				RunOperation(OpRemoveDirectory);
			}
			public void RenameFile() {
				RunOperation(OpRenameFile);
			}
			public void StoreUnique() {
				RunOperation(OpStoreUnique);
			}
			public void PutFile() {
				RunOperation(OpPutFile);
			}

			/****************************************************************
			* Universal messages
			***************************************************************/
			public void SetTimeout( int value ) {
				nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
				try {
					// The timeout is forwarded to an open data connection as well as to this one.
					if( dataConnection != null ) {
						dataConnection.SetTimeout(value);
					}
					base.SetTimeout(value);
				}
				finally {
					nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
				}
			}

			
			/// <summary>
			/// Also clears the inherited filePath, the local file that transfers read from or write
			/// to.
			/// </summary>
			private void ClearFields() {

				userName = password = base.filePath = currentDirectory = remoteFile = renameTo = nsoftware.core.Interop.StringValue.FromText("");
				
			}

			/// <summary>
			/// Logs the command as direction 0, with a PASS argument masked, then sends it with a
			/// newline. It then walks reply lines, starting from receivedData as the send left it
			/// and calling WaitForResponse for each further line, until a final reply arrives.
			/// Callers pass null to read the reply to a line already sent with SendLine; in that
			/// case nothing is logged.
			/// </summary>
			private void SendCommand( nsoftware.core.Interop.StringValue command ) {
				if( command != null ) {
					if( command.StartsWithText( "PASS " ) ) {
						OnMessage( 0, nsoftware.core.Interop.StringValue.FromText( "PASS ****" ) );
					}
					else {
						OnMessage( 0, command );
					}
				}

				SendPrefixed(command, nsoftware.core.ComponentBase.NewLine );

				// cl flags a reply that must fail; cm holds the three-digit code of a multi-line
				// reply still open.
				bool cl = false;

				nsoftware.core.Interop.StringValue cm = nsoftware.core.Interop.StringValue.FromText("");

				while( true ) {

					OnMessage( 1, receivedData );

					// A line that starts with the open code ends the multi-line block and is then
					// judged as a normal line. For example, "230-Welcome" sets cm to "230", other
					// lines are skipped, and "230 Logged in" clears cm and returns on its leading
					// 2. A middle "230-more" line clears cm but sets it again at once.
					if( cm.Length() > 0 && receivedData.StartsWithText( nsoftware.core.Interop.StringValue.ToNativeString(cm) ) ) {
						cm = nsoftware.core.Interop.StringValue.FromText("");
					}

					if( cm.Length() == 0 ) {
						// A line shorter than four characters outside a multi-line block cannot
						// carry a code and a separator, so it is an error.
						if( receivedData.Length() < 4 ) {
							cl = true;
						}
						else if( receivedData.CharAt(3) == '-' ) {
							// The parse only validates that the three characters are digits; a "-"
							// after a non-numeric prefix fails the reply.
							try {
								int.Parse( receivedData.SubstringRange( 0, 3 ) );
								cm = nsoftware.core.Interop.StringValue.FromText( receivedData.SubstringRange( 0, 3 ) );
							}
							catch( FormatException e ) {
								cl = true;
							}
						}
						else {
							// The first digit decides the outcome: 1xx, 2xx and 3xx end the
							// exchange successfully, 4xx fails, and anything else fails.
							switch( receivedData.CharAt(0) ) {
								case '1' :
								case '2' :
								case '3' :
									return;

								case '4' :
									// After ABOR, a 426 for the aborted transfer is passed over
									// and the loop reads the next line, which is the reply to ABOR
									// itself.
									if( command != null && command.EqualsIgnoreCase("ABOR") && receivedData.StartsWithText("426") ) {
										// this is ok, just keep going
									}
									else {
										cl = true;
									}
								break;

								default :
									cl = true;
								break;
							}
						}
					}

					if( cl ) {
						// Error 141 carries the offending reply line as its text.
						throw new CoreException( 141, receivedData );
					}

					WaitForResponse();
				}
			}

			public void SetUser(nsoftware.core.Interop.StringValue value) {
				// A null value becomes the empty buffer, so callers' Length() checks stay valid.
				userName = value != null ? value : nsoftware.core.ComponentBase.EmptyBuffer;
			}

			public nsoftware.core.Interop.StringValue GetUser() {
				nsoftware.core.Interop.StringValue cl = userName;

				return( cl );
			}

			public void SetPassword(nsoftware.core.Interop.StringValue value) {
				password = value != null ? value : nsoftware.core.ComponentBase.EmptyBuffer;
			}

			public nsoftware.core.Interop.StringValue GetPassword() {
				nsoftware.core.Interop.StringValue cl = password;

				return( cl );
			}

			/// <summary>
			/// Stores the path and, only while connected, changes the server directory at once
			/// (CDUP for "..", otherwise CWD). While disconnected the value is only stored, and
			/// DoConnect does not send it.
			/// </summary>
			public void SetCurrentDirectory(nsoftware.core.Interop.StringValue value) {
				nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
				try {
					
					currentDirectory = value != null ? value : nsoftware.core.ComponentBase.EmptyBuffer;

					if( IsConnected() ) {
						Execute(OpChangeDirectory);
					}
				}
				finally {
					nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
				}
			}
			/// <summary>
			/// While connected, asks the server with PWD and keeps the text between the first quote
			/// and the next one. For example, 257 "/pub" is current: index 4 is the opening quote,
			/// so the copy starts at 5 and stops at the closing quote, giving /pub. Any failure,
			/// including a reply without quotes, yields an empty string. While disconnected the
			/// last stored value is returned.
			/// </summary>
			public nsoftware.core.Interop.StringValue GetCurrentDirectory() {

				nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
				try {

					if( IsConnected() ) {
						try {
							Execute( OpPrintWorkingDirectory );

							int cl = receivedData.IndexOfTextFrom( "\"", 5 );

							currentDirectory = nsoftware.core.Interop.StringValue.FromText( receivedData.SubstringRange( 5, cl ) );
						}
						catch( Exception e ) {
							currentDirectory = nsoftware.core.Interop.StringValue.FromText("");
						}
					}

					return( currentDirectory );
				}
				finally {
					nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
				}
			}
			
			public void SetRemoteFile(nsoftware.core.Interop.StringValue value) {
				remoteFile = value != null ? value : nsoftware.core.ComponentBase.EmptyBuffer;
			}

			public nsoftware.core.Interop.StringValue GetRemoteFile() {
				nsoftware.core.Interop.StringValue cl = remoteFile;

				return( cl );
			}

			public void SetRenameTo(nsoftware.core.Interop.StringValue value) {
				renameTo = value != null ? value : nsoftware.core.ComponentBase.EmptyBuffer;
			}

			public nsoftware.core.Interop.StringValue GetRenameTo() {
				return renameTo;
			}

			public virtual void SetPassiveMode(bool value) {
				passiveMode = value;
			}

			public bool IsPassiveMode() {
				return passiveMode;
			}

			public void SetTransferMode( int value ) {
				nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
				try {
					if( IsConnected() ) {
						if( value == TraceError ) {
							Execute( OpSetAsciiType );
						}
						else if ( value == TraceVerbose ) {
							Execute( OpSetBinaryType );
						}
					}

					transferMode = value;
				}
				finally {
					nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
				}
			}

			public int GetTransferMode() {
				int cl = transferMode;

				return( cl );
			}

			public nsoftware.core.Interop.StringValue GetRestartOffset() {
				nsoftware.core.Interop.StringValue cl = restartOffset;

				return( cl );
			}

			public void SetRestartOffset( nsoftware.core.Interop.StringValue value ) {
				// Null or empty becomes "0", the value that suppresses REST.
				restartOffset = value == null || value.Length() == 0 ? nsoftware.core.Interop.StringValue.FromText("0") : value;
			}

			private void OpenPassiveData( nsoftware.core.Interop.StringValue command ) {
				SendCommand( nsoftware.core.Interop.StringValue.FromText("PASV") );

				// A reply without both parentheses cannot be parsed and raises error 141.
				int cl = receivedData.IndexOfText( "(" );

				int cm = 0;

				if( cl != -1 ) {
					cm = receivedData.IndexOfTextFrom( ")", cl );
				}

				if( cl == -1 || cm == -1 ) {
					throw new CoreException( 141 );
				}

				nsoftware.core.Interop.StringValue cn = nsoftware.core.Interop.StringValue.FromText( receivedData.SubstringRange( cl+1, cm ) );

				nsoftware.core.Interop.StringTokenizer co = new nsoftware.core.Interop.StringTokenizer( cn, nsoftware.core.Interop.StringValue.FromText(",") );

				// needs to get 6 tokens, if not its invalid
				if( co.CountTokens() < 6 ) {
					throw new CoreException( 141 );
				}

				// The first four tokens are joined with dots to form the data host.
				nsoftware.core.Interop.ByteBuilder cp = new nsoftware.core.Interop.ByteBuilder();

				// this is the remote host
				for( int cq = 0; cq < 3; cq++ ) {
					cp.Append( nsoftware.core.Interop.StringValue.ToNativeString( co.NextToken() ) ).
                        Append( "." );
				}

				cp.Append( nsoftware.core.Interop.StringValue.ToNativeString( co.NextToken() ) );

				nsoftware.core.Interop.StringValue cr = cp.ToByteString();

				// calculate port
				int cs;

				try {
					// The fifth and sixth tokens are the high and low bytes of the port; a
					// non-numeric token raises error 141.
					cs = int.Parse( nsoftware.core.Interop.StringValue.ToNativeString( co.NextToken() ) ) * 256 + 
						int.Parse( nsoftware.core.Interop.StringValue.ToNativeString( co.NextToken() ) );
				}
				catch( FormatException e ) {
					throw new CoreException( 141 );
				}

				// The data connection shares the lock object, inherits the tick counter, and
				// copies the local host and firewall settings from the control connection.
				dataConnection = new DataConnection( this, LockObject );

				dataConnection.Ticks = base.Ticks;

				((ComponentBase)dataConnection).ResetState( IsRunning() );
				dataConnection.SetLocalHost( GetLocalHost() );
				dataConnection.SetDestinationHost( cr );
				dataConnection.SetDestinationPort( cs );
				dataConnection.SetFirewallHost( GetFirewallHost() );
				dataConnection.SetFirewallPort( GetFirewallPort() );

				// REST is sent only for downloads and uploads with a nonzero offset. Append and
				// store-unique run as their own operation codes, so they never resume.
				if( currentOperation == OpPutFile || currentOperation == OpGetFile ) {
					if( !restartOffset.Equals( "0" ) ) {
						SendCommand( nsoftware.core.Interop.StringValue.Concat( nsoftware.core.Interop.StringValue.FromText( "REST " ), restartOffset ) );
					}
				}

				// SendLine writes the command without waiting; the reply is read only after the
				// data connection's receive loop has been started.
				SendLine( nsoftware.core.Interop.StringValue.Concat( command, nsoftware.core.ComponentBase.NewLine ) );

				dataConnection.RunReceiveLoop();

				OnMessage( 0, command );

				// Reads the preliminary reply to the transfer command; a 5xx reply raises error
				// 142 carrying that reply.
				SendCommand( null );
				if( receivedData.StartsWithText("5") ) { 
					throw new CoreException( 142, receivedData );
				}
			}

			/// <summary>
			/// Active mode: opens a listener on the resolved local address and announces it with
			/// PORT. It then sends the transfer command and checks its preliminary reply before
			/// waiting for the server to connect back.
			/// </summary>
			private void OpenActiveData( nsoftware.core.Interop.StringValue command ) {
				nsoftware.core.Interop.ListenSocket cl = null;


				try {
					System.Net.IPAddress cm = nsoftware.core.Interop.AddressResolver.ResolveHost( GetLocalHost() );

					cl = new nsoftware.core.Interop.ListenSocket( 0, 50, cm );
					// The short accept timeout lets the wait loop below regularly recheck
					// IsConnected and PendingError.
					cl.SetTimeout( 100 );

					nsoftware.core.Interop.StringTokenizer cn = new nsoftware.core.Interop.StringTokenizer( nsoftware.core.Interop.StringValue.FromText(cm.ToString()), nsoftware.core.Interop.StringValue.FromText(".") );
					nsoftware.core.Interop.ByteBuilder co = new nsoftware.core.Interop.ByteBuilder();

					while( cn.HasMoreTokens() ) {
						co.Append( nsoftware.core.Interop.StringValue.ToNativeString( nsoftware.core.Interop.StringValue.Concat( cn.NextToken(), nsoftware.core.Interop.StringValue.FromText(",")) ) );
					}

					int cp = cl.GetLocalPort();
					co.Append( (object)(cp/256) ).Append( "," ).Append( (object)(cp%256) );

					SendCommand( nsoftware.core.Interop.StringValue.Concat( nsoftware.core.Interop.StringValue.FromText( "PORT " ), co.ToByteString() ) );

					if( currentOperation == OpPutFile || currentOperation == OpGetFile ) {
						if( !restartOffset.Equals( "0" ) ) {
							SendCommand( nsoftware.core.Interop.StringValue.Concat( nsoftware.core.Interop.StringValue.FromText( "REST " ), restartOffset ) );
						}
					}

					// The command goes out unacknowledged; its reply is read below, before any
					// accept is attempted.
					SendLine( nsoftware.core.Interop.StringValue.Concat( command, nsoftware.core.ComponentBase.NewLine ) );


					OnMessage(  0, command );

					SendCommand( null );
					if( receivedData.StartsWithText("5") ) { 
						throw new CoreException( 142, receivedData );
					}

					// Waits until the server connects, the control link drops, or an error is
					// stored; each accept timeout simply retries.
					while( IsConnected() && PendingError == null ) {
						try {
							Socket cq = cl.Accept();

							// The accepted socket is handed to the new DataConnection.
							dataConnection = new DataConnection( this, cq, LockObject );

							dataConnection.Ticks = base.Ticks;

							dataConnection.RunReceiveLoop();

							break;
						}
						catch( nsoftware.core.Interop.AcceptTimeoutException e ) {
							// no connection request yet....
						}
						catch( IOException e ) {
							throw new CoreException( 142 );
						}
					}
				}
				catch( IOException e ) {
					throw new CoreException( 142 );
				}

				finally {
					// The listener is closed whether or not a connection was accepted; errors
					// while closing are ignored.
					if( cl != null ) {
						try {
							cl.Close();
						}
						catch( IOException e ) {
						}
					}
				}
			}

			/// <summary>
			/// Both branches leave dataConnection set and the transfer command's preliminary reply
			/// already read.
			/// </summary>
			private void OpenDataConnection( nsoftware.core.Interop.StringValue command ) {
				
				if( passiveMode ) {
					OpenPassiveData( command );
				}
				else {
					OpenActiveData( command );
				}
			}

			/// <summary>
			/// Downloads remoteFile; an empty remote name raises error 146 before anything is sent.
			/// </summary>
			private void ReceiveFile() {
				if( remoteFile.Length() == 0 ) {
					throw new CoreException( 146 );
				}

				OpenDataConnection( nsoftware.core.Interop.StringValue.Concat( nsoftware.core.Interop.StringValue.FromText( "RETR " ), remoteFile ) );

				// An empty local path makes StartTransfer deliver the data through transfer events
				// instead of a file.
				dataConnection.filePath = base.filePath;
				try {
					// The restart offset seeds the byte count, so StartTransfer seeks the local
					// file there and progress counts from it. A value that does not parse as a
					// number leaves the count at zero.
					dataConnection.byteCount = long.Parse( nsoftware.core.Interop.StringValue.ToNativeString(restartOffset) );
				}
				catch( Exception e ) {}

				// Both limits are set to 20000 so lines up to that length can be handled on the
				// download.
				dataConnection.SetInBufferSize( 20000 );
				dataConnection.SetMaxLineLength( 20000 );

				dataConnection.StartTransfer();

				// Reads the server's final reply for the transfer after the data connection has
				// finished.
				SendCommand( null );
			}

			/// <summary>
			/// STOU needs no remote name. STOR and APPE require one and raise error 146 without it.
			/// </summary>
			private void SendFile( int operation ) {
				nsoftware.core.Interop.StringValue cl = null;
				
				if( operation == OpStoreUnique ) {
					cl = nsoftware.core.Interop.StringValue.FromText("STOU");
				}
				else {
					if( remoteFile.Length() == 0 ) {
						throw new CoreException( 146 );
					}

					if( operation == OpPutFile ) {

						cl = nsoftware.core.Interop.StringValue.Concat( nsoftware.core.Interop.StringValue.FromText( "STOR " ), remoteFile );
					}
					else if ( operation == OpAppendFile ) {
						cl = nsoftware.core.Interop.StringValue.Concat( nsoftware.core.Interop.StringValue.FromText( "APPE " ), remoteFile );
					}
				}

				OpenDataConnection( cl );

				dataConnection.filePath = base.filePath;
				try {
					// The restart offset becomes the upload's starting position, capped at
					// int.MaxValue. A value that does not parse leaves fileOffset unchanged.
					dataConnection.fileOffset = (int) Math.Min( long.Parse( nsoftware.core.Interop.StringValue.ToNativeString(restartOffset) ), int.MaxValue );
				}
				catch( Exception e ) {}

				// The start event is raised here for uploads; downloads raise it from
				// DataConnection.BeginReading.
				OnReadyForData();

				try {

					dataConnection.SetOutBufferSize( 20000 );

					((ConnectionBase)dataConnection).ReadFile( 2, transferMode == TraceError );
				}
				finally {
					// The data connection is closed and dropped even if reading the file fails, so
					// the server sees the end of the data before the final reply is read below.
					try {
						((SocksClient)dataConnection).OpenOrClose(false);
					}
					catch( CoreException e ) {
					}

					dataConnection = null;
				}

				SendCommand( null );

				OnTransferEnd();
			}

			/// <summary>
			/// Listings are read as text: binary mode is switched to ASCII for the listing and
			/// switched back in the finally block, even if opening the listing fails. NLST or LIST
			/// carries remoteFile as its argument only when one is set. The final reply is read
			/// after the mode is restored.
			/// </summary>
			private void ListDirectory( int operation ) {
				bool cm = transferMode == TraceVerbose;

				try {
					if( cm ) {
						SetTransferMode( TraceError );
					}

					int cn = operation;

					switch( cn ) {
						case OpListNames :
							OpenDataConnection( nsoftware.core.Interop.StringValue.Concat( nsoftware.core.Interop.StringValue.FromText( "NLST" ),
								remoteFile.Length() > 0 ? nsoftware.core.Interop.StringValue.Concat( nsoftware.core.Interop.StringValue.FromText( " " ),
								remoteFile ) : nsoftware.core.ComponentBase.EmptyBuffer ) );
							// BeginMode blocks while it delivers each received line to NotifyData
							// and returns when the listing ends.
							dataConnection.BeginMode( ListModeNames );
							break;

						case OpListDetails :
							OpenDataConnection( nsoftware.core.Interop.StringValue.Concat( nsoftware.core.Interop.StringValue.FromText( "LIST" ),
								remoteFile.Length() > 0 ? nsoftware.core.Interop.StringValue.Concat( nsoftware.core.Interop.StringValue.FromText( " " ),
								remoteFile ) : nsoftware.core.ComponentBase.EmptyBuffer ) );
							dataConnection.BeginMode( ListModeDetails );
							break;
					}
				}
				finally {
					if( cm ) {
						SetTransferMode( TraceVerbose );
					}
				}

				SendCommand( null );
			}

			/// <summary>
			/// Opens the control connection and reads the server greeting only when not yet
			/// connected. USER and PASS are sent only when non-empty, and the stored transfer mode
			/// is then re-sent as a TYPE command.
			/// </summary>
			private void DoConnect() {
				if( !IsConnected() ) {
					OnMessage( 2, nsoftware.core.Interop.StringValue.FromText("Connecting to FTP server.") );

					RunReceiveLoop();

					SendCommand( null );
				}

				if( userName.Length() > 0 ) {
					SendCommand( nsoftware.core.Interop.StringValue.Concat( nsoftware.core.Interop.StringValue.FromText( "USER " ), userName ) );
				}

				if( password.Length() > 0 ) {
					SendCommand( nsoftware.core.Interop.StringValue.Concat( nsoftware.core.Interop.StringValue.FromText( "PASS " ), password ) );
				}

				SetTransferMode( transferMode );

			}

			/// <summary>
			/// Sends QUIT. The socket is closed in the finally block even when QUIT fails or gets
			/// an error reply.
			/// </summary>
			private void DoDisconnect() {
				if( IsConnected() ) {
					try {
						OnMessage( 2, nsoftware.core.Interop.StringValue.FromText("Forcing disconnection from FTP server.") );
						SendCommand( nsoftware.core.Interop.StringValue.FromText("QUIT") );
					}
					finally {
						((SocksClient)this).OpenOrClose(false);
					}
				}
			}

			public void SendRawCommand( nsoftware.core.Interop.StringValue command) {
				// Null becomes an empty command; the reply is judged by SendCommand like any other
				// reply.
				rawCommand = command != null ? command : nsoftware.core.ComponentBase.EmptyBuffer;
				Execute( OpSendRaw );
			}

			/// <summary>
			/// Cancels the control connection and any open data connection under the lock; Execute
			/// runs this directly for OpReset, without the busy check.
			/// </summary>
			internal void CancelOperation() {
				nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
				try {
					base.CancelOperation();
					if( dataConnection != null ) {
						dataConnection.CancelOperation();
					}
				}
				finally {
					nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
				}
			}

			/// <summary>
			/// Returns the running operation code, or 0 when idle.
			/// </summary>
			public int GetState() {
				int cl = currentOperation;

				return( cl );
			}

			public void RunOperation( int operation ) {
				Execute( operation );
			}

			
			/// <summary>
			/// Runs one operation. The busy check and the automatic connect happen under the lock,
			/// and the command sequence runs outside it. Errors are stored in PendingError and
			/// rethrown during clean-up. For example, calling GetFile while disconnected enters
			/// Execute(OpConnect), which connects and restores 0; then currentOperation becomes 4
			/// and the download runs.
			/// </summary>
			private void Execute( int operation ) {

				if( operation == OpReset ) {
					CancelOperation();
				}
				else {

					// Saved so the finally block can restore it; for a nested call this is the
					// outer operation's code.
					int cm = currentOperation;

					nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
					try {
						// Error 143 when busy, except for TYPE changes, which listings and
						// connects issue in the middle of other operations.
						if( currentOperation != 0 && operation != OpSetAsciiType && operation != OpSetBinaryType ) {
							throw new CoreException( 143 );
						}

						ResetTicks();

						// Any operation other than connect or disconnect first connects through a
						// nested Execute, while currentOperation still holds its saved value.
						if( !IsConnected() && operation != OpConnect && operation != OpDisconnect ) {
							Execute( OpConnect );
						}

						currentOperation = operation;
					}
					finally {
						nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
					}

					try {
						int cp = operation;

						switch( cp ) {
		
							case OpAbort :
								SendCommand( nsoftware.core.Interop.StringValue.FromText("ABOR") );
							break;

							case OpConnect :
								DoConnect();
							break;
		
							case OpDisconnect :
								DoDisconnect();
							break;
		
							case OpGetFile :
								ReceiveFile();
							break;

							case OpPutFile :
							case OpAppendFile :
							case OpStoreUnique :
								SendFile( operation );
							break;
		
							case OpDeleteFile :
								SendCommand( nsoftware.core.Interop.StringValue.Concat( nsoftware.core.Interop.StringValue.FromText( "DELE " ), remoteFile ) );
							break;
		
							case OpRenameFile :
								SendCommand( nsoftware.core.Interop.StringValue.Concat( nsoftware.core.Interop.StringValue.FromText( "RNFR " ), remoteFile ) );
								SendCommand( nsoftware.core.Interop.StringValue.Concat( nsoftware.core.Interop.StringValue.FromText( "RNTO " ), renameTo ) );
							break;
		
							case OpListNames :
							case OpListDetails :
								ListDirectory( operation );
							break;
		
							case OpMakeDirectory :
								SendCommand( nsoftware.core.Interop.StringValue.Concat( nsoftware.core.Interop.StringValue.FromText( "MKD " ), remoteFile ) );
							break;
		
							case OpRemoveDirectory :
								SendCommand( nsoftware.core.Interop.StringValue.Concat( nsoftware.core.Interop.StringValue.FromText( "RMD " ), remoteFile ) );
							break;
		
							case OpSetAsciiType :
								SendCommand( nsoftware.core.Interop.StringValue.FromText("TYPE A") );
							break;
		
							case OpSetBinaryType :
								SendCommand( nsoftware.core.Interop.StringValue.FromText("TYPE I") );
							break;
		
							case OpChangeDirectory :
								if( currentDirectory.Equals( ".." ) ) {
									SendCommand( nsoftware.core.Interop.StringValue.FromText("CDUP") );
								}
								else {
									SendCommand( nsoftware.core.Interop.StringValue.Concat( nsoftware.core.Interop.StringValue.FromText( "CWD " ), currentDirectory ) );
								}
							break;
		
							case OpPrintWorkingDirectory :
								SendCommand( nsoftware.core.Interop.StringValue.FromText("PWD") );
							break;
		
							case OpSendRaw :
								SendCommand( rawCommand );
							break;
						}

					}
					catch( CoreException e ) {
						// stash the exception for now; it is thrown below after clean-up
						if( PendingError == null ) {
							PendingError = e;
						}
					}
					finally {
						nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
						try {
							// Restores the previous code, closes and drops any leftover data
							// connection, and ignores close errors so the stored error is what
							// gets thrown.
							currentOperation = cm;
							try {
								if( dataConnection != null ) {
									((SocksClient)dataConnection).OpenOrClose(false);
								}
							}
							catch( CoreException e ) {}

							dataConnection = null;

							if( PendingError != null ) {

								// For error code 201 the control connection is also passed to
								// StartConnection(false, 0L), with its errors ignored, before the
								// stored error is thrown.
								if( PendingError.GetCode() == 201 ) {
									try {
										((SocksClient)this).StartConnection( false, 0L );
									}
									catch( CoreException e ) {}
								}

								throw PendingError;
							}
						}
						finally {
							nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
						}
					}
				}
			}

			/// <summary>
			/// Direction 0 is used for sent commands, 1 for received reply lines and 2 for status
			/// text. Like the other events, it is suppressed once an error is pending.
			/// </summary>
			public virtual void OnMessage( int direction, nsoftware.core.Interop.StringValue message ) {
				nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
				try {
					if( PendingError == null && eventSink != null ) {
						eventSink.OnPITrail( direction, message );
					}
				}
				finally {
					nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
				}
			}

			public virtual void OnReadyForData() {
				nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
				try {
					if( PendingError == null && eventSink != null ) {
						eventSink.OnStartTransfer();
					}
				}
				finally {
					nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
				}
			}

			/// <summary>
			/// count is the running byte total kept by DataConnection, including any restart
			/// offset.
			/// </summary>
			public override void OnPacket( int count, byte[] data ) {
				if( PendingError == null && eventSink != null ) {
					eventSink.OnTransfer( count, data );
				}
			}

			public virtual void OnTransferEnd() {
				nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
				try {
					if( PendingError == null && eventSink != null ) {
						eventSink.OnEndTransfer();
					}
				}
				finally {
					nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
				}
			}

			public virtual void OnListEntry( nsoftware.core.Interop.StringValue dirEntry, nsoftware.core.Interop.StringValue fileName, bool isDir, int fileSize, nsoftware.core.Interop.StringValue fileTime ) {
				if( PendingError == null && eventSink != null ) {
					eventSink.OnDirList( dirEntry, fileName, isDir, fileSize, fileTime );
				}
			}

			/// <summary>
			/// A null error is reported as code 0 with the text "OK".
			/// </summary>
			public override void NotifyError( CoreException error ) {
				if( PendingError == null && eventSink != null ) {
					if( error != null ) {
						eventSink.OnError( error.GetCode(), error.GetDescription() );
					}
					else {
						eventSink.OnError( 0, nsoftware.core.Interop.StringValue.FromText("OK") );
					}
				}
			}

		} // end class FtpClient
	} // end namespace core
} // end namespace nsoftware

//
// DataConnection class (handling the transfer connection)
//

namespace nsoftware {
	namespace core {

		/// <summary>
		/// Data channel for one transfer or listing. mode decides whether each received chunk goes
		/// to a file, goes out as transfer events, or is treated as a listing line.
		/// </summary>
		internal class DataConnection : ConnectionBase {

			private const int ModeIdle = 0;
			private const int ModeTransfer = 1;
			private const int ModeListNames = 2;
			private const int ModeListDetails = 3;

			/// <summary>
			/// True when a local file path is set, so downloaded data is written to disk instead of
			/// passed to events.
			/// </summary>
			private bool writeToFile = false;
			private FtpClient owner = null;
			/// <summary>
			/// Running total of received bytes; ReceiveFile seeds it with the restart offset so
			/// file position and progress both start there.
			/// </summary>
			internal long byteCount = 0;
			private int mode = ModeIdle;

			/// <summary>
			/// Used for passive mode, where the destination is set later by OpenPassiveData; the
			/// timeout is copied from the client.
			/// </summary>
			internal DataConnection( FtpClient client, Object context ) : base( null, context ) {
				owner = client;
				// Nothing is read until BeginReading turns receiving on.
				SetAcceptData( false );

				SetTimeout( ((OperationContext)client).Timeout );
			}

			/// <summary>
			/// Used for active mode, wrapping the socket the client's listener accepted.
			/// </summary>
			internal DataConnection( FtpClient client, Socket acceptedSocket, Object context ) : base( null, acceptedSocket, context ) {
				owner = client;
				// Nothing is read until BeginReading turns receiving on.
				SetAcceptData( false );

				SetTimeout( ((OperationContext)client).Timeout );
			}

			/// <summary>
			/// Turns receiving on, raises the start event, then blocks in CompleteTransfer until
			/// the data has been read.
			/// </summary>
			private void BeginReading() {
				SetAcceptData( true );
				owner.OnReadyForData();
				
				CompleteTransfer();
			}

			internal void StartTransfer() {
				try {
					// A non-empty local path means the download goes to that file, positioned at
					// byteCount.
					writeToFile = base.filePath.Length() != 0;

					if( writeToFile ) {
						OpenFile();

						SeekFile( (long)byteCount );
					}

					mode = ModeTransfer;

					// In ASCII mode data is split into CRLF-terminated lines, and NotifyData adds
					// CRLF back after each completed line. Binary mode uses an empty pattern, so
					// chunks pass through as received.
					SetEol( owner.transferMode == FtpClient.TraceError ? nsoftware.core.ComponentBase.CrLfPattern : nsoftware.core.ComponentBase.EmptyBytes );

					BeginReading();
				}
				finally {
					// The file is closed even when the transfer fails.
					CloseFile();
				}
			}

			/// <summary>
			/// Listings are always split at CRLF so each line arrives as one NotifyData call.
			/// </summary>
			internal void BeginMode( int listMode ) {
				mode = listMode;

				SetEol( nsoftware.core.ComponentBase.CrLfPattern );

				BeginReading();
			}

			/// <summary>
			/// Blocks until the data connection ends, then raises the end-of-transfer event; this
			/// covers downloads and listings.
			/// </summary>
			private void CompleteTransfer() {
				RunBlockingLoop();

				owner.OnTransferEnd();
			}

			/// <summary>
			/// Called for each received chunk or line; lineComplete marks a line that ended with
			/// the CRLF pattern.
			/// </summary>
			public override void NotifyData( byte[] data, bool lineComplete ) {

				switch( mode ) {

					case ModeIdle :
					break;

					case ModeTransfer :
						// The total counts the chunk and, for a completed line, also the CRLF
						// pattern. For example, with a restart offset of 100 and a complete 3-byte
						// line, the total becomes 103 and then 103 plus the pattern length.
						byteCount += data.Length;

						try {
							if( writeToFile ) {
								// With a file, CRLF is written after each completed line and the
								// event carries only the count. Without a file, the data is passed
								// on, followed by a separate CRLF packet for each completed line.
								WriteToFile( data, lineComplete ? nsoftware.core.ComponentBase.CrLfBytes : nsoftware.core.ComponentBase.EmptyBytes );
								if( lineComplete ) {
									byteCount += nsoftware.core.ComponentBase.CrLfPattern.Length;
								}

								((ConnectionBase)owner).OnPacket( (int)byteCount, nsoftware.core.ComponentBase.EmptyBytes );
							}
							else {
								((ConnectionBase)owner).OnPacket( (int)byteCount, data );
								if( lineComplete ) {
									byteCount += nsoftware.core.ComponentBase.CrLfPattern.Length;
									((ConnectionBase)owner).OnPacket( (int)byteCount, nsoftware.core.ComponentBase.CrLfPattern );
								}
							}
						}
						catch( CoreException e ) {

							// A failure here is reported to the owner, and this connection is
							// passed to StartConnection(false, 0L); errors from that call are
							// ignored.
							owner.NotifyError( e );

							try {
								((SocksClient)this).StartConnection( false, 0L );
							}
							catch( CoreException e2 ) {
							}

						}
					break;

					case ModeListNames :
						// Name listings report the whole line as the entry, with an empty file
						// name, not a directory, size 0 and an empty time.
						owner.OnListEntry( nsoftware.core.MimeHeaderCodec.ToAsciiString( data ), nsoftware.core.ComponentBase.EmptyBuffer, false, 0, nsoftware.core.ComponentBase.EmptyBuffer );
					break;

					case ModeListDetails :
						ExtractBody( nsoftware.core.MimeHeaderCodec.ToAsciiString( data ) );
					break;

				}
			}
			

			/// <summary>
			/// Parses one detailed listing line into name, directory flag, size and time text, and
			/// always reports an entry once parsing starts. Lines beginning with "total" are
			/// skipped without an entry. Parsing stops at the first failure, and the finally block
			/// then reports whatever fields were filled, so a malformed or empty line still yields
			/// an entry with defaults.
			/// </summary>
			internal void ExtractBody( nsoftware.core.Interop.StringValue line ) {

				if( line.StartsWithText("total") ) {
					return;
				}

				nsoftware.core.Interop.StringValue cl = nsoftware.core.Interop.StringValue.FromText("");
				nsoftware.core.Interop.StringValue cm = nsoftware.core.Interop.StringValue.FromText("");
				nsoftware.core.Interop.StringValue cn;

				int co = 0;
				bool cp = false;

				try {

					nsoftware.core.Interop.StringTokenizer cq = new nsoftware.core.Interop.StringTokenizer( line );
					nsoftware.core.Interop.ByteBuilder cr;
					char cs = line.CharAt(0);

					// A line starting with a digit: its first two tokens form the time text, and
					// the third is either <DIR> or a size whose non-digit characters are dropped,
					// so 1,234 gives 1234.
					if( cs >= '0' && cs <= '9' ) {
						cm = nsoftware.core.Interop.StringValue.Concat(
							nsoftware.core.Interop.StringValue.Concat( cq.NextToken(), nsoftware.core.Interop.StringValue.FromText(" ") ), cq.NextToken() );

						cn = cq.NextToken();

						cp = cn.EqualsIgnoreCase( "<DIR>" );

						if( !cp ) {

							cr = new nsoftware.core.Interop.ByteBuilder();

							int ct = cn.Length();

							for( int cu = 0; cu < ct; cu++ ) {
								cs = cn.CharAt( cu );

								if( cs >= '0' && cs <= '9' ) {
									cr.Append( cs );
								}
							}

							
							co = int.Parse( nsoftware.core.Interop.StringValue.ToNativeString(cr.ToByteString()) );
						}
					}
					else {

						// Otherwise the first character gives the directory flag ('d'). Three
						// tokens are skipped, and the size is found in the fourth or fifth token
						// depending on which tokens parse as numbers.
						cp = cs == 'd';

						cq.NextToken();
						cq.NextToken();
						cq.NextToken();
						
						cn = cq.NextToken();
						
						try {
							
							co = int.Parse( nsoftware.core.Interop.StringValue.ToNativeString(cn) );
							cm = cq.NextToken();
							
							try {
								// If the token after a numeric one is also numeric, the fourth was a
								// numeric group and this is the size; the date text follows it.
								co = int.Parse( nsoftware.core.Interop.StringValue.ToNativeString(cm) );
								cm = cq.NextToken();
							}
							catch( Exception e ) {}
						}
						catch( Exception e ) {
							// A non-numeric fourth token is taken as a group name, so the size is
							// the next token and the time text starts after it.
							try {
								co = int.Parse( nsoftware.core.Interop.StringValue.ToNativeString(cq.NextToken()) );
							}
							catch( Exception e2 ) {}

							cm = cq.NextToken();
						}
						
						// Two more tokens are appended, so the time text is three tokens joined by
						// spaces.
						cm = nsoftware.core.Interop.StringValue.Concat( cm, nsoftware.core.Interop.StringValue.Concat(
							nsoftware.core.Interop.StringValue.FromText( " " ), cq.NextToken() ) );

						cm = nsoftware.core.Interop.StringValue.Concat( cm, nsoftware.core.Interop.StringValue.Concat(
							nsoftware.core.Interop.StringValue.FromText( " " ), cq.NextToken() ) );
					}
					
					// The name is the next token, joined with what NextTokenWithDelims returns
					// when tokens remain.
					cl = nsoftware.core.Interop.StringValue.Concat( cq.NextToken(), cq.HasMoreTokens() ? cq.NextTokenWithDelims( nsoftware.core.Interop.StringValue.FromText("") ) : nsoftware.core.ComponentBase.EmptyBuffer );
				}
				catch( Exception e ) { return; }
				finally {
					owner.OnListEntry( line, cl, cp, co, cm );
				}
			}
			/// <summary>
			/// Passes only the running count to the owner, with empty data, so progress events
			/// carry no bytes.
			/// </summary>
			public override void OnPacket(int count, byte[] data) 
			{
				((ConnectionBase)owner).OnPacket( count, nsoftware.core.ComponentBase.EmptyBytes );
			}

		} // end class DataConnection
	} // end namespace core
} // end namespace nsoftware
