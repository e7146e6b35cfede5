/*
 * Wraps a UDP socket whose settings are kept in fields while closed and applied when SetOpen(true)
 * creates, binds and optionally connects it. Opening starts an asynchronous receive loop:
 * BeginReceive posts one receive, and OnBeginReceive copies the datagram, hands it with the
 * sender's address and port to the IUdpEvents observer, then posts the next receive. Sends go to
 * an endpoint built from the remote address and port, cached in remoteIpe until either changes.
 * Host names resolve asynchronously, with SetRemoteHost waiting for OnResolved. State changes and
 * callbacks run under the base class's LockObject.
 */
using nsoftware.core.Interop;
using System;
namespace nsoftware.core
{
    internal class UdpSocket : OperationContext
    {
        /// <summary>
        /// Stays null when the observer object does not implement IUdpEvents, and in that case
        /// received datagrams and errors are not reported.
        /// </summary>
        private IUdpEvents observers;
        private System.Net.Sockets.Socket socket = null;
        /// <summary>
        /// Size of the receive array; buffer is reallocated to this size on open, so a value set
        /// beforehand takes effect then.
        /// </summary>
        private int receiveBufSize = 4096;
        private byte[] buffer = new byte[4096];
        private System.String socketsAddress = "";
        private int remotePort = 0;
        private System.String localHost = "";
        private int localPort = 0;
        /// <summary>
        /// Values for the socket's own receive and send buffer options, separate from the receive
        /// array size.
        /// </summary>
        private int socketBufferSize = 2048;
        private int sendBufferSize = 2048;
        /// <summary>
        /// While false, the receive callback holds each datagram until SetReceiveReady(true).
        /// </summary>
        private bool receiveReady = true;
        private bool connectOnBind = false;
        private bool dontRoute = false;
        /// <summary>
        /// Zero leaves the TTL unapplied, because SetTtl skips zero.
        /// </summary>
        private int ttl = 0;
        private int typeOfService = 0;
        private bool reuseAddress = false;
        /// <summary>
        /// remoteIpe caches remoteAddress plus remotePort and is cleared whenever either is set;
        /// localIpe is filled by each receive with the sender's endpoint.
        /// </summary>
        private System.Net.IPAddress remoteAddress;
        private System.Net.EndPoint remoteIpe;
        private System.Net.EndPoint localIpe;
        private System.AsyncCallback resolveCB, beginReceiveCB;
        /// <summary>
        /// Incremented by each SetRemoteHost and passed as the lookup's state, so OnResolved
        /// ignores results from earlier lookups.
        /// </summary>
        private int resolveKey = 0;
        /// <summary>
        /// Constructs a new UdpSocket object with default values.
        /// </summary>
        internal UdpSocket(System.Object observerObject, System.Object sinkObject) : base(sinkObject)
        {
            //observer initialization
            if (observerObject is IUdpEvents)
                observers = (IUdpEvents)observerObject;
            //delegates initializations
            beginReceiveCB = new System.AsyncCallback(OnBeginReceive);
            resolveCB = new System.AsyncCallback(OnResolved);
            SetTimeout(10);
        }
        /// <summary>
        /// Adopts an existing socket under the lock, closing any socket held before.
        /// </summary>
        internal void SetSocket(System.Object socket)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (this.socket != null)
                    CloseSocket();
                this.socket = (System.Net.Sockets.Socket)socket;
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }
        internal System.Object GetSocket()
        {
            System.Object result = this.socket;
            return result;
        }
        internal void Send(byte[] s)
        {
            SendAll(s);
        }
        /// <summary>
        /// When open, reads the live value from the socket and caches it; when closed, returns the
        /// stored value.
        /// </summary>
        internal int GetTtl()
        {
            if (socket != null)
                ttl = (int)socket.GetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.IpTimeToLive);
            return ttl;
        }
        internal void SetTtl(int value)
        {
            ttl = value;
            // A value of zero is stored but not applied, leaving the system default.
            if (socket != null && value != 0)
                socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.IpTimeToLive, value);
        }
        internal int GetTypeOfService()
        {
            if (socket != null)
                typeOfService = (int)socket.GetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.TypeOfService);
            return typeOfService;
        }
        internal void SetTypeOfService(int value)
        {
            typeOfService = value;
            if (socket != null)
                socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.TypeOfService, value);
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
        /// Opening while already open raises 2104; closing when already closed does nothing.
        /// </summary>
        internal void SetOpen(bool val)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (val)
                {
                    if (socket != null)
                        throw new CoreException(2104);
                    StartListening();
                }
                else if (socket != null)
                    CloseSocket();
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
                return (socket != null);
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }
        /// <summary>
        /// Creates and binds the socket from the stored settings, then starts receiving. With no
        /// local host set, the machine's host name is used, and the first address DNS returns is
        /// bound with localPort. ReuseAddress is set before Bind because it only affects binding.
        /// Connect-on-bind needs a remote address and a nonzero port, or it raises 102. Any failure
        /// closes the socket before rethrowing, so a failed open leaves IsOpen false.
        /// </summary>
        private void StartListening()
        {
            try
            {
                if (socket == null)
                {
                    if (localHost.Length == 0)
                        localHost = System.Net.Dns.GetHostName();
                    System.Net.IPEndPoint localEndPoint = new System.Net.IPEndPoint(System.Net.Dns.GetHostByName(localHost).AddressList[0], localPort);
                    socket = new System.Net.Sockets.Socket(localEndPoint.AddressFamily, System.Net.Sockets.SocketType.Dgram, System.Net.Sockets.ProtocolType.Udp);
                    if (reuseAddress)
                        socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.ReuseAddress, 1);
                    socket.Bind(localEndPoint);
                    if (connectOnBind)
                    {
                        if (remoteIpe == null)
                        {
                            if (remoteAddress == null)
                                throw new CoreException(102);
                            if (remotePort == 0)
                                throw new CoreException(102);
                            remoteIpe = new System.Net.IPEndPoint(remoteAddress, remotePort);
                        }
                        socket.Connect(remoteIpe);
                    }
                    if (socketsAddress.Equals("255.255.255.255"))
                        socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.Broadcast, 1);
                    // Options are applied after binding with errors ignored, so an option the
                    // system refuses does not stop the socket from opening.
                    try { SetSendBufferSize(sendBufferSize); } catch { }
                    try { SetReceiveBufferSize(socketBufferSize); } catch { }
                    try { SetTtl(ttl); } catch { }
                    try { SetTypeOfService(typeOfService); } catch { }
                    try { SetDontRoute(dontRoute); } catch { }
                }
                else
                {
                    // An existing socket is kept, and its RemoteEndPoint becomes the send target.
                    remoteIpe = socket.RemoteEndPoint;
                }
                localIpe = null;
                // The receive array is sized here, which is why SetBufferSize only matters before
                // opening.
                buffer = new byte[receiveBufSize];
                BeginReceive();
            }
            catch (System.Net.Sockets.SocketException e)
            {
                // The socket is released before the error is rethrown as CoreException.
                CloseSocket();
                throw new CoreException(e);
            }
            catch (CoreException)
            {
                CloseSocket();
                throw;
            }
        }
        /// <summary>
        /// Close errors are ignored and the field is cleared, so receive callbacks still pending
        /// for the old socket see a different AsyncState and return.
        /// </summary>
        private void CloseSocket()
        {
            if (socket != null)
            {
                try
                {
                    socket.Close();
                }
                catch { }
            }
            socket = null;
        }
        /// <summary>
        /// Only allowed while closed (117), since connecting happens during open.
        /// </summary>
        internal void SetConnectOnBind(bool val)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (socket != null)
                    throw new CoreException(117);
                connectOnBind = val;
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }
        internal bool GetConnectOnBind()
        {
            return connectOnBind;
        }
        /// <summary>
        /// Only allowed while closed (2112), since the receive array is allocated during open.
        /// </summary>
        internal void SetBufferSize(int bufferSize)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (socket != null)
                    throw new CoreException(2112);
                this.receiveBufSize = bufferSize;
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }
        internal int GetBufferSize()
        {
            return receiveBufSize;
        }
        /// <summary>
        /// Sends one datagram to the remote endpoint under the lock, wrapping SocketException in
        /// CoreException. Null data is ignored. A closed socket raises 109, and a missing remote
        /// address or a zero port raises 102.
        /// </summary>
        internal void SendTo(byte[] data, int iOffset, int iLength)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (data == null)
                    return;
                if (socket != null)
                {
                    try
                    {
                        this.socket.Blocking = true;
                        if (remoteIpe == null)
                        {
                            if (remoteAddress == null)
                                throw new CoreException(102);
                            if (remotePort == 0)
                                throw new CoreException(102);
                            // The endpoint is built once and reused until SetRemoteHost or
                            // SetRemotePort clears it.
                            remoteIpe = new System.Net.IPEndPoint(remoteAddress, remotePort);
                        }
                        socket.SendTo(data, iOffset, iLength, System.Net.Sockets.SocketFlags.None, remoteIpe);
                    }
                    catch (System.Net.Sockets.SocketException e)
                    {
                        throw new CoreException(e);
                    }
                }
                else
                {
                    throw new CoreException(109);
                }
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }
        internal void SendAll(byte[] data)
        {
            SendTo(data, 0, data.Length);
        }
        internal void SetDontRoute(bool dontRoute)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                // The option is applied to the open socket first, so the cached value changes only
                // if the socket accepted it.
                if (socket != null)
                    socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.DontRoute, dontRoute);
                this.dontRoute = dontRoute;
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }
        internal bool GetDontRoute()
        {
            // When open, the live option value replaces the cached one.
            if (socket != null)
                this.dontRoute = (int)socket.GetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.DontRoute) != 0;
            return this.dontRoute;
        }
        public virtual bool GetReuseAddress()
        {
            return reuseAddress;
        }
        public virtual void SetReuseAddress(bool val)
        {
            // Only read when the socket is created, so a change while open takes effect at the
            // next open.
            reuseAddress = val;
        }
        /// <summary>
        /// Socket errors propagate and leave the cached value unchanged; StartListening calls this
        /// and SetSendBufferSize inside catches that ignore them.
        /// </summary>
        internal void SetReceiveBufferSize(int value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (socket != null)
                {
                    try
                    {
                        socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.ReceiveBuffer, value);
                    }
                    catch (System.Net.Sockets.SocketException e)
                    {
                        throw e;
                    }
                }
                socketBufferSize = value;
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }
        internal int GetReceiveBufferSize()
        {
            return socketBufferSize;
        }
        internal void SetSendBufferSize(int value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (socket != null)
                {
                    try
                    {
                        socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.SendBuffer, value);
                    }
                    catch (System.Net.Sockets.SocketException e)
                    {
                        throw e;
                    }
                }
                sendBufferSize = value;
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }
        internal int GetSendBufferSize()
        {
            return sendBufferSize;
        }
        /// <summary>
        /// Only allowed while closed (2119). Null or empty text is stored as empty before 1118 is
        /// raised, so the next open falls back to the machine's host name.
        /// </summary>
        internal void SetLocalHost(System.String value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (socket != null)
                {
                    throw new CoreException(2119);
                }
                localHost = value != null ? value : "";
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
        /// <summary>
        /// While open, reports the address actually bound rather than the configured text.
        /// </summary>
        internal System.String GetLocalHost()
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (socket != null)
                {
                    return ((System.Net.IPEndPoint)socket.LocalEndPoint).Address.ToString();
                }
                return localHost;
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }
        internal void SetLocalPort(int value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (socket != null)
                    throw new CoreException(2106);
                localPort = value;
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }
        /// <summary>
        /// While open, reports the bound port, so a configured port of 0 shows the port the system
        /// assigned.
        /// </summary>
        internal int GetLocalPort()
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (socket != null)
                {
                    return ((System.Net.IPEndPoint)socket.LocalEndPoint).Port;
                }
                return localPort;
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }
        /// <summary>
        /// Refused while open with connect-on-bind (114). The remote address and endpoint are
        /// cleared first. Empty text leaves them unset, an IP literal is used directly, and any
        /// other text starts an asynchronous DNS lookup. The method then keeps calling
        /// ReportProgress until OnResolved stores an address or a pending error.
        /// </summary>
        internal void SetRemoteHost(System.String value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (socket != null && connectOnBind)
                    throw new CoreException(114);
                resolveKey++;
                this.remoteAddress = null;
                this.remoteIpe = null;
                socketsAddress = value != null ? value : "";
                if (socketsAddress.Length == 0)
                    return;
                //it may already be an address:
                try
                {
                    this.remoteAddress = System.Net.IPAddress.Parse(socketsAddress);
                    return;
                }
                catch (System.FormatException) { }
                // Cleared so the wait loop reacts only to an error from this lookup.
                PendingError = null;
                System.Net.Dns.BeginResolve(socketsAddress, resolveCB, resolveKey);
                while (remoteAddress == null && PendingError == null)
                    ReportProgress(100);
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }
        /// <summary>
        /// Completes a lookup under the lock and drops results for an outdated resolveKey.
        /// Otherwise the first address returned becomes the remote address and its text replaces
        /// socketsAddress, with broadcast enabled on an open socket when that text is
        /// 255.255.255.255. Failures are stored in PendingError, which ends the wait in
        /// SetRemoteHost.
        /// </summary>
        internal void OnResolved(System.IAsyncResult ar)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (!resolveKey.Equals(ar.AsyncState))
                    return;
                try
                {
                    System.Net.IPHostEntry hostResult = System.Net.Dns.EndResolve(ar);
                    this.remoteAddress = hostResult.AddressList[0];
                    socketsAddress = this.remoteAddress.ToString();
                    if (socket != null && socketsAddress.Equals("255.255.255.255"))
                        socket.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.Broadcast, 1);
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
        internal System.String GetRemoteHost()
        {
            return socketsAddress;
        }
        internal void SetRemotePort(int value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (socket != null && connectOnBind)
                    throw new CoreException(114);
                // Clears the cached endpoint so the next send rebuilds it with the new port.
                this.remoteIpe = null;
                remotePort = value;
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }
        internal int GetRemotePort()
        {
            return remotePort;
        }
        /// <summary>
        /// Sets up a <b>Datagram</b> internal event.
        /// </summary>
        public virtual void OnReceive(byte[] data, StringValue addr, int port)
        {
            // Forwards to the observer's DatagramIn; without an observer the datagram is dropped.
            if (observers != null)
            {
                observers.DatagramIn(data, addr, port);
            }
        }
        /// <summary>
        /// Sets up a <b>Message</b> internal event. 
        /// </summary>
        public virtual void OnError(CoreException e)
        {
            // Reports the error code and message through the observer's Message event; receive
            // errors arrive here instead of being thrown.
            if (observers != null)
            {
                observers.Message(e.GetMessageType(), StringValue.FromText(e.Message));
            }
        }
        /// <summary>
        /// Setting false makes the receive callback hold the current datagram, polling until the
        /// value is true again.
        /// </summary>
        internal void SetReceiveReady(bool newValue)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                receiveReady = newValue;
                ThreadLockHelper.Pause(LockObject);
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }
        internal bool IsReceiveReady()
        {
            return receiveReady;
        }
        /// <summary>
        /// Posts one asynchronous receive into buffer. localIpe is reset to an any-address endpoint
        /// as the slot ReceiveFrom fills with the sender. The socket itself is passed as state so
        /// the callback can tell whether it has since been closed or replaced. A SocketException is
        /// reported through OnError, and no further receive is posted.
        /// </summary>
        private void BeginReceive()
        {
            try
            {
                this.localIpe = new System.Net.IPEndPoint(System.Net.IPAddress.Any, 0);
                socket.BeginReceiveFrom(buffer, 0, receiveBufSize, System.Net.Sockets.SocketFlags.None, ref this.localIpe, beginReceiveCB, socket);
            }
            catch (System.Net.Sockets.SocketException e)
            {
                OnError(new CoreException(e));
            }
        }
        /// <summary>
        /// Handles one received datagram under the lock and then posts the next receive, so only
        /// one receive is outstanding at a time. Callbacks for a socket that is no longer current
        /// return without posting. The datagram is copied out of the shared buffer at its exact
        /// length before the observer sees it.
        /// </summary>
        private void OnBeginReceive(System.IAsyncResult ar)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (ar.AsyncState != socket)
                    return;
                try
                {
                    int dataLength = socket.EndReceiveFrom(ar, ref localIpe);
                    // The socket may be closed or replaced while waiting, so the check is repeated
                    // on each pass.
                    while (!receiveReady) //block event handler until receiving is ready
                    {
                        ReportProgress(100);
                        if (ar.AsyncState != socket)
                            return;
                    }
                    byte[] data = new byte[dataLength];
                    System.Array.Copy(buffer, 0, data, 0, dataLength);
                    OnReceive(data, StringValue.FromText(((System.Net.IPEndPoint)(this.localIpe)).Address.ToString()), ((System.Net.IPEndPoint)(this.localIpe)).Port);
                    // The observer may have closed or replaced the socket, in which case no new
                    // receive is posted.
                    if (ar.AsyncState != socket)
                        return;
                }
                catch (System.Net.Sockets.SocketException) { }
                // Reached after a delivered datagram or a SocketException; the failed receive is
                // dropped and the loop keeps receiving.
                BeginReceive();
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }
    }
}
