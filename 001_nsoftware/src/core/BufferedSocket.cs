/*
 * Manages one TCP connection for a component. It resolves the remote and local hosts with
 * Dns.BeginResolve, then either connects with BeginConnect or adopts a socket that is already
 * connected. After that it keeps one asynchronous receive outstanding into a circular byte buffer.
 * ProcessReceived cuts that buffer into pieces ending at the terminator, or into chunks of at most
 * bufferSize bytes, and hands each to OnDataReceived; subclasses such as ServerConnection override
 * the virtual On* hooks. Sends are synchronous; after a short write, a zero-byte BeginSend
 * callback waits for writability and sets sendReady, and callbacks take LockObject before changing
 * shared state.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace nsoftware.core 
{
	//
	// Base class for socket connections: it resolves hosts, connects,
	// buffers incoming data and sends outgoing data.
	//
	internal class BufferedSocket : OperationContext
	{
		// This is the state "variable" for sending.  It indicates whether
		// we wait for completion or return at once.
		private int mode = BlockingMode;
		private const int BlockingMode = 0;
		/// <summary>
		/// NonBlockingMode is chosen by Activate when its start time is 0 and by SendNonBlocking,
		/// and SendBlocking switches back to it in its finally block.
		/// </summary>
		private const int NonBlockingMode = 1;

		#region Attribute properties

		/// <summary>
		/// Null means closed or never opened; the host and port setters throw while it is set.
		/// </summary>
		private SocketProxy socket = null;	// The connection we're using

		/// <summary>
		/// Socket given to the constructor; CreateSocket wraps it instead of making a new one, and
		/// treats it as already accepted when it is connected.
		/// </summary>
		private Socket initialSocket;
		/// <summary>
		/// A fresh object per SetRemoteHost call, so a callback from an earlier lookup carries a
		/// different state and OnRemoteResolved ignores it.
		/// </summary>
		private object remoteResolveState = null; // the "state" -- e.g. for cancelling a DNS
		/// <summary>
		/// Set by IPAddress.Parse or by OnRemoteResolved; CreateSocket refuses to connect while it
		/// is null.
		/// </summary>
		private IPAddress remoteAddress = null;

		private string remoteHost = "";
		private int remotePort = 0;

		private object localResolveState = null; // Same as remoteResolveState but for local host.
		private IPAddress localAddress = null;		// Same as remoteAddress but for local host.

		private string localHost = "";
		private int localPort = 0; // Local port

		/// <summary>
		/// These option values are always stored; the setters apply them at once only when
		/// connected, otherwise ConfigureSocket applies them after the connect.
		/// </summary>
		private int receiveBufferSize = 2048;			// ReceiveBufferSize
		private int sendBufferSize = 2048;			// SendBufferSize
		private byte[] terminator = ComponentBase.EmptyBytes;		// Read data until this string is received.
		private int bufferSize = 2048;			// The maximum amount of data collected
										// before the above string is found.
										// Larger amounts are delivered in
										// pieces of this size.

		private byte[] buffer;
		private bool receiveEnabled = true;
		/// <summary>
		/// bufferStart is the first unread byte, bufferEnd is one past the last received byte, and
		/// scanPosition is where the terminator search resumes; all three index buffer and wrap
		/// with WrapIndex. The buffer is empty when bufferStart equals bufferEnd, so
		/// GetAvailableSpace keeps one byte free to stop a full buffer from looking empty.
		/// </summary>
		private int bufferStart;
		private int scanPosition;
		private int bufferEnd;
		/// <summary>
		/// When true, CloseSocket shuts down both directions before closing, and the Linger option
		/// gets a time of 100 seconds instead of 0.
		/// </summary>
		private bool linger = true;
		private bool keepAlive = true;
		/// <summary>
		/// Gate for BeginReceive, cleared when a receive is issued and set again by
		/// OnConnectCompleted or by a receive that got data, so at most one receive is outstanding.
		/// </summary>
		private bool canReceive;
		/// <summary>
		/// Bytes sent by the latest SendCore call; SendCore resets it to 0 first.
		/// </summary>
		private int transferredCount;
		/// <summary>
		/// Only made for a socket that was already connected; the first completed receive marks it
		/// completed and drops it.
		/// </summary>
		private CompletionWaiter waiter;
		/// <summary>
		/// False from a short write until OnSendCompleted finds the socket writable; SendCore sends
		/// nothing while it is false.
		/// </summary>
		private bool sendReady = true;
		/// <summary>
		/// Delegates built once in the constructor and reused for every asynchronous call.
		/// </summary>
		private AsyncCallback remoteResolveCallback;
		private AsyncCallback localResolveCallback;
		private AsyncCallback connectCallback;
		private AsyncCallback receiveCallback;
		private AsyncCallback sendCallback;

		#endregion
		#region Ctor

		/// <summary>
		/// The buffer gets one byte more than bufferSize because one slot always stays free, so a
		/// full bufferSize of unread data still fits.
		/// </summary>
		internal BufferedSocket( Socket socketToUse, Object lockObject ):base(lockObject)
		{
			initialSocket = socketToUse;
			buffer = new byte[bufferSize + 1];
			remoteResolveCallback = new AsyncCallback(this.OnRemoteResolved);
			localResolveCallback = new AsyncCallback(this.OnLocalResolved);
			connectCallback = new AsyncCallback(this.OnConnectCompleted);
			receiveCallback = new AsyncCallback(this.OnReceiveCompleted);
			sendCallback = new AsyncCallback(this.OnSendCompleted);
		}
		#endregion

		/// <summary>
		/// Set from socket.Connected() when the connect completes and cleared by CreateSocket;
		/// IsConnected also needs socket to be non-null, so closing does not have to reset it.
		/// </summary>
		private bool connected = false;

		#region Public Method Support

		internal bool IsClosed() 
		{
			return (socket == null);
		}

		// 
		// Parameter:  a Socket or a SocketProxy.

		internal void AttachSocket(Object source)
		{
			// An argument of any other type, null included, leaves socket unchanged.
			if (source is Socket) 
			{
				socket = new SocketProxy ((Socket)source);
			} 
			else if (source is SocketProxy) 
			{
				socket = (SocketProxy)source;
			}
		}

		internal void AttachSocket( SocketProxy source )
		{
			socket = source;
		}

		internal Object GetSocketHandle()
		{
			return socket.innerSocket;
		}

		internal SocketProxy GetSocket()
		{
			return socket;
		}

		public nsoftware.core.Interop.StringValue GetRemoteAddress()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				// Returns the "remote" IP address to which the object is connected.
				if ((socket != null) && socket.Connected())
				{ 
					try 
					{
						// The peer address comes from the live endpoint, so after a connect to a
						// name this is the resolved address; failures are wrapped in
						// CoreException.
						return nsoftware.core.Interop.StringValue.FromText (((IPEndPoint) socket.RemoteEndPoint()).Address.ToString());
					} 
					catch (Exception e) 
					{
						throw new CoreException (e);
					}
				} 
				else 
				{
					// When not connected, the configured remoteHost text is returned as given,
					// which may be a host name or empty.
					return nsoftware.core.Interop.StringValue.FromText (remoteHost);
				}
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}

		internal void SetRemoteHost( string host )
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				// Sets a remote IP address or host name to connect to.
				if (socket == null) 
				{
					// The new state object makes a lookup still running for an earlier host be
					// ignored, and clearing remoteAddress keeps CreateSocket from using the old
					// result.
					remoteResolveState = new Object();
					remoteAddress = null;
					remoteHost = host == null ? "" : host;
			
					// An empty or null host leaves no address, so a later open fails with error
					// 102 in CreateSocket.
					if (remoteHost.Length == 0) 
					{
						return;
					}
			
					// We have to check for IP addresses manually.
			
					try 
					{
						// A literal IPv4 or IPv6 address is used directly without DNS; anything
						// that fails to parse falls through to the lookup.
						remoteAddress = IPAddress.Parse (remoteHost);
						return;
					} 
					catch (FormatException) 
					{ 
					}

					// Cleared so that only an error from this lookup can end the wait below.
					PendingError = null;

					// OK really look it up.
					Dns.BeginResolve( remoteHost, remoteResolveCallback, remoteResolveState );

					// The loops end only when OnRemoteResolved stores an address or PendingError.
					// start is the current time in milliseconds, since a tick is 100 nanoseconds.
					if (Timeout > 0)
					{
						long start = DateTime.Now.Ticks / 10000;

						while ((remoteAddress == null) && (PendingError == null)) 
						{
							ReportElapsedTime(start);
						}
					} 
					else 
					{
						while ((remoteAddress == null) && (PendingError == null)) 
						{
							ReportProgress(100);
						}
					} 
				} 
				else 
				{
					// Error 101: the remote host cannot change while a socket exists.
					throw new CoreException (101);
				}
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}	
	
		internal void OnRemoteResolved( IAsyncResult result )
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				// A result whose state is not the current token belongs to an outdated
				// SetRemoteHost call.
				if (result.AsyncState != remoteResolveState) 
				{
					return;
				}

				try 
				{
					// Only the first returned address is used; an empty list throws, and that is
					// stored as PendingError like any lookup failure.
					remoteAddress = Dns.EndResolve( result ).AddressList[0];
				} 
				catch (Exception e) 
				{ 
					PendingError = new CoreException (e);
				}
				nsoftware.core.Interop.ThreadLockHelper.Pause( LockObject );
				// Clearing the token makes any later callback for this lookup fail the check
				// above.
				remoteResolveState = null;
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}


		internal int GetRemotePort()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				// Returns the "remote" port number to which the object is connected.
				if ((socket != null) && socket.Connected()) 
				{ 
					try 
					{
						return ((IPEndPoint) socket.RemoteEndPoint()).Port;
					} 
					catch (Exception e) 
					{
						throw new CoreException (e);
					}
				} 
				else 
				{
					// When not connected, the configured port is returned even if it was never
					// used.
					return remotePort;
				}
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}


		internal void SetRemotePort( int port )
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				// Sets a remote (destination) port to which to connect the object.
				if (socket == null) 
				{
					remotePort = port;
				} 
				else 
				{ 
					// Error 100 while a socket exists; CreateSocket reads the port only when it
					// connects.
					throw new CoreException (100);
				}
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}


		// 
		// This method returns a dotted-quad IP address.
		//
		internal string GetLocalAddress()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				if ((socket != null) && socket.Connected()) 
				{
					try 
					{
						// If reading the endpoint fails, control falls through to the machine host
						// name below.
						return ((IPEndPoint) socket.LocalEndPoint()).Address.ToString();
					} 
					catch (Exception) 
					{ 
						// Do nothing.  We will try below.
					}
				} 
				else if (localHost.Length > 0) 
				{
					// When not connected, localHost is returned as configured, so the result can
					// be a name rather than a dotted-quad address.
					return localHost;
				}

				// Default to this machine's host name.
				return Dns.GetHostName();
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}


		// Sets an IP address or host name to connect through (bind to).
		internal void SetLocalHost( string host )
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				if (socket == null) 
				{
					localAddress = null;
					// Same token scheme as SetRemoteHost, checked by OnLocalResolved.
					localResolveState = new Object();
					localHost = host == null ? "" : host;

					// An empty host means no local address; CreateSocket then binds only if
					// localPort is nonzero.
					if (localHost.Length == 0) 
					{
						return;
					}

					try 
					{
						localAddress = IPAddress.Parse (localHost);
						return;
					} 
					catch (FormatException)
					{ 
					}

					PendingError = null;

					// OK really look it up.
					Dns.BeginResolve( localHost, localResolveCallback, localResolveState );

					if (Timeout > 0) 
					{
						long start = DateTime.Now.Ticks / 10000;

						while ((localAddress == null) && (PendingError == null)) 
						{
							ReportElapsedTime(start);
						}
					} 
					else 
					{
						while ((localAddress == null) && (PendingError == null)) 
						{
							ReportProgress(100);
						}
					} 
				} 
				else 
				{
					// Error 1119 while a socket exists.
					throw new CoreException (1119);
				}
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}


		internal void OnLocalResolved( IAsyncResult result )
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				if (result.AsyncState != localResolveState) 
				{
					return;
				}

				try 
				{
					// As in OnRemoteResolved, only the first address is kept, and an empty list
					// becomes PendingError.
					localAddress = Dns.EndResolve( result ).AddressList[0];
				} 
				catch (Exception e) 
				{ 
					PendingError = new CoreException (e);
				}
				nsoftware.core.Interop.ThreadLockHelper.Pause( LockObject );
				localResolveState = null;
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}


		internal int GetLocalPort()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				// Returns the "local" port number to which the object is bound.
				if ((socket != null) && socket.Connected()) 
				{ 
					try 
					{
						return ((IPEndPoint) socket.LocalEndPoint()).Port;
					} 
					catch (Exception e) 
					{
						throw new CoreException (e);
					}
				} 
				else 
				{ 
					// When not connected, the configured port is returned; 0 lets the system pick
					// one when the socket is bound or connects.
					return localPort;
				}
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}


		internal void SetLocalPort( int port )
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				if (socket == null) 
				{
					// Sets the "local" port number to which the object is bound.
					localPort = port;
				} 
				else 
				{ 
					// Error 106 while a socket exists.
					throw new CoreException (106);
				}
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}


		protected internal void SetBufferSize( int size )
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				// This is the maximum amount of data which is collected
				// before the terminator is found.  Larger amounts are
				// delivered in pieces of this size.
				//
				bufferSize = size;
				// Takes effect at once on data already buffered; with a smaller size,
				// ProcessReceived may deliver chunks right away. The array itself grows only in
				// BeginReceive.
				ProcessReceived();
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}

		protected internal int GetBufferSize()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				return bufferSize;
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}


		protected internal void SetReceiveBufferSize( int size )
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				// Set the size of the buffer that the API uses to hold incoming data.
				// Larger numbers result in faster downloads, but use more memory.

				if ((socket != null) && socket.Connected()) 
				{
					try 
					{
						// Errors from the option are ignored; the value is still stored, and
						// ConfigureSocket applies it on the next connect.
						socket.SetSocketOption( SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, size );
					} 
					catch 
					{ 
					}
				}

				receiveBufferSize = size;
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}

		protected internal int GetReceiveBufferSize()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				return receiveBufferSize;
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}


		protected internal void SetSendBufferSize( int size )
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				// Set the size of the buffer that the API uses to hold outgoing data.

				if ((socket != null) && socket.Connected()) 
				{
					try 
					{
						// As for the receive buffer, a failure is ignored and the stored value is
						// kept.
						socket.SetSocketOption( SocketOptionLevel.Socket, SocketOptionName.SendBuffer, size );
					} 
					catch 
					{ 
					}
				}

				sendBufferSize = size;
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}

		protected internal int GetSendBufferSize()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				return sendBufferSize;
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}


		protected internal void SetTerminator( byte[] value )
		{
			// Zero length is allowed.
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				terminator = value;
				// Scanning restarts at the first unread byte, because positions already passed
				// were checked against the old terminator.
				scanPosition = bufferStart;
				// Delivers any buffered data that now ends with the new terminator, or all
				// buffered data when the terminator is empty.
				ProcessReceived();
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}

		protected internal byte[] GetTerminator()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				return terminator;
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}


		internal void SetLinger( bool value )
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				// Turns "Linger" on or off.
				//
				// Setting this to false sets the socket's "Linger"
				// option with a linger time of zero.

				if ((socket != null) && socket.Connected()) 
				{
					try
					{				
						// Linger is always enabled; the flag only chooses the time, 100 seconds
						// when true and 0 when false.
						socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Linger, new System.Net.Sockets.LingerOption (true,value? 100 : 0));
					} 
					catch 
					{ 
					}
				}

				// Stored either way, so ConfigureSocket and CloseSocket use it later.
				linger = value;


			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}


		internal bool GetLinger()
		{
			return linger;
		}


		internal void SetKeepAlive( bool value )
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				// Turns keep-alive on or off.
				//
				// If we set this property when we haven't created the socket handle yet
				// we just record it for when we do create the handle.

				if ((socket != null) && socket.Connected()) 
				{
					try 
					{
						// Option errors are ignored here; ConfigureSocket reads the actual value
						// back if setting it fails there.
						socket.SetSocketOption( SocketOptionLevel.Socket, SocketOptionName.KeepAlive, value ? 1 : 0 );
					} 
					catch 
					{ 
					}
				}

				keepAlive = value;

			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}

		internal bool GetKeepAlive()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				return keepAlive;
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}


		internal bool GetReceiveEnabled()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				return receiveEnabled;
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}


		internal void SetReceiveEnabled( bool value )
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				receiveEnabled = value;
				if (value) 
				{
					// Turning delivery back on hands over data held while it was off; turning it
					// off stops ProcessReceived's loop before its next delivery.
					ProcessReceived();
				}
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}

		internal bool IsConnected()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				return ((socket != null) && connected);
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}


		internal bool IsDisconnected()
		{
			return ! IsConnected();
		}

		// 
		// Works in both blocking and non-blocking modes.

		internal void SetOpen( bool open )
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				if (open && (socket != null)) 
				{
					// Opening while a socket exists fails: 104 if it is connected, 1105 if its
					// connect is still pending.
					throw new CoreException (socket.Connected() ? 104 : 1105);
				}

				// A Timeout of zero yields a start of 0, which Activate takes as non-blocking.
				long start = Timeout == 0 ? 0 : System.DateTime.Now.Ticks / 10000;

				// Close requests go through Activate too; with no socket they do nothing.
				Activate( open, start );
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}

		internal void Activate( bool open, long start )
		{
			if (open) 
			{
				// A nonzero start means blocking, so the loop below waits for OnConnectCompleted
				// to set connected.
				mode = start == 0 ? NonBlockingMode : BlockingMode;
				try 
				{
					CreateSocket();
					// Wait until the connection is complete, so that on return from
					// setting, we obey the contract Connected == true.
					if (mode == BlockingMode) 
					{
						// ReportElapsedTime gets the start time in milliseconds on each pass; the
						// loop ends only once IsConnected is true.
						while (!IsConnected())
						{
							ReportElapsedTime(start);
						}
					}
				} 
				catch (CoreException e) 
				{
					// Clean up our mess, then propagate the exception.
					CloseSocket();
					throw e;
				}
			} 
			else 
			{
				if (socket != null) 
				{
					CloseSocket();
					// OnError gets null for a close the caller asked for, unlike a failed receive,
					// which passes its exception.
					OnError(null);
				}
			}
		}

  
		internal void CreateSocket()
		{
			IPEndPoint ep;
      
			// Cleared so HandleError can record the first error of this connect.
			PendingError = null;

			// Every new connection starts with an empty buffer.
			bufferStart = scanPosition = bufferEnd = 0;
			connected = false;

			// With no socket given, a TCP stream socket is made for the address family of
			// remoteAddress, or IPv4 if none is known, so an IPv6 remote gets an IPv6 socket.
			socket = initialSocket is SocketProxy ? (SocketProxy)(object) initialSocket : new SocketProxy(initialSocket == null ? new Socket( remoteAddress != null ? remoteAddress.AddressFamily : AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp ) : initialSocket);

			// An already connected socket, such as one accepted by a listener, needs no connect;
			// instead a background thread runs waiter.WaitForCallback with connectCallback.
			if (socket.Connected()) 
			{
				waiter = new CompletionWaiter( socket, connectCallback );
				Thread td = new Thread( new ThreadStart( waiter.WaitForCallback ) );
				// A socket closed before its first receive completes never releases the waiter;
				// as a background thread it does not keep the process alive.
				td.IsBackground = true;
				td.Start();
			} 
			else 
			{
				if (remoteAddress == null) 
				{
					// Error 102: no remote address was set or resolved.
					throw new CoreException (102);
				}

				try 
				{
					// Binds to localAddress and localPort when a local host was set, to any
					// address on localPort when only a port was set, and not at all otherwise.
					if (localAddress != null)
					{
					    socket.Bind (new IPEndPoint (localAddress, localPort));
					}
					else if (localPort != 0)
					{
						socket.Bind (new IPEndPoint (System.Net.IPAddress.Any, localPort));
					}

					ep = new IPEndPoint (remoteAddress, remotePort);
					// The socket itself is the async state, which OnConnectCompleted compares with
					// the current socket.
					socket.BeginConnect( ep, connectCallback, socket );
				}
				catch (Exception e) 
				{
					// On a bind or connect error, socket is cleared before the wrapped exception
					// reaches Activate.
					socket = null;
					throw new CoreException (e);
				}
			}
		}

		internal void OnConnectCompleted( System.IAsyncResult result )
		{
			// Continuation of Connect.

			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			
			try 
			{
				// A callback for a socket that has since been closed or replaced is ignored.
				if (result.AsyncState != socket) 
				{
					return;
				}

				// EndConnect is called only for a connect that did not finish synchronously.
				if (!result.CompletedSynchronously) 
				{
					try 
					{
						socket.EndConnect( result );
					} 
					catch (Exception e) 
					{
						// HandleError records the error for a blocking open and raises OnClosed
						// with it; then the socket is dropped.
						HandleError( new CoreException (e) );
						socket = null;
						return;
					}
				}

				connected = socket.Connected();

				if (socket.Connected()) 
				{
					// Allows the first receive. ConfigureSocket applies the stored options and
					// raises the open events, and ProcessReceived then issues the first
					// BeginReceive, since the buffer is empty.
					canReceive = true;
					ConfigureSocket();
					ProcessReceived();
				} 
				else 
				{
					// Error 700 when the socket reports not connected after the connect completed.
					HandleError( new CoreException (700) );
				}
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}

  
		//
		// Support routines for incoming data scanning:

		// Advances the scan position and returns true if enough data
		// remains after it to hold the terminator.
		internal bool HasEnoughData(int step)
		{
			// Each search first passes step 0, so scanning resumes exactly where the last one
			// stopped. Example with buffer length 2049, scanPosition 2047, bufferEnd 3 and a
			// two-byte terminator: WrapIndex(3, -2047) gives 5 bytes, which is enough.
			scanPosition = WrapIndex( scanPosition, step );
			return (WrapIndex( bufferEnd, -scanPosition ) >= terminator.Length);
		}


		internal void CopyFromBuffer( byte[] target, int count )
		{
			// This does not advance the buffer positions.
			if (bufferEnd > bufferStart) 
			{
				Array.Copy( buffer, bufferStart, target, 0, count );
			} 
			else 
			{
				// The data may wrap. When count reaches past the array end, the tail is copied
				// first and the rest from index 0; with length 2049, bufferStart 2045 and count
				// 10, that is 4 bytes from 2045 and then 6 from 0.
				if (bufferStart + count <= buffer.Length) 
				{
					Array.Copy( buffer, bufferStart, target, 0, count );
				} 
				else 
				{
					Array.Copy( buffer, bufferStart, target, 0, buffer.Length - bufferStart );
					int rest = count - (buffer.Length - bufferStart);
					Array.Copy( buffer, 0, target, buffer.Length - bufferStart, rest );
				}
			}
		}

		/// <summary>
		/// Wraps only once, so delta must lie within one buffer length either way. A delta of minus
		/// a start index turns an end index into the byte count between them; with length 2049,
		/// WrapIndex(10, -2040) is 19.
		/// </summary>
		internal int WrapIndex( int position, int delta )
		{
			int result = position + delta;

			if (result < 0) 
			{
				result += buffer.Length;
			} 
			else if (result >= buffer.Length) 
			{
				result -= buffer.Length;
			}

			return result;
		}

		// Returns the data up to the terminator, or null if no terminator was found.
		internal byte[] ReadToTerminator()
		{
			// With an empty terminator, data goes out in chunks through ReadFullBuffer instead.
			if (terminator.Length == 0) 
			{
				return (null);
			}

			// After a failed candidate, the scan moves one byte on. When too few bytes remain,
			// scanPosition is left there so the next call resumes without rechecking.
			for (int step = 0; HasEnoughData( step ); step = 1) 
			{
				// This should not move the buffer start.
				int position = scanPosition;
				int matched;
				// Compares terminator bytes from the candidate start, wrapping around the array
				// end.
				for (matched = 0; (matched < terminator.Length) && (buffer[position] == terminator[matched]); position = WrapIndex( position, 1 ), matched++) 
				{
				}
      
				if (matched == terminator.Length) 
				{
					// We have a line to return.
					int length = WrapIndex( position, -bufferStart ) - terminator.Length;
					byte[] line = new byte[length];

					CopyFromBuffer( line, length );
					// ProcessReceived makes this the new bufferStart, so the terminator itself is
					// dropped.
					scanPosition = position;

					return (line);
				}
			}

			return (null);
		}

		internal byte[] ReadFullBuffer()
		{
			// When bufferSize or more bytes are unread and no terminator was found, exactly
			// bufferSize bytes go out as an incomplete piece and the rest stays buffered.
			if (WrapIndex( bufferEnd, -bufferStart ) >= bufferSize) 
			{
				// Return the largest chunk we can return.
				byte[] chunk = new byte[bufferSize];

				CopyFromBuffer( chunk, bufferSize );
				scanPosition = WrapIndex( bufferStart, bufferSize );

				return (chunk);
			} 
			else if ((terminator.Length == 0) && (bufferStart != bufferEnd)) 
			{
				// With no terminator, everything unread is delivered at once.
				int length = WrapIndex( bufferEnd, -bufferStart );
				byte[] chunk = new byte[length];

				CopyFromBuffer( chunk, length );
				scanPosition = bufferEnd;

				return (chunk);
			}

			return (null);
		}

		internal void ProcessReceived()
		{

			// Nothing is delivered before OnConnectCompleted marks the connection.
			if (!connected) 
			{
				return ;
			}

			// Remembers the socket, so the loop stops if a handler closes or replaces it during
			// OnDataReceived.
			Object current = socket;
			byte[] data;

			// Data is only delivered on the worker thread; any other thread
			// just wakes it up.
			if ((base.Worker != null) && (Thread.CurrentThread != base.Worker)) 
			{
				nsoftware.core.Interop.ThreadLockHelper.Pause( LockObject );
				return;
			}

			// Each pass delivers one piece and moves bufferStart to scanPosition; terminated lines
			// take priority over full-size chunks.
			while ((current == socket) && receiveEnabled) 
			{
				if ((data = ReadToTerminator()) != null) 
				{
					bufferStart = scanPosition;
					OnDataReceived( data, true );
				} 
				else if ((data = ReadFullBuffer()) != null) 
				{
					bufferStart = scanPosition;
					OnDataReceived( data, false );
				} 
				else 
				{
					// With nothing left to deliver, another receive is started; BeginReceive does
					// nothing while one is already outstanding.
					if (IsConnected()) 
					{
						BeginReceive();
					}

					return ;
				}
			}
		}

		/// <summary>
		/// Returns the contiguous free space from bufferEnd, one byte less where filling it would
		/// make bufferEnd meet bufferStart. With length 2049, start 0 and end 100 give 2049 - 100 -
		/// 1 = 1948; start 500 and end 100 give 399.
		/// </summary>
		internal int GetAvailableSpace()
		{
			int space;

			if (bufferEnd >= bufferStart) 
			{
				space = buffer.Length - bufferEnd;
				if (bufferStart == 0) 
				{
					space--;
				}
			} 
			else 
			{
				space = bufferStart - bufferEnd - 1;
			}

			return space;
		}

		internal void BeginReceive()
		{
			// Only one receive may be outstanding at a time.

			if (!canReceive) 
			{
				return ;
			}

			canReceive = false;

			// Grows the array after SetBufferSize raised bufferSize past its capacity; for
			// example, a 2049-byte buffer with bufferSize 4096 becomes 4097 bytes.
			if (buffer.Length + 1 < bufferSize) 
			{
				// Grow the buffer, keeping the unread data.
				byte[] newBuffer = new byte[bufferSize + 1];
				// Data that does not wrap keeps its indexes, so bufferStart, scanPosition and
				// bufferEnd stay valid.
				if (bufferStart <= bufferEnd)
				{
					Array.Copy( buffer, bufferStart, newBuffer, bufferStart, bufferEnd - bufferStart );
				}
				else
				{
					// Wrapped data is moved in order to the front of the new array, and the
					// terminator scan starts over at the first unread byte.
					int tailLength = buffer.Length - bufferStart;
					Array.Copy (buffer, bufferStart, newBuffer, 0, tailLength);
					Array.Copy (buffer, 0, newBuffer, tailLength, bufferEnd);

					bufferStart = 0;
					scanPosition = 0;
					bufferEnd += tailLength;
				}

				buffer = newBuffer;
			}

			try 
			{
				// Reads only into the contiguous free space; the socket is the state that
				// OnReceiveCompleted checks.
				socket.BeginReceive( buffer, bufferEnd, GetAvailableSpace(), SocketFlags.None, receiveCallback, socket );
			} 
			catch (Exception e) 
			{
				// The failure is reported, then the connection is closed; errors from closing are
				// ignored.
				OnFailure( new CoreException (e) );

				try 
				{
					Activate( false, 0 );
				} 
				catch 
				{ 
				}
			}
		}

		internal void OnReceiveCompleted( IAsyncResult result )
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				if (result.AsyncState != socket) 
				{
					return;
				}

				// The first receive on an adopted socket ends the waiter that CreateSocket
				// started.
				if (waiter != null) 
				{
					waiter.Completed = true;
					waiter = null;
				}

				int received = 0;
				CoreException error = null;

				try 
				{
					received = socket.EndReceive( result );
				} 
				catch (Exception e) 
				{
					error = new CoreException (e);
				}
		
				// A positive count extends the buffered data and allows the next receive. Zero
				// means the peer closed, and an exception also leaves received at 0.
				if (received > 0) 
				{
					bufferEnd = WrapIndex( bufferEnd, received );
					canReceive = true;
					ProcessReceived();
				} 
				else 
				{
					// Clearing the terminator makes ProcessReceived hand over everything still
					// buffered before the close. canReceive stays false, so no new receive starts.
					SetTerminator( ComponentBase.EmptyBytes );
			
					// Checked again because a data handler may have closed the socket meanwhile.
					if (result.AsyncState == socket) 
					{
						CloseSocket();
						// error is null when the peer closed normally.
						OnError( error );
					}
				}
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}

		private void CloseSocket()
		{
			try 
			{
				// Shutdown runs only when linger is on; failures here and in closing are reported
				// through OnFailure, not thrown.
				if( linger )
				{
					socket.Shutdown( SocketShutdown.Both );
				}
			} 
			catch (Exception e) 
			{
				OnFailure( new CoreException (e) );
			}

			try 
			{
				socket.CloseInBackground();
			} 
			catch (Exception e) 
			{
				OnFailure( new CoreException (e) );
			}

			// socket is cleared in every case, so later callbacks fail their state checks.
			socket = null;	
		}


		internal int GetTransferredCount()
		{
			return transferredCount;
		}


		/// <summary>
		/// A timeout of 0 selects SendNonBlocking, and notifyMode 0 raises OnDataBlock.
		/// </summary>
		internal void Send( byte[] data )
		{
			SendCore( data, 0, data.Length, 0, 0 );
		}


		/// <summary>
		/// A nonzero timeout selects SendBlocking; notifyMode 1 skips OnDataBlock.
		/// </summary>
		internal void SendWithTimeout( byte[] data, long timeout, int notifyMode )
		{
			SendCore( data, 0, data.Length, timeout, notifyMode );
		}


		internal void SendNonBlocking( byte[] data, int offset, int count, long timeout, int notifyMode )
		{
			mode = NonBlockingMode;

			try 
			{
				// A single Send call, which may take fewer than count bytes.
				transferredCount = socket.Send( data, offset, count, SocketFlags.None );
			} 
			catch (Exception e) 
			{
				// A SocketException with code 10035 is not thrown here; transferredCount keeps the
				// 0 set by SendCore, and the check below treats the call as a short write.
				if (!(e is SocketException) || ((SocketException) e).ErrorCode != 10035) 
				{
					throw new CoreException (e);
				}
			}

			if (transferredCount != count) 
			{
				sendReady = false;

				try 
				{
					// The zero-byte BeginSend sends no data; its callback sets sendReady once the
					// socket can be written. Error 135 then tells the caller that only
					// transferredCount bytes went out.
					socket.BeginSend( ComponentBase.EmptyBytes, 0, 0, SocketFlags.None, sendCallback, socket );
				} 
				catch (Exception e) 
				{
					throw new CoreException (e);
				}

				// Still has some data to send.  
				throw new CoreException (135);
			}
		}


		internal void SendBlocking( byte[] data, int offset, int count, long timeout, int notifyMode )
		{
			mode = BlockingMode;
			int position = offset, remaining = count, sent = 0;
			try 
			{
				// Example: with count 1000, a first Send taking 400 leaves remaining at 600; the
				// loop waits for OnSendCompleted, sends the other 600, and returns.
				while( true )
				{

					try
					{	
						sent = socket.Send (data, position, remaining, SocketFlags.None);
						position += sent;
						remaining -= sent;
					} 
					catch (Exception e) 
					{
						// Code 10035 is let through, and the loop then waits for writability as it
						// does after a short write.
						if (!(e is SocketException) || ((SocketException) e).ErrorCode != 10035) 
						{
							throw new CoreException (e);
						}
					}


					if( remaining == 0 )
					{
						return;
					}

					this.sendReady = false;

					// We set up for async.
					try 
					{
						socket.BeginSend (ComponentBase.EmptyBytes, 0, 0, SocketFlags.None, sendCallback, socket);
					} 
					catch (Exception e) 
					{
						throw new CoreException (e);
					}

					// OnSendCompleted sets sendReady and, in blocking mode, calls Pause on the
					// lock; ReportElapsedTime receives the timeout argument on each pass.
					while (!this.sendReady) 
					{
						ReportElapsedTime(timeout);
					}

					// Error 1117 if the connection was closed during the wait.
					if (socket == null) 
					{
						throw new CoreException (1117);
					}
				}
			}
			finally 
			{
				// Runs on success and on error, so transferredCount holds the bytes actually sent;
				// mode goes back to NonBlockingMode.
				transferredCount = position - offset;
				mode = NonBlockingMode;
			}
		}


		internal void SendCore( byte[] data, int offset, int count, long timeout, int notifyMode )
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try
			{ 
				// Error 1117 when there is no socket.
				if (socket == null) 
				{
					throw new CoreException (1117);
				}

				transferredCount = 0;
				// While an earlier short write still waits for writability, the call sends nothing
				// and returns with transferredCount 0 and no OnDataBlock.
				if (!this.sendReady) 
				{
					return;
				}

				try 
				{
					if (timeout == 0) 
					{
						SendNonBlocking( data, offset, count, timeout, notifyMode );
					} 
					else 
					{
						SendBlocking( data, offset, count, timeout, notifyMode );
					}
				} 
				catch (CoreException e) 
				{
					// The exception needs to be handled before the send is allowed to
					// continue.

					// If there's an error, we need to disconnect.
					if ((e.GetCode() != 135) && (socket != null)) 
					{
						// Any error other than the partial-send code 135 closes a connected socket
						// before the exception is rethrown; after 135 the connection stays open.
						if (socket.Connected()) 
						{
							CloseSocket();
						}
					}

					throw e;
				} 
				finally 
				{
					// Unless notifyMode is 1, OnDataBlock reports the bytes actually sent, even
					// after an error. For example, a 100-byte array with 60 bytes sent gives a
					// 60-byte copy, while a full send passes the array itself.
					if (notifyMode != 1) 
					{
						byte[] sentData;
						if( transferredCount < data.Length )
						{
							sentData = new byte[transferredCount];
							Array.Copy( data, offset, sentData, 0, transferredCount );
						}
						else
						{
							sentData = data;
						}

						OnDataBlock( transferredCount, sentData );
					}
				}
			}
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}
				

		internal void OnSendCompleted( System.IAsyncResult result )
		{
			// This first part runs without the lock, and a callback for a stale socket is ignored.
			if (result.AsyncState != socket) 
			{
				return;
			}

			try 
			{
				socket.EndSend( result );
			} 
			catch (Exception) 
			{
			}

			try 
			{
				// Each Poll waits up to 10 milliseconds (10000 microseconds) and is repeated until
				// the socket is writable; an exception ends the wait.
				while (!socket.Poll( 10000, SelectMode.SelectWrite ))
				{
				}
			} 
			catch (Exception) 
			{
				// just continue
			}

			nsoftware.core.Interop.ThreadLockHelper.AcquireLock( LockObject );
			try 
			{
				// Checked again under the lock, since the socket may have closed while polling.
				if (result.AsyncState != socket) 
				{
					return;
				}

				sendReady = true;
				// In blocking mode Pause lets SendBlocking's wait see sendReady; otherwise
				// OnConnected is raised again once the socket can be written.
				if (mode == BlockingMode) 
				{
					nsoftware.core.Interop.ThreadLockHelper.Pause( LockObject );
				} 
				else 
				{
					OnConnected();
				}
			} 
			finally 
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock( LockObject );
			}
		}


		internal void ConfigureSocket()
		{
			socket.Blocking( true );

			try 
			{
				socket.SetSocketOption( SocketOptionLevel.Socket, SocketOptionName.KeepAlive, keepAlive ? 1 : 0 );
			} 
			catch 
			{ 
				// If keep-alive cannot be set, the flag takes the socket's actual value.
				try 
				{
					keepAlive = (bool) socket.GetSocketOption( SocketOptionLevel.Socket, SocketOptionName.KeepAlive );
				} 
				catch 
				{
				} 
			}

			// Buffer size failures are ignored and the stored values are kept.
			try 
			{
				socket.SetSocketOption( SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, receiveBufferSize );
			} 
			catch 
			{ 
			}

			try 
			{
				socket.SetSocketOption( SocketOptionLevel.Socket, SocketOptionName.SendBuffer, sendBufferSize );
			} 
			catch 
			{ 
			}
				
			try
			{				
				socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Linger, new System.Net.Sockets.LingerOption (true,linger? 100 : 0));
			} 
			catch 
			{ 
				try 
				{
					linger = (bool) socket.GetSocketOption( SocketOptionLevel.Socket, SocketOptionName.Linger );
				} 
				catch 
				{ 
				}
			}

			// In blocking mode Pause is called on the lock, as HandleError does, while Activate is
			// waiting for the connection.
			if (mode == BlockingMode) 
			{
				nsoftware.core.Interop.ThreadLockHelper.Pause( LockObject );
			}
		
			// OnClosed with a null error serves as the opened signal: ServerConnection counts the
			// connection or, when its listener has stopped, closes it.
			OnClosed( null );

			// OnClosed may have closed the socket, in which case OnConnected is skipped.
			if (socket != null) 
			{
				OnConnected();
			}
		}

		internal void HandleError( CoreException error )
		{
			// Only a blocking operation records the error, and only the first one, for the waiting
			// thread; OnClosed and Pause run in every case.
			if ((mode == BlockingMode) && (PendingError == null)) 
			{
				PendingError = error;
			}

			OnClosed( error );

			nsoftware.core.Interop.ThreadLockHelper.Pause( LockObject );
		}


		/// <summary>
		/// These hooks do nothing here; ServerConnection overrides all of them except OnTimeout and
		/// OnDataBlock.
		/// </summary>
		public virtual void OnTimeout( int value ) 
		{
		}

		public virtual void OnClosed( CoreException error ) 
		{
		}

		public virtual void OnError( CoreException error ) 
		{
		}
		
		/// <summary>
		/// complete is true for a piece that ended with the terminator, which is not included, and
		/// false for a size-limited chunk.
		/// </summary>
		public virtual void OnDataReceived( byte[] data, bool complete ) 
		{
		}

		public virtual void OnFailure( CoreException error ) 
		{
		}

		public virtual void OnConnected() 
		{
		}

		/// <summary>
		/// count is the number of bytes sent, and data holds exactly those bytes.
		/// </summary>
		public virtual void OnDataBlock( int count, byte[] data ) 
		{
		}
		#endregion
	}
}
