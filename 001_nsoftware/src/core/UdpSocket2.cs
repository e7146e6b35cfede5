/*
 * Wraps a UDP System.Net socket whose settings are kept in fields while it is closed and pushed
 * onto the socket when it opens. SetOpen(true) binds locally, applies the cached options and
 * starts a receive loop: BeginReceive arms an asynchronous read, and OnReceive copies each
 * datagram, raises OnDataReceived and arms the next read. Host names given to SetRemoteHost are
 * resolved asynchronously. OnResolved uses resolveId to drop answers that a newer request has
 * superseded. Most state is guarded by LockObject through ThreadLockHelper, and several setters
 * refuse changes while the socket is open.
 */
using System;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.core
{
	internal class UdpSocket2:OperationContext
	{
		/// <summary>
		/// After a name resolves, OnResolved replaces this with the address text.
		/// </summary>
		private string remoteHost = "";
		private int remotePort = 0;
		private string localHost = "";
		private int localPort = 0;
		private int receiveBufferSize = 2048;
		private int sendBufferSize = 2048;
		private bool receiveEnabled = true;
		/// <summary>
		/// When true and the socket is open, SetRemoteHost and SetRemotePort throw 114.
		/// </summary>
		private bool connectionMode = false;
		private bool keepAlive = false;
		/// <summary>
		/// Maximum bytes read per datagram; OpenSocket sizes receiveBuffer to this value.
		/// </summary>
		private int receiveBufferLength = 4096;
		private byte[] receiveBuffer = new byte[4096];
		/// <summary>
		/// Zero is never pushed to the socket, so the system default TTL remains.
		/// </summary>
		private int timeToLive = 0;
		/// <summary>
		/// Holds the type-of-service value used by GetQosFlags and SetQosFlags.
		/// </summary>
		private int timeout = 0;
		private bool reuseAddress = false;
		/// <summary>
		/// Holds the multicast loopback setting used by GetLoopback and SetLoopback.
		/// </summary>
		private bool broadcast = false;
		/// <summary>
		/// Holds the interface host set by SetReceiveInterface; JoinMulticastGroup resolves it to
		/// choose the interface for membership changes.
		/// </summary>
		private string multicastGroup = "";
		private string multicastInterface = "";
		/// <summary>
		/// The last group joined or dropped, stored without its + or - prefix.
		/// </summary>
		private string multicastAddress = "";
		internal UdpSocket2(object owner, object context):base(context)
		{
			if (owner is IMcastEvents)
			{
				events = (IMcastEvents) owner;
			}
			// Each delegate is created once, so the same instance is passed on every resolve and
			// receive.
			this.resolveCallback = new System.AsyncCallback(this.OnResolved);
			this.receiveCallback = new System.AsyncCallback(this.OnReceive);
			this.SetTimeout(10);
		}
		private IMcastEvents events;
		private System.Net.Sockets.Socket socket;
		private System.Net.IPAddress remoteAddress;
		private System.Net.EndPoint remoteEndPoint;
		private System.Net.EndPoint senderEndPoint;
		private System.AsyncCallback resolveCallback;
		private System.AsyncCallback receiveCallback;
		/// <summary>
		/// Incremented by each SetRemoteHost and passed as the async state, so OnResolved can
		/// ignore results from older requests.
		/// </summary>
		private int resolveId;
		/// <summary>
		/// Closes any socket already held before adopting the new one. The cast throws
		/// InvalidCastException for a non-Socket object, and null simply leaves the wrapper closed.
		/// </summary>
		internal void  SetSocket(object socketObject)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (socket != null)
				{
					this.CloseSocket();
				}
				socket = (System.Net.Sockets.Socket) socketObject;
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		internal object GetSocket()
		{
			System.Object result = socket;
			return result;
		}
		internal void  SendBytes(byte[] data)
		{
			this.Send(data);
		}
		internal int GetTimeToLive()
		{
			if (socket != null)
			{
				timeToLive = (int) socket.GetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.MulticastTimeToLive);
			}
			return timeToLive;
		}
		internal void  SetTimeToLive(int value)
		{
			timeToLive = value;
			// A zero value is cached but not applied.
			if (socket != null && value != 0)
			{
				socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.MulticastTimeToLive, value);
			}
		}
		internal bool GetLoopback()
		{
			if (socket != null)
			{
				broadcast = (int) socket.GetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.MulticastLoopback) != 0;
			}
			return broadcast;
		}
		internal void  SetLoopback(bool value)
		{
			if (socket != null)
			{
				socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.MulticastLoopback, value);
			}
			broadcast = value;
		}
		internal int GetQosFlags()
		{
			if (socket != null)
			{
				timeout = (int) socket.GetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.TypeOfService);
			}
			return timeout;
		}
		internal void  SetQosFlags(int value)
		{
			timeout = value;
			if (socket != null)
			{
				socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.TypeOfService, value);
			}
		}
		/// <summary>Dispose closes the socket.</summary>
		protected override void Dispose2(bool fullfinalize)
		{
			try
			{
				SetOpen(false);
			}
			catch (CoreException)
			{
			}
		}
		/// <summary>
		/// Opening while a socket exists throws 2104; closing when already closed does nothing.
		/// </summary>
		internal void  SetOpen(bool open)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (open)
				{
					if (socket != null)
					{
						throw new CoreException(2104);
					}
					this.OpenSocket();
				}
				else
				{
					if (socket != null)
					{
						this.CloseSocket();
					}
				}
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		internal bool IsOpen()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				return !(socket == null);
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		/// <summary>
		/// Binds a new socket and starts receiving; if anything throws a SocketException, the
		/// partly built socket is closed again.
		/// </summary>
		private void  OpenSocket()
		{
			try
			{
				if (socket == null)
				{
					// Start listening
					if (localHost.Length == 0)
					{
						// Bind to default address
						localHost = System.Net.Dns.GetHostName();
					}
					// Uses the first address the name resolves to; a localPort of 0 lets the
					// system pick a port.
					var ep = new System.Net.IPEndPoint(System.Net.Dns.GetHostByName(localHost).AddressList[0], localPort);
					socket = new System.Net.Sockets.Socket(ep.AddressFamily, System.Net.Sockets.SocketType.Dgram, System.Net.Sockets.ProtocolType.Udp);
					// ReuseAddress has to be set before Bind to affect it.
					if (reuseAddress)
					{
						socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.ReuseAddress, 1);
					}
					socket.Bind(ep);
					if (remoteHost.Equals("255.255.255.255"))
					{
						socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.Broadcast, 1);
					}
					// Each cached option is applied in its own try, so one rejected option does
					// not stop the rest, and its failure is silently dropped.
					try
					{
						this.SetMulticastInterface(multicastInterface);
					}
						catch {}
					#pragma warning disable 168
					try
					{
						this.SetSendBufferSize(sendBufferSize);
					}
						catch (System.Exception ex){}
					#pragma warning restore 168
					#pragma warning disable 168
					try
					{
						this.SetReceiveBufferSize(receiveBufferSize);
					}
						catch (System.Exception ex){}
					#pragma warning restore 168
					#pragma warning disable 168
					try
					{
						this.SetTimeToLive(timeToLive);
					}
						catch (System.Exception ex){}
					#pragma warning restore 168
					#pragma warning disable 168
					try
					{
						this.SetQosFlags(timeout);
					}
						catch (System.Exception ex){}
					#pragma warning restore 168
					#pragma warning disable 168
					try
					{
						this.SetKeepAlive(keepAlive);
					}
						catch (System.Exception ex){}
					#pragma warning restore 168
				}
				else
				{
					remoteEndPoint = socket.RemoteEndPoint;
				}
				senderEndPoint = null;
				// A fresh buffer of the current length is allocated. SetReceiveBufferLength only
				// works while the socket is closed, so the buffer and the length stay in step.
				receiveBuffer = new byte[receiveBufferLength];
				this.BeginReceive();
			}
			catch (System.Net.Sockets.SocketException ex)
			{
				this.CloseSocket();
				throw new CoreException(ex);
			}
		}
		/// <summary>
		/// Close errors are ignored and the field is always cleared. A null socket also makes
		/// pending OnReceive callbacks return, because their AsyncState no longer matches.
		/// </summary>
		private void  CloseSocket()
		{
            if (socket != null)
			{
				try
				{
					socket.Close();
				}
					catch {}
			}
			socket = null;
		}
		internal void  SetConnectionMode(bool value)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (socket != null)
				{
					throw new CoreException(117);
				}
				connectionMode = value;
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		internal bool GetConnectionMode()
		{
			return connectionMode;
		}
		/// <summary>
		/// Only allowed while closed (3112), because the open receive loop still reads into a
		/// buffer of the old length.
		/// </summary>
		internal void  SetReceiveBufferLength(int value)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (socket != null)
				{
					throw new CoreException(3112);
				}
				receiveBufferLength = value;
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		internal int GetReceiveBufferLength()
		{
			return receiveBufferLength;
		}
		/// <summary>
		/// Only stores the value; it takes effect on the next JoinMulticastGroup.
		/// </summary>
		internal void  SetReceiveInterface(string value)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				multicastGroup = value;
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		internal string GetReceiveInterface()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				return multicastGroup;
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		internal void  SetMulticastInterface(string value)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (socket != null)
				{
					// While open, the name is resolved to its first address and set on the socket
					// at once. Resolution errors propagate here, though OpenSocket swallows them.
					System.Byte[] addressBytes = nsoftware.core.Interop.AddressResolver.GetAddressBytes(System.Net.Dns.Resolve(value).AddressList[0]);
					socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.MulticastInterface, addressBytes);
				}
				multicastInterface = value;
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		internal string GetMulticastInterface()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (socket != null)
				{
					multicastInterface = new System.Net.IPAddress((long)(uint)(int) socket.GetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.MulticastInterface)).ToString();
				}
				return multicastInterface;
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		/// <summary>
		/// Null data returns silently, and a closed socket throws 3109. The end point is built
		/// lazily from remoteAddress and remotePort and throws 102 if either is missing. It stays
		/// cached until SetRemoteHost or SetRemotePort clears it.
		/// </summary>
		internal void  SendSegment(byte[] data, int offset, int count)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (data == null)
				{
					return ;
				}
				if (socket != null)
				{
					try
					{
						// The send blocks until the datagram is handed to the socket.
						socket.Blocking = true;
						if (remoteEndPoint == null)
						{
							if (remoteAddress == null)
							{
								throw new CoreException(102);
							}
							if (remotePort == 0)
							{
								throw new CoreException(102);
							}
							remoteEndPoint = new System.Net.IPEndPoint(remoteAddress, remotePort);
						}
						socket.SendTo(data, offset, count, System.Net.Sockets.SocketFlags.None, remoteEndPoint);
					}
					catch (System.Net.Sockets.SocketException ex)
					{
						throw new CoreException(ex);
					}
				}
				else
				{
					throw new CoreException(3109);
				}
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		internal void  Send(byte[] data)
		{
			this.SendSegment(data, 0, data.Length);
		}
		internal void  SetKeepAlive(bool value)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (socket != null)
				{
					socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.KeepAlive, value);
				}
				keepAlive = value;
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		internal bool GetKeepAlive()
		{
			if (socket != null)
			{
				keepAlive = (int) socket.GetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.KeepAlive) != 0;
			}
			return keepAlive;
		}
		internal virtual bool GetReuseAddress()
		{
			return reuseAddress;
		}
		internal virtual void  SetReuseAddress(bool value)
		{
			reuseAddress = value;
		}
		/// <summary>
		/// The field is updated only after the socket accepts the size; a SocketException is
		/// wrapped in CoreException.
		/// </summary>
		internal void  SetReceiveBufferSize(int value)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (socket != null)
				{
					try
					{
						socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.ReceiveBuffer, value);
					}
					catch (System.Net.Sockets.SocketException ex)
					{
						throw new CoreException(ex);
					}
				}
				receiveBufferSize = value;
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		internal int GetReceiveBufferSize()
		{
			return receiveBufferSize;
		}
		internal void  SetSendBufferSize(int value)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (socket != null)
				{
					try
					{
						socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.SendBuffer, value);
					}
					catch (System.Net.Sockets.SocketException ex)
					{
						// The SocketException is rethrown unwrapped, unlike SetReceiveBufferSize,
						// so callers see a different exception type here.
						throw ex;
					}
				}
				sendBufferSize = value;
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		internal void  JoinMulticastGroup(nsoftware.core.Interop.StringValue group)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (group == null || group.Length() == 0)
				{
					multicastAddress = "";
					return ;
				}
				if (socket == null)
				{
					throw new CoreException(3109);
				}
				int start = 0;
				int mode = 1;
				if (group.CharAt(0) == '-')
				{
					start = 1;
					mode = 2;
				}
				else if (group.CharAt(0) == '+')
				{
					start = 1;
				}
				// Parsing happens outside the try below, so a malformed address throws
				// FormatException rather than CoreException.
				System.Net.IPAddress groupAddress = System.Net.IPAddress.Parse(group.SubstringFrom(start));
				try
				{
					if (mode == 1)
					{
						// The join first tries the interface named by multicastGroup. On any
						// failure, including an empty name, it joins on the default interface and
						// clears multicastGroup.
						try
						{
							System.Net.IPAddress interfaceAddress = System.Net.Dns.Resolve(multicastGroup).AddressList[0];
							socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.AddMembership, new System.Net.Sockets.MulticastOption(groupAddress, interfaceAddress));
						}
						catch
						{
							socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.AddMembership, new System.Net.Sockets.MulticastOption(groupAddress));
							multicastGroup = "";
						}
					}
					else
					{
						socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.DropMembership, multicastGroup.Length > 0 ? new System.Net.Sockets.MulticastOption(groupAddress, System.Net.Dns.Resolve(multicastGroup).AddressList[0]) : new System.Net.Sockets.MulticastOption(groupAddress));
					}
				}
				catch (System.Exception)
				{
					throw new CoreException();
				}
				multicastAddress = group.SubstringFrom(start);
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		internal string GetMulticastAddress()
		{
			return multicastAddress;
		}
		internal int GetSendBufferSize()
		{
			return sendBufferSize;
		}
		/// <summary>
		/// Only allowed while closed (2119). Null or empty throws 1118, but the field has already
		/// been set to "" by then, so OpenSocket will fall back to the machine name.
		/// </summary>
		internal void  SetLocalHost(string value)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (socket != null)
				{
					throw new CoreException(2119);
				}
				localHost = (value != null)?value:"";
				if (localHost.Length == 0)
				{
					throw new CoreException(1118);
				}
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		internal string GetLocalHost()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				// While open this returns the machine host name, not the address the socket is
				// bound to.
				if (socket != null)
				{
					return System.Net.Dns.GetHostName();
				}
				return localHost;
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		internal void  SetLocalPort(int value)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (socket != null)
				{
					throw new CoreException(3106);
				}
				localPort = value;
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		internal int GetLocalPort()
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				// While open this returns the port actually bound, which matters when localPort
				// was 0.
				if (socket != null)
				{
					return ((System.Net.IPEndPoint) socket.LocalEndPoint).Port;
				}
				return localPort;
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		/// <summary>
		/// Incrementing resolveId makes any in-flight lookup stale. Clearing the end point forces
		/// SendSegment to rebuild it from the new address.
		/// </summary>
		internal void  SetRemoteHost(string value)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (socket != null && connectionMode)
				{
					throw new CoreException(114);
				}
				resolveId++;
				remoteAddress = null;
				remoteEndPoint = null;
				remoteHost = (value != null)?value:"";
				if (remoteHost.Length == 0)
				{
					return ;
				}
				// Try to parse the string as direct IP address
				try
				{
					remoteAddress = System.Net.IPAddress.Parse(remoteHost);
					return ;
				}
					catch (System.FormatException) {}
				// Cleared first, so an error left from an earlier lookup does not end the wait
				// below.
				PendingError = null;
				// Try to resolve asynchronously
				System.Net.Dns.BeginResolve(remoteHost, resolveCallback, resolveId);
				// The wait only happens when Timeout is positive. Otherwise the call returns at
				// once, and remoteAddress stays null until OnResolved fills it in.
				if (base.Timeout > 0)
				{
					long start = (System.DateTime.Now.Ticks / 10000);
					// Ends when OnResolved sets either remoteAddress or PendingError.
					while (remoteAddress == null && PendingError == null)
					{
						// Timeout management starts here, add time spent resolving the host
						// since we are not using DNS.Resolve()
						base.ReportElapsedTime(start);
					}
				}
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		/// <summary>
		/// Drops results whose state is not the current resolveId. On success the first address
		/// becomes remoteAddress and remoteHost is rewritten as its text. On failure the error is
		/// stored in PendingError for the waiting SetRemoteHost. Pause is called on LockObject in
		/// both cases.
		/// </summary>
		internal void  OnResolved(System.IAsyncResult result)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (!resolveId.Equals(result.AsyncState))
				{
					return ;
				}
				try
				{
					remoteAddress = System.Net.Dns.EndResolve(result).AddressList[0];
					remoteHost = remoteAddress.ToString();
				}
				catch (System.Exception ex)
				{
					PendingError = new CoreException(ex);
				}
				nsoftware.core.Interop.ThreadLockHelper.Pause(LockObject);
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		internal string GetRemoteHost()
		{
			return remoteHost;
		}
		internal void  SetRemotePort(int value)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (socket != null && connectionMode)
				{
					throw new CoreException(114);
				}
				remoteEndPoint = null;
				remotePort = value;
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		internal int GetRemotePort()
		{
			return remotePort;
		}
		/// <summary>
		/// Forwards each datagram to the IMcastEvents owner, if the owner implements it.
		/// </summary>
		public virtual void  OnDataReceived(byte[] data, nsoftware.core.Interop.StringValue sourceAddress, int sourcePort)
		{
			if (events != null)
			{
				events.OnDataIn(data, sourceAddress, sourcePort);
			}
		}
		public virtual void  OnError(CoreException error)
		{
			if (events != null)
			{
				events.OnError(error.GetCode(), nsoftware.core.Interop.StringValue.FromText(error.Message));
			}
		}
		public virtual void  OnReady()
		{
			if (events != null)
			{
				events.OnReadyToSend();
			}
		}
		/// <summary>
		/// OnReceive holds delivery while this is false, and Pause is called on LockObject after
		/// each change.
		/// </summary>
		internal void  SetReceiveEnabled(bool value)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				receiveEnabled = value;
				nsoftware.core.Interop.ThreadLockHelper.Pause(LockObject);
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		internal bool GetReceiveEnabled()
		{
			return receiveEnabled;
		}
		/// <summary>
		/// The sender end point is reset to Any:0 before each read. The socket itself is the async
		/// state, so callbacks from a closed or replaced socket can be recognised. A failure to arm
		/// is reported through OnError rather than thrown, and no further reads are started.
		/// </summary>
		private void  BeginReceive()
		{
			try
			{
				senderEndPoint = new System.Net.IPEndPoint(System.Net.IPAddress.Any, 0);
				socket.BeginReceiveFrom(receiveBuffer, 0, receiveBufferLength, 0, ref senderEndPoint, receiveCallback, socket);
			}
			catch (System.Net.Sockets.SocketException ex)
			{
				this.OnError(new CoreException(ex));
			}
		}
		/// <summary>
		/// Ignores callbacks from a socket other than the current one. While receiving is disabled,
		/// it waits with ReportProgress(100) and gives up if the socket changes.
		/// </summary>
		private void  OnReceive(System.IAsyncResult result)
		{
			nsoftware.core.Interop.ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (result.AsyncState != socket)
				{
					return ;
				}
				try
				{
					int received = socket.EndReceiveFrom(result, ref senderEndPoint);
					// Wait if not ready yet
					while (!receiveEnabled)
					{
						this.ReportProgress(100);
						if (result.AsyncState != socket)
						{
							return ;
						}
					}
					// Only the bytes received are copied out, so a 37-byte datagram in a 4096-byte
					// buffer yields a 37-byte array.
					System.Byte[] data = new System.Byte[received];
					System.Array.Copy(receiveBuffer, 0, data, 0, received);
					this.OnDataReceived(data, nsoftware.core.Interop.StringValue.FromText(((System.Net.IPEndPoint) senderEndPoint).Address.ToString()), ((System.Net.IPEndPoint) senderEndPoint).Port);
					// If the event handler closed or replaced the socket, the loop stops here
					// instead of arming a read on it.
					if (result.AsyncState != socket)
					{
						return ;
					}
				}
				catch (System.Net.Sockets.SocketException)
				{
				}
				// Also reached after a swallowed SocketException, so a failed read does not end
				// the receive loop.
				this.BeginReceive();
			}
			finally
			{
				nsoftware.core.Interop.ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
	}
}
