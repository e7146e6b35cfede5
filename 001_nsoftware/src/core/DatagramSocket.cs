/*
 * Sends and receives ICMP messages over a raw IPv4 socket, adding and stripping a 4-byte header of
 * type, code and checksum. Settings are stored in fields while the socket is closed and replayed
 * onto the socket by Open; most setters also apply them at once to an open socket. The remote host
 * is resolved asynchronously, with resolveId marking which lookup is current. Open starts a
 * receive loop in which OnReceived strips the 20-byte IP header, checks the checksum and queues
 * the next receive. Both asynchronous callbacks compare their state with the current socket or
 * resolveId, so that results from a closed socket or an older lookup are dropped.
 */
using System;
using System.Security.Cryptography;
using System.IO;
using System.Text;
using nsoftware.core.Interop;

namespace nsoftware.core
{
	using System;
	using System.Net;
	using System.Net.Sockets;

// Raw ICMP socket.
// Sends and receives messages that carry a type, a code and a checksum.
	internal class DatagramSocket : OperationContext
	{
	/* 
	 * Callback object.
	 */
		private DatagramCallbacks callbacks;


	/* 
	 * Socket configuration properties.
	 */
	// Remote host IP address
		private IPAddress remoteAddress;
		/// <summary>
		/// Built lazily from remoteAddress and remotePort by Open or SendPacket, and cleared
		/// whenever the remote host changes.
		/// </summary>
		private EndPoint remoteEndPoint;
		/// <summary>
		/// Filled by each receive with the sender of the arriving packet.
		/// </summary>
		private EndPoint senderEndPoint;
		private System.AsyncCallback resolveCallback;
		private System.AsyncCallback receiveCallback;
		/// <summary>
		/// Incremented on every SetRemoteHost; OnResolved ignores a lookup whose boxed id no longer
		/// matches.
		/// </summary>
		private int resolveId;
		private Socket socket = null;
		/// <summary>
		/// Receive size including the 20-byte IP header; GetBufferLength subtracts it, so the
		/// default 4096 reports 4076.
		/// </summary>
		private int bufferLength = 4096;
		private byte[] receiveBuffer = new byte[4096];
		private string remoteHost = "";
		private int remotePort = 0;
		private string localHost = "";
		private int localPort = 0;
		private int receiveBufferSize = 2048;
		private int sendBufferSize = 2048;
		private bool receiveEnabled = true;
		private bool useConnect = false;
		private bool dontRoute = false;
		/// <summary>
		/// 0 leaves the system's default TTL in place, since SetTimeToLive skips 0.
		/// </summary>
		private int timeToLive = 0;
		private int typeOfService = 0;
		private byte messageType = (byte) 0;
		private byte messageCode = (byte) 0;

		public DatagramSocket(Object callbackObject, Object owner) : base(owner)
		{
			if (callbackObject is DatagramCallbacks)
			{
			callbacks = (DatagramCallbacks) (callbackObject);
			}
			resolveCallback = new System.AsyncCallback(this.OnResolved);
			receiveCallback = new System.AsyncCallback(this.OnReceived);
			// Passes 1000 to the base timeout; SetRemoteHost waits for a lookup only while Timeout
			// is above zero.
			SetTimeout(1000);
		}

		internal void SetSocket(Object value)
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (socket != null)
				{
					// An already open socket is closed before the new value replaces it; a value
					// that is not a Socket throws InvalidCastException.
					Close();
				}
				socket = (Socket) value;
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		internal Object GetSocket()
		{
			Object result = socket;
			return result;
		}

		internal void SendData(byte[] data)
		{
			SendPacket(data);
		}

		private ushort ComputeChecksum(byte[] data, int length)
		{
			// Odd lengths get a zero pad byte so the data splits into 16-bit words, e.g. 5 bytes
			// become 6 and give 3 words.
			if (length % 2 == 1)
			{
				byte[] padded = new byte[length + 1];
				System.Array.Copy(data, 0, padded, 0, length);
				data = padded;
			}
			double byteCount = System.Convert.ToDouble(length);
			double wordCountValue = System.Math.Ceiling(byteCount / 2.0);
			int wordCount = System.Convert.ToInt32(wordCountValue);
			ushort[] words = new ushort[wordCount];
			int offset = 0;
			int wordIndex;
			for (wordIndex = 0; wordIndex < wordCount; wordIndex++)
			{
				// Words are read in the machine's byte order; SendPacket and OnReceived both use
				// this routine, so the sent and the checked sums are computed the same way.
				words[wordIndex] = System.BitConverter.ToUInt16(data, offset);
				offset += 2;
			}
			int sum = 0;
			int position = 0;
			while (wordCount > 0)
			{
				sum += (int) (words[position]);
				position++;
				wordCount--;
			}
			// Folds carries back into the low 16 bits in one's-complement style. A sum of 0x1FFFE
			// becomes 0x0001 + 0xFFFE = 0xFFFF, and its complement cast to ushort is 0.
			sum = (sum >> 16) + (sum & 65535);
			sum += sum >> 16;
			return (ushort) ~sum;
		}
		

		internal void SetMessageType(int value)
		{
			// Only the low byte is kept, e.g. 264 is stored as 8.
			messageType = (byte) value;
		}

		internal int GetMessageType()
		{
			int result = messageType;
			return result;
		}

		internal void SetMessageCode(int value)
		{
			messageCode = (byte) value;
		}

		internal int GetMessageCode()
		{
			int result = messageCode;
			return result;
		}

		internal void SetRemoteHost(String host)
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				// With UseConnect, Open has connected the socket to the old address, so the host
				// cannot change while the socket is open (114).
				if (socket != null && useConnect)
				{
					throw new CoreException(114); 
				}
				
				
				// Bumping the id orphans any lookup still in flight. Clearing the address and
				// endpoint makes the next send or Open rebuild them.
				resolveId++;
				remoteAddress = null;
				remoteEndPoint = null;
				remoteHost = (host != null) ? host: "";
				if (remoteHost.Length == 0)
				{
					return;
				}
				try
				{
					// A literal IP address is used directly with no DNS lookup; FormatException
					// means a name that must be resolved.
					remoteAddress = System.Net.IPAddress.Parse(remoteHost);
					return;
				}
				catch (System.FormatException)
				{
				}
				PendingError = null;
					
				// The current id is boxed as the async state so that OnResolved can tell this
				// lookup from older ones.
				System.Net.Dns.BeginResolve(remoteHost, resolveCallback, (Object) (resolveId));
				// With Timeout above zero the call waits until the lookup succeeds or fails.
				// Otherwise it returns while remoteAddress is still null.
				if (Timeout > 0)
				{
					// Start time in milliseconds, handed to ReportElapsedTime on each pass of the
					// wait.
					long startTick = ((DateTime.Now.Ticks) / TimeSpan.TicksPerMillisecond);
					while (remoteAddress == null && PendingError == null)
					{
						ReportElapsedTime(startTick);
					}
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		internal void OnResolved(IAsyncResult result)
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				// int.Equals(object) is true only for a boxed int with the same value, so results
				// of superseded lookups are dropped.
				if (!resolveId.Equals(result.AsyncState))
				{
					return;
				}
				try
				{
					// The first resolved address is used and remoteHost becomes its text form. Any
					// failure, including an empty address list, becomes PendingError and ends the
					// wait in SetRemoteHost.
					remoteAddress = System.Net.Dns.EndResolve(result).AddressList[0];
					remoteHost = remoteAddress.ToString();
				}
				catch (System.Exception e)
				{
					PendingError = new CoreException(e);
				}
				ThreadLockHelper.Pause(LockObject);
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		internal String GetRemoteHost()
		{
			return remoteHost;
		}

		internal void SetLocalHost(String host)
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (socket != null)
				{
					throw new CoreException(2119);
				}
				// The empty value is still stored before 1118 is thrown, and Open later replaces
				// an empty local host with the machine's host name.
				localHost = host != null ? host : "";
				if (localHost.Length == 0)
				{
					throw new CoreException(1118);
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		internal String GetLocalHost()
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (socket != null)
				{
					// While open, this reports the address the socket is actually bound to rather
					// than the stored name.
					return ((IPEndPoint) socket.LocalEndPoint).Address.ToString();
				}
				return localHost;
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		internal void SetReceiveBufferSize(int value)
		{
			// Applied to an open socket now and stored so that Open can replay it on the next
			// socket; a value the socket rejects throws before it is stored.
			if (socket != null)
			{
				socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.ReceiveBuffer, value);
			}
			receiveBufferSize = value;
		}

		internal int GetReceiveBufferSize()
		{
			return receiveBufferSize;
		}

		internal void SetSendBufferSize(int value)
		{
			if (socket != null)
			{
				socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.SendBuffer, value);
			}
			sendBufferSize = value;
		}

		internal int GetSendBufferSize()
		{
			return sendBufferSize;
		}

		internal void SetTimeToLive(int value)
		{
			// 0 is ignored and the earlier TTL is kept, so Open's replay of the default 0 leaves
			// the system value.
			if (value == 0)
			{
				return;
			}
			if (socket != null)
			{
				socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.IpTimeToLive, value);
			}
			timeToLive = value;
		}

		internal int GetTimeToLive()
		{
			return timeToLive;
		}

		internal void SetTypeOfService(int value)
		{
			// Skipped only when both the old and the new value are 0, so a non-zero type of
			// service can still be reset to 0.
			if (typeOfService == 0 && value == 0)
			{
				return;
			}
			if (socket != null)
			{
				socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.TypeOfService, value);
			}
			typeOfService = value;
		}

		internal int GetTypeOfService()
		{
			return typeOfService;
		}
		
		internal void SetDontRoute(bool value)
		{
			if (socket != null)
			{
				socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.DontRoute, value);
			}
			dontRoute = value;
		}

		internal bool GetDontRoute()
		{
			return dontRoute;
		}

		/// <summary>Dispose closes the socket.</summary>
		protected override void Dispose2(bool fullfinalize)
		{
			try
			{
				// Close errors raised as CoreException are swallowed during disposal.
				SetOpen(false);
			}
			catch (CoreException)
			{
			}
		}
		internal void SetOpen(bool open)
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (open)
				{
					if (socket != null)
					{
						// Opening twice throws 2104 instead of replacing the socket.
						throw new CoreException(2104);
					}
					Open();
				}
				else if (socket != null)
				{
					Close();
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		internal bool IsOpen()
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				return !(socket == null);
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		private void Open()
		{
			try
			{
				if (socket == null)
				{
					// With no local host set, the socket binds to the first address of the
					// machine's own host name.
					if (localHost.Length == 0)
					{
						localHost = System.Net.Dns.GetHostName();
					}
					IPEndPoint tmpEndPoint = new System.Net.IPEndPoint(System.Net.Dns.GetHostByName(localHost).AddressList[0], localPort);
					// Raw ICMP over IPv4; received datagrams include the IP header, which
					// OnReceived skips.
					socket = new System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Raw, System.Net.Sockets.ProtocolType.Icmp);
					socket.Bind(tmpEndPoint);
					if (useConnect)
					{
						// UseConnect needs a resolved remote address before opening; without one
						// this throws 102.
						if (remoteEndPoint == null)
						{
							if (remoteAddress == null)
							{
								throw new CoreException(102);
							}
							remoteEndPoint = new System.Net.IPEndPoint(remoteAddress, remotePort);
						}
						socket.Connect(remoteEndPoint);
					}
					socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.Broadcast, 1);
					// Each stored option is replayed in its own try, so one rejected option stops
					// neither the rest nor the open.
					try
					{
						SetSendBufferSize(sendBufferSize);
					}
					catch
					{
					}
					try
					{
						SetReceiveBufferSize(receiveBufferSize);
					}
					catch
					{
					}
					try
					{
						SetTimeToLive(timeToLive);
					}
					catch
					{
					}
					try
					{
						SetTypeOfService(typeOfService);
					}
					catch
					{
					}
					try
					{
						SetDontRoute(dontRoute);
					}
					catch
					{
					}
				}
				else
				{
					remoteEndPoint = socket.RemoteEndPoint;
				}
				senderEndPoint = null;
				// A fresh buffer of the current bufferLength, which may have changed while the
				// socket was closed.
				receiveBuffer = new byte[bufferLength];
				BeginReceive();
			}
			catch (System.Net.Sockets.SocketException e)
			{
				// On failure the half-built socket is closed so IsOpen stays false, and the error
				// is rethrown as CoreException.
				Close();
				throw new CoreException(e);
			}
			catch (CoreException)
			{
				Close();
				throw;
			}
		}

		private void Close()
		{

			if (socket != null)
			{
				try
				{
					socket.Close();
				}
				catch
				{
				}
			}
			// Nulling the field makes pending receive callbacks, whose state is the old socket,
			// return without re-arming.
			socket = null;
		}

		private void BeginReceive()
		{
			try
			{
				// Reset to any address before each receive; EndReceiveFrom overwrites it with the
				// sender.
				senderEndPoint = new System.Net.IPEndPoint(System.Net.IPAddress.Any, 0);
				socket.BeginReceiveFrom(receiveBuffer, 0, bufferLength, System.Net.Sockets.SocketFlags.None, ref senderEndPoint, receiveCallback, (Object) (socket));
			}
			catch (System.Net.Sockets.SocketException e)
			{
				// A failed start is reported through OnError rather than thrown, and no further
				// receive is queued.
				OnError(new CoreException(e));
			}
		}

		private void OnReceived(IAsyncResult result)
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (result.AsyncState != socket)
				{
					return;
				}
				try
				{
					// The first 20 bytes hold the IP header.
					int length = socket.EndReceiveFrom(result, ref senderEndPoint) - 20;
					// While receiving is disabled, the arrived packet is held here by polling
					// ReportProgress(100); it is dropped if the socket is closed or replaced
					// meanwhile.
					while (!receiveEnabled)
					{
						ReportProgress(100);
						if (result.AsyncState != socket)
						{
							return;
						}
					}
					// A datagram no longer than the IP header gives 0 or less and is skipped, but
					// the next receive is still queued.
					if (length > 0)
					{
						// Fewer than 8 bytes after the IP header is reported as error 15119
						// instead of being delivered.
						if (length < 8)
						{
							OnError(new CoreException(15119));
						}
						else
						{
							byte[] message = new byte[length];
							System.Array.Copy(receiveBuffer, 20, message, 0, length);
							// The checksum is verified by zeroing its field and recomputing it
							// over the whole message. For example, a 28-byte datagram gives an
							// 8-byte message and 4 bytes of data.
							ushort receivedChecksum = System.BitConverter.ToUInt16(message, 2);
							System.Array.Copy(System.BitConverter.GetBytes((ushort) 0), 0, message, 2, 2);
							ushort computedChecksum = ComputeChecksum(message, message.Length);
							int type = message[0];
							int code = message[1];
							int headerLength = 4;
							// Data passed to callbacks starts after the 4-byte type, code and
							// checksum header, so for echo messages it begins with the identifier
							// and sequence fields.
							byte[] data = new byte[message.Length - headerLength];
							System.Array.Copy(message, headerLength, data, 0, message.Length - headerLength);
							String address = ((IPEndPoint) senderEndPoint).Address.ToString();
							OnDataReceived(type, code, data, receivedChecksum == computedChecksum, address);
							// The callback may have closed or replaced the socket; returning here
							// avoids queuing a receive on it.
							if (result.AsyncState != socket)
							{
								return;
							}
						}
					}
				}
				catch (System.Net.Sockets.SocketException)
				{
					/* Ignore socket errors */
				}
				// Reached after each handled or skipped packet, keeping the receive loop running
				// on the same socket.
				BeginReceive();
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		internal void SetUseConnect(bool value)
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (socket != null)
				{
					// Connect mode is fixed while open (117) because Open applies it only when it
					// creates the socket.
					throw new CoreException(117);
				}
				useConnect = value;
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		internal bool GetUseConnect()
		{
			return useConnect;
		}
		
		internal void SendRange(byte[] buffer, int offset, int count)
		{
			// The slice is copied into its own array, so an offset or count outside the buffer
			// throws from Array.Copy.
			byte[] tmpBuffer = new byte[count];
			Array.Copy(buffer, offset, tmpBuffer, 0, count);
			SendPacket(tmpBuffer);
		}

		internal void SendPacket(byte[] data)
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (data == null)
				{
					// A null payload sends nothing and raises no error.
					return;
				}
				if (socket == null)
				{
					throw new CoreException(15109);
				}
				// The limit is bufferLength, which is the receive size including the 20-byte IP
				// header.
				if (data.Length > bufferLength)
				{
					throw new CoreException(15118);
				}
				// A 4-byte header plus the data, padded to an even length: 5 bytes of data give 9,
				// rounded up to 10.
				int packetLength = data.Length + 4;
				if (packetLength % 2 == 1)
				{
					packetLength++;
				}
				byte[] packet = new byte[packetLength];
				packet[0] = messageType;
				packet[1] = messageCode;
				// The checksum field is zeroed before summing and then filled with the result at
				// offset 2.
				System.Array.Copy(System.BitConverter.GetBytes((ushort) 0), 0, packet, 2, 2);
				System.Array.Copy(data, 0, packet, 4, data.Length);
				ushort checksum = ComputeChecksum(packet, packet.Length);
				byte[] checksumBytes = System.BitConverter.GetBytes(checksum);
				System.Array.Copy(checksumBytes, 0, packet, 2, 2);
				try
				{
					socket.Blocking = true;
					// The destination endpoint is built once from remoteAddress and reused until
					// SetRemoteHost clears it; with no address yet this throws 102.
					if (remoteEndPoint == null)
					{
						if (remoteAddress == null)
						{
							throw new CoreException(102);
						}
						remoteEndPoint = new System.Net.IPEndPoint(remoteAddress, remotePort);
					}
					socket.SendTo(packet, 0, packet.Length, System.Net.Sockets.SocketFlags.None, remoteEndPoint);
				}
				catch (System.Net.Sockets.SocketException e)
				{
					throw new CoreException(e);
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		internal void SetReceiveEnabled(bool value)
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				// OnReceived holds an arriving packet while this flag is false.
				receiveEnabled = value;
				ThreadLockHelper.Pause(LockObject);
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		internal bool GetReceiveEnabled()
		{
			return receiveEnabled;
		}

		internal void SetMaxDataLength(int value)
		{
			SetBufferLength(value);
		}

		internal int GetMaxDataLength()
		{
			return GetBufferLength();
		}

		internal void SetBufferLength(int value)
		{
			if (socket != null)
			{
				// Only changeable while closed (15112), because Open sizes the receive buffer from
				// this value.
				throw new CoreException(15112);
			}
			// Caps the value at 65536 and adds 20 for the IP header, e.g. 70000 stores 65556 and
			// GetBufferLength reports 65536.
			if (value > 65536)
			{
				value = 65536;
			}
			value += 20;
			bufferLength = value;
		}

		internal int GetBufferLength()
		{
			return bufferLength - 20;
		}

		public virtual void OnDataReceived(int type, int code, byte[] data, bool checksumValid, String address)
		{
			if (callbacks != null)
			{
				// The checksum result is passed as 1 when it matched and 0 when it did not.
				callbacks.OnDataIn(type, code, data, (checksumValid) ? 1 : 0, StringValue.FromText(address));
			}
		}

		public virtual void OnError(CoreException error)
		{
			// alerts the listener if an error occurs
			if (callbacks != null)
			{
				// A null error is reported as code 0 with the text "OK".
				if (error == null)
				{
					callbacks.OnError(0, StringValue.FromText("OK"));
				}
				else
				{
					callbacks.OnError(error.GetCode(), StringValue.FromText(error.Message));
				}
			}
		}

		public virtual void OnDisconnected()
		{
			if (callbacks != null)
			{
				callbacks.OnReadyToSend();
			}
		}
	}
}
