/*
 * Accepts TCP clients on one listening socket and keeps each client in a fixed table of 1000
 * slots, where the slot number identifies the connection in every later call. SetListening(true)
 * binds and starts an asynchronous accept. Each completed accept runs OnAccept, which stores the
 * client through AcceptConnection and then queues the next accept. Most per-connection methods
 * look up a slot under LockObject and throw CoreException 127 when the slot is empty. The On...
 * methods pass connection events to the optional ListenerCallbacks object, turning a null error
 * into code 0 and the text "OK".
 */
using System;
using System.Security.Cryptography;
using System.IO;
using nsoftware.core.Interop;

namespace nsoftware.core
{
	using System;
	using System.Net;
	using System.Net.Sockets;

// Listens for incoming TCP connections and keeps the accepted clients in a table.
	internal class ConnectionListener : OperationContext
	{
		/// <summary>
		/// Size of the slot table, so slot numbers run from 0 to 999; an index outside that range
		/// makes any indexed method throw IndexOutOfRangeException.
		/// </summary>
		private const int MaxConnections = 1000;
		private ListenerCallbacks callbacks;
		private Socket listenSocket;
		private int listenPort;
		private int backlog;
		internal int connectionIndex;
		/// <summary>
		/// Slot table shared by the accept path and the per-connection methods; it is read and
		/// written under LockObject.
		/// </summary>
		internal BufferedSocket[] connections = new BufferedSocket[MaxConnections];
		private StringValue bindAddress = StringValue.FromText("");
		private int receiveBufferSizeLimit = 2048;
		private int sendBufferSizeLimit = 2048;
		private int idleTimeout = 2048;
		private bool noDelay = true;
		private bool exclusiveAddress = false;
		/// <summary>
		/// Slot where AcceptConnection starts probing for a free entry; afterwards it holds the
		/// slot given to the latest client.
		/// </summary>
		private int nextIndex = 1;

		internal ConnectionListener(Object callbackObject, Object owner) : base(owner)
		{
			// A callback object of any other type leaves callbacks null, so every event method
			// does nothing.
			if (callbackObject is ListenerCallbacks) {
				callbacks = (ListenerCallbacks) callbackObject;
			}
		}

		internal Object GetListenSocket()
		{
			return listenSocket;
		}

		internal Object GetConnectionObject(int index)
		{
			lock (LockObject)
			{
				if (connections[index] == null)
				{
					throw new CoreException(127);
				}
				return connections[index].GetSocketHandle();
			}
		}

		internal void Disconnect(int index)
		{
			// This closes an existing connection only; an empty slot is ignored here rather than
			// raising 127.
			SetConnectionActive(index, false);
		}

		internal void SendToConnection(int index, byte[] data)
		{
			SendConnectionBytes(index, data);
		}

		internal void SetListening(bool listen)
		{
			lock (LockObject)
			{
				if (listen)
				{
					// Starting a second time is refused with 105 instead of replacing the live
					// socket.
					if (listenSocket != null)
					{
						throw new CoreException(105);
					}
					try
					{
						StartListening();
					}
					catch (System.Net.Sockets.SocketException e)
					{
						// Resetting to null keeps IsListening false after a failed bind or listen,
						// so a later call can retry.
						listenSocket = null;
						throw new CoreException(e.ErrorCode, StringValue.FromText(e.Message));
					}
				}
				else
				{
					if (listenSocket != null)
					{
						try
						{
							// Shutdown and Close failures are ignored, so stopping always ends
							// with listenSocket null.
							listenSocket.Shutdown(SocketShutdown.Both);
						}
						catch (System.Exception)
						{
						}
						try
						{
							listenSocket.Close();
						}
						catch (System.Exception)
						{
						}
						// Clearing the field makes the pending accept callback, whose state is the
						// old socket, return without re-arming.
						listenSocket = null;
					}
				}
			}
		}

		internal int GetConnectionIndex()
		{
			return connectionIndex;
		}

		internal int GetBacklog()
		{
			return backlog;
		}

		internal void SetBacklog(int value)
		{
			// Negative values are stored as 0, e.g. -5 becomes 0.
			backlog = value > 0 ? value : 0;
		}

		internal void SetBindAddress(StringValue address)
		{
			lock (LockObject)
			{
				// The address and port are fixed while listening; changing either of them then
				// throws 107.
				if (listenSocket != null)
				{
					throw new CoreException(107);
				}
				bindAddress = address != null ? address : StringValue.FromText("");
			}
		}

		internal StringValue GetBindAddress()
		{
			lock (LockObject)
			{
				if (bindAddress.Length() > 0)
				{
					return bindAddress;
				}
				// With no bind address set, the machine's host name is reported, while
				// StartListening binds to IPAddress.Any.
				return StringValue.FromText(System.Net.Dns.GetHostName());
			}
		}

		internal bool IsListening()
		{
			return !(listenSocket == null);
		}


		private bool AcceptConnection(Socket client)
		{
			// Linear probe from nextIndex with wrap-around. With nextIndex 999 and slot 999 taken,
			// the next tries are 0, 1 and so on, and arriving back at 999 means all 1000 slots are
			// full.
			int index = nextIndex;
			while (connections[index] != null)
			{
				index++;
				if (index == MaxConnections)
				{
					index = 0;
				}
				if (index == nextIndex)
				{
					return false;
				}
			}
			// The callback sees accept already true and can veto it; it is asked only once a free
			// slot exists.
			bool accept = true;
			ValidateAccept(ref accept);
			if (!accept)
			{
				return false;
			}
			nextIndex = index;
			// The connection is given its slot number, and that number comes back in every
			// callback for it.
			BufferedSocket connection = new ServerConnection(nextIndex, client, this);
			// A CoreException from any setup step is swallowed and the method still returns true,
			// so OnAccept does not close the client.
			try
			{
				connection.SetReceiveBufferSize(receiveBufferSizeLimit);
				connection.SetSendBufferSize(sendBufferSizeLimit);
				connection.SetBufferSize(idleTimeout);
				connection.SetLinger(noDelay);
				connection.SetKeepAlive(exclusiveAddress);
				connections[nextIndex] = connection;
				connection.SetOpen(true);
			}
			catch (CoreException)
			{}
			return true;
		}


		internal void SetConnectionActive(int index, bool active)
		{
			lock (LockObject)
			{
				if (active)
				{
					// Only deactivation is supported; asking to activate throws 127.
					throw new CoreException(127);
				}
				if (connections[index] != null)
				{
					connections[index].SetOpen(active);
				}
			}
		}

		internal bool IsReceiveEnabled(int index)
		{
			lock (LockObject)
			{
				return ((connections[index] != null) && connections[index].IsConnected());
			}
		}

		internal void SetConnectionOpen(int index, bool value)
		{
			lock (LockObject)
			{
				if (connections[index] == null)
				{
					throw new CoreException(127);
				}
				connections[index].SetReceiveEnabled(value);
			}
		}

		internal bool IsConnectionOpen(int index)
		{
			lock (LockObject)
			{
				if (connections[index] == null)
				{
					throw new CoreException(127);
				}
				return connections[index].GetReceiveEnabled();
			}
		}

		internal void SendConnectionRange(int index, byte[] data, int offset, int count)
		{
			lock (LockObject)
			{
				if (connections[index] == null)
				{
					throw new CoreException(127);
				}
				connections[index].SendWithTimeout(data, (long) offset, count);
			}
		}

		internal void SendConnectionBytes(int index, byte[] data)
		{
			// A null array is sent as a zero-length range.
			SendConnectionRange(index, data, 0, (data == null) ? 0 : data.Length);
		}

		internal int GetPendingCount(int index)
		{
			lock (LockObject)
			{
				if (connections[index] == null)
				{
					throw new CoreException(127);
				}
				return connections[index].GetTransferredCount();
			}
		}

		internal void SendConnectionSegment(int index, byte[] data, int offset, int count)
		{
			lock (LockObject)
			{
				if (connections[index] == null)
				{
					throw new CoreException(127);
				}
				connections[index].SetTerminator(data);
			}
		}

		internal void SendConnectionData(int index, byte[] data)
		{
			SendConnectionSegment(index, data, 0, (data == null) ? 0 : data.Length);
		}

		internal byte[] GetConnectionBuffer(int index)
		{
			byte[] buffer;
			lock (LockObject)
			{
				if (connections[index] == null)
				{
					throw new CoreException(127);
				}
				buffer = connections[index].GetTerminator();
			}
			return buffer;
		}

		internal void SetIdleTimeout(int value)
		{
			// Zero or negative values are ignored and the previous value is kept.
			if (value <= 0)
				return;
			idleTimeout = value;
		}

		internal int GetIdleTimeout()
		{
			return idleTimeout;
		}

		internal void SetNoDelay(bool value)
		{
			noDelay = value;
		}

		internal bool GetNoDelay()
		{
			return noDelay;
		}

		internal void SetExclusiveAddress(bool value)
		{
			exclusiveAddress = value;
		}

		internal bool GetExclusiveAddress()
		{
			return false;
		}

		internal void SetReceiveBufferSizeLimit(int value)
		{
			// Values below 2048 are raised to 2048, e.g. 512 becomes 2048 while 8192 is kept.
			receiveBufferSizeLimit = (value < 2048) ? 2048 : value;
		}

		internal int GetReceiveBufferSizeLimit()
		{
			return receiveBufferSizeLimit;
		}

		internal void SetSendBufferSizeLimit(int value)
		{
			sendBufferSizeLimit = (value < 2048) ? 2048 : value;
		}

		internal int GetSendBufferSizeLimit()
		{
			return sendBufferSizeLimit;
		}

		internal StringValue GetConnectionHost(int index)
		{
			StringValue host;
			lock (LockObject)
			{
				if (connections[index] == null)
				{
					throw new CoreException(127);
				}
				host = StringValue.FromText(StringValue.ObjectToString(connections[index].GetLocalAddress()));
			}
			return host;
		}

		internal void SetListenPort(int port)
		{
			lock (LockObject)
			{
				if (listenSocket != null)
				{
					throw new CoreException(107);
				}
				this.listenPort = port;
			}
		}

		internal int GetListenPort()
		{
			lock (LockObject)
			{
				// While listening, this reports the port actually bound, which differs from the
				// stored value when port 0 let the system pick one.
				return  (listenSocket != null) ? ((System.Net.IPEndPoint) listenSocket.LocalEndPoint).Port : this.listenPort;
			}
		}

		internal StringValue GetConnectionAddress(int index)
		{
			StringValue address;
			lock (LockObject)
			{
				if (connections[index] == null)
				{
					throw new CoreException(127);
				}
				address = connections[index].GetRemoteAddress();
			}
			return address;
		}

		internal int GetConnectionReceiveBufferSize(int index)
		{
			int size;
			lock (LockObject)
			{
				if (connections[index] == null)
				{
					throw new CoreException(127);
				}
				size = connections[index].GetRemotePort();
			}
			return size;
		}

		internal void ValidateAccept(ref bool accept)
		{
			if (callbacks != null)
			{
				// The one-element array lets the callback change the decision, which is then
				// copied back into accept.
				bool[] takeClient = new bool[] {accept};
				callbacks.OnConnectionRequest(takeClient);
				accept = takeClient[0];
			}
		}

		internal void OnConnectionOpened(int index, CoreException error)
		{
			if (callbacks != null)
			{
				if (error != null)
				{
					callbacks.OnConnected(index, error.GetCode(), error.GetDescription());
				}
				else
				{
					callbacks.OnConnected(index, 0, StringValue.FromText("OK"));
				}
			}
		}

		internal void OnConnectionData(int index, byte[] data, bool flag)
		{
			if (callbacks != null)
			{
				callbacks.OnDataIn(index, data, flag);
			}
		}

		internal void OnConnectionClosed(int index, CoreException error)
		{
			if (callbacks != null)
			{
				if (error != null)
				{
					callbacks.OnDisconnected(index, error.GetCode(), error.GetDescription());
				}
				else
				{
					callbacks.OnDisconnected(index, 0, StringValue.FromText("OK"));
				}
			}
		}

		internal void NotifyConnectionAccepted(int index)
		{
			if (callbacks != null)
			{
				callbacks.OnReadyToSend(index);
			}
		}

		internal void OnConnectionError(int index, CoreException error)
		{
			if (callbacks != null)
			{
				if (error != null)
				{
					// The slot number is appended after a space, so description X for slot 7
					// becomes "X 7".
					callbacks.OnError(error.GetCode(), StringValue.FromText(StringValue.ToNativeString(StringValue.Concat(error.GetDescription(), StringValue.FromText(" "))) + index));
				}
				else
				{
					callbacks.OnError(0, StringValue.FromText("OK " + index));
				}
			}
		}

		private void StartListening()
		{
			System.Net.IPAddress ipaddr = System.Net.IPAddress.Any;
			// An empty bind address listens on IPAddress.Any. Otherwise the first address the name
			// resolves to is used, and a name with no addresses falls back to Any.
			if (bindAddress.Length() > 0)
			{
				System.Net.IPHostEntry hostEnt = System.Net.Dns.GetHostByName(StringValue.ToNativeString(bindAddress));
				if (hostEnt.AddressList.Length > 0)
				{
					ipaddr = hostEnt.AddressList[0];
				}
			}
			// The socket's address family follows the chosen address, so an IPv6 result gives an
			// IPv6 listener.
			listenSocket = new System.Net.Sockets.Socket(ipaddr.AddressFamily, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp);
			listenSocket.Bind(new System.Net.IPEndPoint(ipaddr, listenPort));
			listenSocket.Listen(backlog);
			// The socket itself is passed as the async state, which OnAccept compares with
			// listenSocket to drop callbacks from a stopped listener.
			listenSocket.BeginAccept(new System.AsyncCallback(this.OnAccept), listenSocket);
		}

		private void OnAccept(System.IAsyncResult result)
		{
			if (result.AsyncState != listenSocket)
			{
				return;
			}
			System.Net.Sockets.Socket tmpClient = null;
			try
			{
				// A failed accept leaves tmpClient null, and the listener still re-arms below.
				tmpClient = listenSocket.EndAccept(result);
			}
			catch
			{

			}
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				/* Create a new client instance */
				if ((tmpClient != null) && !AcceptConnection(tmpClient))
				{
					// A client refused because the table is full or by the callback is closed
					// here, since no slot holds it.
					try
					{
						tmpClient.Close();
					}
					catch
					{
					}
					ThreadLockHelper.YieldLock(LockObject);
				}
				// Re-arms the accept until it succeeds or listening stops, calling YieldLock
				// between failed attempts.
				while (result.AsyncState == listenSocket && IsListening())
				{
					try
					{
						listenSocket.BeginAccept(new System.AsyncCallback(this.OnAccept), listenSocket);
						break;
					}
					catch
					{
					ThreadLockHelper.YieldLock(LockObject);
					}
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
	}
}
