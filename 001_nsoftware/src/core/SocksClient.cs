/*
 * Opens a network connection to a destination, either directly or through an HTTP CONNECT, SOCKS4,
 * SOCKS4a or SOCKS5 proxy, and passes received data and connection events to the owner's
 * IIpportEvents handlers. Setters store their values under LockObject, and most of them refuse
 * changes unless the client is Idle or Disconnecting. OpenOrClose and StartConnection point the
 * BufferedSocket at the proxy or the destination, activate it, and block until the state changes
 * whenever a Timeout is set. HandleError with a null error sends the proxy handshake, and each
 * reply chunk comes back through ProcessData, which routes it by proxyType until
 * CompleteConnection sets Connected and restores the user's line settings. Errors are kept in
 * PendingError, and results raised off the worker thread are queued in pendingOperation, then
 * dispatched by SetWorker or ReportProgress on the worker.
 */
namespace nsoftware.core
{
    using nsoftware.core.Interop;
    using System;
    using System.Net;
    using System.Net.Sockets;
    using System.Runtime.CompilerServices;
    using System.Threading;

    /// <summary>
    /// The state moves from Idle to Connecting to Connected, and back to Idle when a link ends or
    /// fails, with Disconnecting in between while a close runs. Proxy, destination and credential
    /// settings can change only in Idle or Disconnecting. Line settings such as EOL, MaxLineLength
    /// and AcceptData can change at any time, but they reach the socket only while Connected or
    /// when a connection completes.
    /// </summary>
    internal class SocksClient : OperationContext
    {
        /// <summary>
        /// These values are accepted by SetFirewallType and switched on in HandleError and
        /// ProcessData. Any other value sends no handshake, and data arriving before Connected is
        /// left unhandled.
        /// </summary>
        public const int ProxyNone = 0;
        public const int ProxyHttp = 1;
        public const int ProxySocks4 = 2;
        public const int ProxySocks5 = 3;
        public const int ProxySocks4a = 4;
        /// <summary>
        /// This is the leading byte of the array built by EncodeDestinationAddress. 1 and 3 are
        /// also the SOCKS5 address-type codes for IPv4 and a domain name, which is why
        /// SendSocks5ConnectRequest can copy that array unchanged.
        /// </summary>
        private const int AddressTypeIpv4 = 1;
        private const int AddressTypeDomain = 3;
        private const int StateIdle = 0;
        private const int StateConnecting = 1;
        private const int StateConnected = 2;
        private const int StateDisconnecting = 3;
        /// <summary>
        /// These are the steps of the SOCKS5 exchange. Each reply is read at a fixed size chosen by
        /// the step before it, and ProcessSocks5Response advances the step one reply at a time.
        /// </summary>
        private const int Socks5Idle = 0;
        private const int Socks5SelectingMethod = 1;
        private const int Socks5Authenticating = 2;
        private const int Socks5Requesting = 3;
        private const int Socks5ReadingAddress = 4;
        /// <summary>
        /// StartConnection picks one of these. WaitBlocking makes it loop until a handler changes
        /// the state, so negotiation failures must also force Idle to end that loop.
        /// </summary>
        private const int WaitBlocking = 1;
        private const int WaitNonBlocking = 2;
        private int state;
        private int socks5State;
        /// <summary>
        /// This is the SOCKS4 reply code for a granted request. Rejection codes 91 to 93 index
        /// Socks4ReplyMessages as the code minus 90.
        /// </summary>
        private const int Socks4Granted = 90;
        private static StringValue HttpVersion;
        private static StringValue[] Socks5ReplyMessages;
        private static StringValue[] Socks4ReplyMessages;
        /// <summary>
        /// This stays null when the owner does not implement IIpportEvents; the Notify methods then
        /// call no handler.
        /// </summary>
        private IIpportEvents events;
        private BufferedSocket socket;
        private int waitMode;
        private int proxyPort;
        private int proxyType;
        private int destinationPort;
        /// <summary>
        /// Holds the EOL setting. It becomes the socket terminator only while Connected, because
        /// HTTP negotiation uses its own LF terminator.
        /// </summary>
        private byte[] initialData;
        /// <summary>
        /// Holds the HTTP proxy's first reply line, without its trailing CR. It stays null until
        /// that line is complete.
        /// </summary>
        private byte[] statusLine;
        /// <summary>
        /// Holds the AcceptData setting. ApplySocketSettings applies it when a connection
        /// completes, and SetAcceptData applies it directly while Connected.
        /// </summary>
        private bool keepAlive;
        /// <summary>
        /// Holds the MaxLineLength setting, 0x800 (2048) by default. Negotiation replaces it with
        /// fixed reply sizes until the connection completes.
        /// </summary>
        private int bufferSize;
        private StringValue proxyHost;
        private StringValue destinationHost;
        private StringValue userName;
        private StringValue password;
        /// <summary>
        /// Holds the base64 of user:password, or a value set directly. SendHttpConnect adds the
        /// authorization line only when this is non-empty.
        /// </summary>
        private StringValue proxyAuthorization;
        /// <summary>
        /// These bytes are sent unchanged after the CONNECT request lines and before the closing
        /// CrLfPattern.
        /// </summary>
        private byte[] extraHeaders;
        /// <summary>
        /// Collects the pieces of the status line that arrive before the LF terminator completes
        /// it.
        /// </summary>
        private ByteBuffer headerBuffer;
        private PendingOperation pendingOperation;
        /// <summary>
        /// This is false only while CompleteConnection runs. During that window ReportProgress
        /// still dispatches queued results but does not call ProcessReceived.
        /// </summary>
        private bool allowProcessing;

        /// <summary>
        /// Creates a client whose ForwardingConnection is given no existing socket.
        /// </summary>
        public SocksClient(object owner, object context) : this(owner, null, context)
        {
        }

        /// <summary>
        /// The owner is taken as the event sink only if it implements IIpportEvents.
        /// pendingOperation is created before the socket, and the socket receives this client and
        /// the optional existing socket.
        /// </summary>
        public SocksClient(object owner, Socket existingSocket, object context) : base(context)
        {
            this.state = StateIdle;
            this.socks5State = Socks5Idle;
            this.proxyType = ProxyNone;
            this.keepAlive = true;
            this.initialData = ComponentBase.EmptyBytes;
            this.bufferSize = 0x800;
            this.proxyHost = StringValue.FromText("");
            this.destinationHost = StringValue.FromText("");
            this.userName = StringValue.FromText("");
            this.password = StringValue.FromText("");
            this.proxyAuthorization = StringValue.FromText("");
            this.extraHeaders = ComponentBase.EmptyBytes;
            this.headerBuffer = new ByteBuffer();
            this.allowProcessing = true;
            if (owner is IIpportEvents)
            {
                this.events = (IIpportEvents) owner;
            }
            this.pendingOperation = new PendingOperation(this);
            this.socket = new ForwardingConnection(this, existingSocket, context);
        }

        /// <summary>
        /// The worker is passed on to the socket so that both sides agree on which thread delivers
        /// events.
        /// </summary>
        protected void SetWorker(Thread worker)
        {
            base.SetWorker(worker);
            ((OperationContext) this.socket).SetWorker(worker);
            // With the worker cleared, no thread remains to run a queued result later, so it is
            // dispatched now.
            if (worker == null)
            {
                this.pendingOperation.Dispatch();
            }
        }

        internal override void ReportProgress(int progress)
        {
            base.ReportProgress(progress);
            // Queued results and received data are handled only on the worker thread. Queued
            // results go first, so callers blocked in WaitForCompletion are released before more
            // data is read.
            if (Thread.CurrentThread == base.Worker)
            {
                this.pendingOperation.Dispatch();
                if (this.allowProcessing)
                {
                    this.socket.ProcessReceived();
                }
            }
        }

        public override void ResetState(bool reset)
        {
            base.ResetState(reset);
            this.socket.ResetState(reset);
        }

        /// <summary>
        /// Hands an existing socket to the connection. This is refused with 0x2ee0 unless the
        /// client is Idle.
        /// </summary>
        public void Write(object value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (this.state != StateIdle)
                {
                    throw new CoreException(0x2ee0);
                }
                this.socket.AttachSocket(value);
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public object GetSocketHandle()
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                // Returns null while connecting, disconnecting or idle, even though the socket may
                // already exist.
                return ((this.state == StateConnected) ? this.socket.GetSocketHandle() : null);
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        /// <summary>
        /// The destination setters throw 0x65 or 100 before any open is tried if the client is
        /// neither Idle nor Disconnecting.
        /// </summary>
        public void Connect(StringValue host, int port)
        {
            this.SetDestinationHost(host);
            this.SetDestinationPort(port);
            this.OpenOrClose(true);
        }

        public void Disconnect()
        {
            this.OpenOrClose(false);
        }

        /// <summary>
        /// Dispose drops the connection without waiting.
        /// </summary>
        protected override void Dispose2(bool fullfinalize)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                // A start time of 0 selects WaitNonBlocking. Errors are swallowed so that disposal
                // continues.
                this.StartConnection(false, 0L);
            }
            catch (CoreException)
            {
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public void SendBytes(byte[] data)
        {
            this.WriteBytes(data);
        }

        public StringValue GetFirewallHost() => 
            this.proxyHost;

        public void SetFirewallHost(StringValue value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if ((this.state != StateIdle) && (this.state != StateDisconnecting))
                {
                    throw new CoreException(0x1f6);
                }
                // Null is stored as EmptyBuffer, so GetFirewallHost returns an empty value rather
                // than null.
                this.proxyHost = (value != null) ? value : ComponentBase.EmptyBuffer;
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public int GetFirewallPort() => 
            this.proxyPort;

        public void SetFirewallPort(int value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if ((this.state != StateIdle) && (this.state != StateDisconnecting))
                {
                    throw new CoreException(0x1f7);
                }
                this.proxyPort = value;
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public int GetFirewallType() => 
            this.proxyType;

        public void SetFirewallType(int value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if ((this.state != StateIdle) && (this.state != StateDisconnecting))
                {
                    throw new CoreException(0x1f5);
                }
                this.proxyType = value;
                // A default port is filled in only when none is set: 80 for HTTP, 0x438 (1080) for
                // every other type, including ProxyNone. For example, SetFirewallType(ProxySocks5)
                // on a fresh client sets 1080, and a later SetFirewallType(ProxyHttp) keeps 1080
                // because the port is no longer 0.
                if (this.proxyPort == 0)
                {
                    this.proxyPort = (value == ProxyHttp) ? 80 : 0x438;
                }
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        /// <summary>
        /// Builds the Basic credential by joining user, a colon and password, converting the result
        /// with ToDefaultBytes, and base64-encoding it. For example, user "a" and password "b" give
        /// "a:b", bytes 61 3A 62, encoded as "YTpi". When both are empty the value is cleared.
        /// </summary>
        private void UpdateProxyAuthorization()
        {
            if ((this.userName.Length() != 0) || (this.password.Length() != 0))
            {
                ContentCodec codec = new ContentCodec(null, new object());
                codec.EncodingKind = ContentCodec.EncodingBase64;
                codec.SetDecodedData(MimeHeaderCodec.ToDefaultBytes(StringValue.Concat(StringValue.Concat(this.userName, StringValue.FromText(":")), this.password)));
                try
                {
                    // An encoding error is ignored, and whatever GetEncodedData then holds becomes
                    // proxyAuthorization.
                    codec.Run(ContentCodec.StateEncodeBuffer);
                }
                catch (CoreException)
                {
                }
                this.proxyAuthorization = MimeHeaderCodec.ToAsciiString(codec.GetEncodedData());
            }
            else
            {
                this.proxyAuthorization = StringValue.FromText("");
            }
        }

        public StringValue GetFirewallUser() => 
            this.userName;

        public void SetFirewallUser(StringValue value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if ((this.state != StateIdle) && (this.state != StateDisconnecting))
                {
                    throw new CoreException(504);
                }
                this.userName = (value != null) ? value : ComponentBase.EmptyBuffer;
                // This recomputes proxyAuthorization and replaces any value set through
                // SetProxyAuthorization. For a direct value to take effect, it must be set after
                // the credentials.
                this.UpdateProxyAuthorization();
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public StringValue GetFirewallPassword() => 
            this.password;

        public void SetFirewallPassword(StringValue value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if ((this.state != StateIdle) && (this.state != StateDisconnecting))
                {
                    throw new CoreException(0x1f9);
                }
                this.password = (value != null) ? value : ComponentBase.EmptyBuffer;
                this.UpdateProxyAuthorization();
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public StringValue GetProxyAuthorization() => 
            this.proxyAuthorization;

        public void SetProxyAuthorization(StringValue value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if ((this.state != StateIdle) && (this.state != StateDisconnecting))
                {
                    throw new CoreException(0x1fa);
                }
                // The value is stored as given; SendHttpConnect places it straight after
                // "Proxy-authorization: basic ".
                this.proxyAuthorization = (value != null) ? value : ComponentBase.EmptyBuffer;
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public byte[] GetFirewallData() => 
            this.extraHeaders;

        public void SetFirewallDataRange(byte[] data, int offset, int count)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if ((this.state != StateIdle) && (this.state != StateDisconnecting))
                {
                    throw new CoreException(0x1fb);
                }
                if (data == null)
                {
                    this.extraHeaders = ComponentBase.EmptyBytes;
                }
                else
                {
                    // Copies count bytes starting at offset into a new array, so later writes to
                    // the caller's array do not change the stored headers.
                    this.extraHeaders = new byte[count];
                    SystemHelper.CopyArray(data, offset, this.extraHeaders, 0, count);
                }
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public void SetFirewallData(byte[] data)
        {
            if (data == null)
            {
                this.SetFirewallDataRange(data, 0, 0);
            }
            else
            {
                this.SetFirewallDataRange(data, 0, data.Length);
            }
        }

        public void SetLocalHost(StringValue value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                // Unlike the proxy and destination settings, no state check is made here; the
                // value goes straight to the socket.
                this.socket.SetLocalHost(StringValue.ToNativeString(value));
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public StringValue GetLocalHost() => 
            StringValue.FromText(this.socket.GetLocalAddress());

        public void SetLocalPort(int value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                // As with the local host, this is forwarded without a state check.
                this.socket.SetLocalPort(value);
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public int GetLocalPort() => 
            this.socket.GetLocalPort();

        public void SetDestinationHost(StringValue value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if ((this.state != StateIdle) && (this.state != StateDisconnecting))
                {
                    throw new CoreException(0x65);
                }
                this.destinationHost = (value != null) ? value : ComponentBase.EmptyBuffer;
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public StringValue GetDestinationHost() => 
            this.destinationHost;

        public void SetDestinationPort(int value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if ((this.state != StateIdle) && (this.state != StateDisconnecting))
                {
                    throw new CoreException(100);
                }
                this.destinationPort = value;
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public int GetDestinationPort() => 
            this.destinationPort;

        /// <summary>
        /// Opening fails with 0x451 while Connecting and with 0x68 while Connected. Closing is
        /// allowed in any state, and StartConnection returns at once if the socket is already
        /// disconnected.
        /// </summary>
        public void OpenOrClose(bool open)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (open)
                {
                    if (this.state == StateConnecting)
                    {
                        throw new CoreException(0x451);
                    }
                    if (this.state == StateConnected)
                    {
                        throw new CoreException(0x68);
                    }
                }
                // A Timeout of 0 gives a start time of 0, which StartConnection treats as
                // non-blocking.
                long startTime = (base.Timeout == 0) ? ((long) 0) : SystemHelper.CurrentTimeMillis();
                this.StartConnection(open, startTime);
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        /// <summary>
        /// Both callers, OpenOrClose and Dispose2, hold LockObject around this call.
        /// </summary>
        internal void StartConnection(bool open, long startTime)
        {
            if (open)
            {
                // With a proxy, the socket dials the proxy; the real destination is sent later
                // inside the handshake.
                if (this.proxyType != ProxyNone)
                {
                    this.socket.SetRemoteHost(StringValue.ToNativeString(this.proxyHost));
                    this.socket.SetRemotePort(this.proxyPort);
                }
                else
                {
                    this.socket.SetRemoteHost(StringValue.ToNativeString(this.destinationHost));
                    this.socket.SetRemotePort(this.destinationPort);
                }
                this.state = StateConnecting;
                // Clears the previous attempt's error so that HandleError and ProcessData can
                // record a fresh one; while it is set, ProcessData ignores all data.
                this.PendingError = null;
            }
            else
            {
                if (this.socket.IsDisconnected())
                {
                    return;
                }
                this.state = StateDisconnecting;
            }
            // A Timeout of 0 gives a start time of 0, so the call returns at once. Otherwise it
            // blocks until a handler moves the state off the value just set: Connected or Idle for
            // an open, Idle for a close.
            this.waitMode = (startTime == 0) ? WaitNonBlocking : WaitBlocking;
            // The state just set is saved so that the wait loop can detect the first change made
            // by a handler.
            int previousState = this.state;
            this.socket.SetTimeout(base.Timeout);
            // Receiving is turned on regardless of AcceptData, because the handshake replies must
            // be read. ApplySocketSettings later applies AcceptData.
            this.socket.SetReceiveEnabled(true);
            try
            {
                this.socket.Activate(open, startTime);
            }
            catch (CoreException activateError)
            {
                // A failed activation returns the state to Idle, so a later open is not refused as
                // already Connecting.
                this.state = StateIdle;
                throw activateError;
            }
            if (this.waitMode == WaitBlocking)
            {
                // The state changes through other paths: CompleteConnection sets Connected, while
                // HandleError, HandleFailure and blocking-mode negotiation failures set Idle.
                while (previousState == this.state)
                {
                    try
                    {
                        // Any CoreException raised while waiting ends the attempt: the state goes
                        // to Idle and the socket is deactivated before the error is rethrown.
                        base.ReportElapsedTime(startTime);
                    }
                    catch (CoreException waitError)
                    {
                        this.state = StateIdle;
                        this.socket.Activate(false, 0L);
                        throw waitError;
                    }
                }
            }
        }

        public bool IsConnected() => 
            ((this.state == StateConnected) ? true : false);

        /// <summary>
        /// The value is always stored, but it reaches the socket only while Connected; otherwise
        /// ApplySocketSettings applies it when the connection completes.
        /// </summary>
        public void SetAcceptData(bool value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                this.keepAlive = value;
                if (this.state == StateConnected)
                {
                    this.socket.SetReceiveEnabled(value);
                }
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public bool GetAcceptData() => 
            this.keepAlive;

        public void SetEol(byte[] data)
        {
            if (data == null)
            {
                this.SetEolRange(data, 0, 0);
            }
            else
            {
                this.SetEolRange(data, 0, data.Length);
            }
        }

        /// <summary>
        /// Null clears the terminator to an empty array. The copy is pushed to the socket only
        /// while Connected, so a change made during negotiation does not disturb the handshake's LF
        /// terminator.
        /// </summary>
        public void SetEolRange(byte[] data, int offset, int count)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (data == null)
                {
                    this.initialData = ComponentBase.EmptyBytes;
                }
                else
                {
                    this.initialData = new byte[count];
                    SystemHelper.CopyArray(data, offset, this.initialData, 0, count);
                }
                if (this.state == StateConnected)
                {
                    this.socket.SetTerminator(this.initialData);
                }
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public byte[] GetEol() => 
            this.initialData;

        public void WriteBytes(byte[] data)
        {
            // A null array throws before any lock is taken, because its Length is read here.
            this.WriteRange(data, 0, data.Length);
        }

        /// <summary>
        /// Writing is allowed only while Connected and otherwise fails with 0x475. A start time and
        /// timeout of 0 are passed to SendCore.
        /// </summary>
        public void WriteRange(byte[] data, int offset, int count)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (this.state != StateConnected)
                {
                    throw new CoreException(0x475);
                }
                this.socket.SendCore(data, offset, count, 0L, 0);
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        internal void WriteAt(byte[] data, long startTime, int timeout)
        {
            this.WriteChunk(data, 0, data.Length, startTime, timeout);
        }

        /// <summary>
        /// Works like WriteRange, but passes the caller's start time and timeout to SendCore.
        /// </summary>
        internal void WriteChunk(byte[] data, int offset, int count, long startTime, int timeout)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                if (this.state != StateConnected)
                {
                    throw new CoreException(0x475);
                }
                this.socket.SendCore(data, offset, count, startTime, timeout);
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public int GetBytesSent()
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                // Reports 0 unless Connected, whatever the socket has counted.
                return ((this.state == StateConnected) ? this.socket.GetTransferredCount() : 0);
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public void SetMaxLineLength(int value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                // The value is kept for the next connection and applied now only if Connected,
                // because negotiation relies on its own fixed reply sizes.
                this.bufferSize = value;
                if (this.state == StateConnected)
                {
                    this.socket.SetBufferSize(value);
                }
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public int GetMaxLineLength() => 
            this.bufferSize;

        public void SetLinger(bool value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                this.socket.SetLinger(value);
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public bool GetLinger() => 
            this.socket.GetLinger();

        public void SetKeepAlive(bool value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                this.socket.SetKeepAlive(value);
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public bool GetKeepAlive() => 
            this.socket.GetKeepAlive();

        public void SetInBufferSize(int value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                this.socket.SetReceiveBufferSize(value);
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public int GetInBufferSize() => 
            this.socket.GetReceiveBufferSize();

        public void SetOutBufferSize(int value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                this.socket.SetSendBufferSize(value);
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public int GetOutBufferSize() => 
            this.socket.GetSendBufferSize();

        public override void SetTimeout(int value)
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                // A positive value, or any value while Connected, reaches the socket now. A 0 set
                // while idle reaches it at the next StartConnection, which always pushes Timeout.
                base.Timeout = value;
                if ((value > 0) || (this.state == StateConnected))
                {
                    this.socket.SetTimeout(value);
                }
                ThreadLockHelper.Pause(LockObject);
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }

        public override int GetTimeout() => 
            base.Timeout;

        /// <summary>
        /// Builds "CONNECT host:port HTTP/1.0", a NewLine, and an optional "Proxy-authorization:
        /// basic" line, then sends extraHeaders and the closing CrLfPattern. For example, host
        /// example.com on port 443 with no credentials sends "CONNECT example.com:443 HTTP/1.0"
        /// followed by the closing empty line.
        /// </summary>
        private void SendHttpConnect()
        {
            StringValue requestLine = StringValue.FromText(string.Concat(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.FromText("CONNECT "), this.destinationHost), StringValue.FromText(":"))), this.destinationPort, " "));
            StringValue authorizationLine = (this.proxyAuthorization.Length() > 0) ? StringValue.Concat(StringValue.Concat(StringValue.FromText("Proxy-authorization: basic "), this.proxyAuthorization), ComponentBase.NewLine) : ComponentBase.EmptyBuffer;
            StringValue request = StringValue.Concat(StringValue.Concat(StringValue.Concat(requestLine, HttpVersion), ComponentBase.NewLine), authorizationLine);
            // The request text goes first, then any extra headers, then the empty line; the three
            // Send calls must stay in this order.
            this.socket.Send(MimeHeaderCodec.ToDefaultBytes(StringValue.FromText(request.ToString())));
            if (this.extraHeaders.Length > 0)
            {
                this.socket.Send(this.extraHeaders);
            }
            this.socket.Send(ComponentBase.CrLfPattern);
        }

        /// <summary>
        /// Reads the proxy reply line by line. The first line is kept as statusLine, later header
        /// lines are skipped, and the empty line that ends the headers triggers the status check.
        /// </summary>
        private void ProcessHttpResponse(byte[] data, bool lineComplete)
        {
            if (this.statusLine == null)
            {
                if (lineComplete)
                {
                    int length = data.Length;
                    // A CRLF line arrives with CR as its last byte, and that byte is dropped. For
                    // example, "HTTP/1.0 200 OK" plus CR becomes "HTTP/1.0 200 OK".
                    if (data[data.Length - 1] == 13)
                    {
                        length--;
                        this.statusLine = this.headerBuffer.Append(data, 0, length).ToArray();
                    }
                    else
                    {
                        // Without a CR, the chunk is used directly when no earlier pieces were
                        // buffered.
                        this.statusLine = (this.headerBuffer.Length() == 0) ? data : this.headerBuffer.Append(data).ToArray();
                    }
                }
                else
                {
                    // An incomplete piece of the status line is held until the rest arrives.
                    this.headerBuffer.Append(data);
                }
            }
            else if (lineComplete && ((data.Length == 0) || (data[0] == 13)))
            {
                // Only an empty line, or one starting with CR, ends the headers; any other header
                // line after the status line is ignored.
                try
                {
                    // Index 9 is the first digit of the status code: in "HTTP/1.0 200 OK", 'H' is
                    // at 0 and '2' (50) is at 9. Any other status fails with the status line.
                    if (this.statusLine[9] == 50)
                    {
                        this.CompleteConnection();
                    }
                    else
                    {
                        throw new CoreException(0x76, MimeHeaderCodec.ToAsciiString(this.statusLine));
                    }
                }
                catch (CoreException)
                {
                    throw;
                }
                catch (Exception)
                {
                    // This path is reached, for example, when statusLine is shorter than ten
                    // bytes, so index 9 does not exist.
                    throw new CoreException(0x1fc);
                }
            }
        }

        /// <summary>
        /// Builds the SOCKS4 CONNECT request: version 4, command 1, port high byte then low byte,
        /// four IPv4 bytes, the user name, and a closing 0. For example, port 8080 gives bytes 31
        /// and 144 (31 × 256 + 144 = 8080), and user "bob" makes 3 + 9 = 12 bytes.
        /// </summary>
        private void SendSocks4Request()
        {
            byte[] address = this.EncodeDestinationAddress();
            // A name is resolved locally to its first address, and the address text replaces
            // destinationHost, so GetDestinationHost returns that address afterwards.
            if (address[0] != AddressTypeIpv4)
            {
                try
                {
                    this.destinationHost = StringValue.FromText(Dns.GetHostByName(StringValue.ToNativeString(this.destinationHost)).AddressList[0].ToString());
                    address = this.EncodeDestinationAddress();
                }
                catch (Exception)
                {
                    // Any lookup failure becomes 0x76, the code that SendSocks4aRequest watches
                    // for.
                    throw new CoreException(0x76, StringValue.FromText("Only regular ip addresses are accepted."));
                }
            }
            byte[] user = MimeHeaderCodec.ToDefaultBytes(this.userName);
            // The request is 8 fixed bytes, then the user name, then one closing 0.
            byte[] request = new byte[user.Length + 9];
            request[0] = 4;
            request[1] = 1;
            request[2] = (byte) (this.destinationPort >> 8);
            request[3] = (byte) (this.destinationPort & 0xff);
            SystemHelper.CopyArray(address, 1, request, 4, 4);
            SystemHelper.CopyArray(user, 0, request, 8, user.Length);
            request[request.Length - 1] = 0;
            this.socket.Send(request);
        }

        private void ProcessSocks4Response(byte[] data, bool lineComplete)
        {
            // data[1] is the reply code inside the 8-byte SOCKS4 reply.
            if (data[1] == Socks4Granted)
            {
                this.CompleteConnection();
            }
            else
            {
                StringValue message;
                try
                {
                    // Codes below 90 or above 93 fall outside the array, and the catch then keeps
                    // only the number.
                    message = StringValue.Concat(StringValue.FromText(data[1] + ": "), Socks4ReplyMessages[data[1] - Socks4Granted]);
                }
                catch (Exception)
                {
                    message = StringValue.FromText(data[1] + ": ");
                }
                throw new CoreException(0x76, message);
            }
        }

        /// <summary>
        /// Tries plain SOCKS4 first. Only when the name cannot be resolved locally (0x76) does it
        /// send the SOCKS4a form, which carries the host name for the proxy to resolve; other
        /// errors propagate.
        /// </summary>
        private void SendSocks4aRequest()
        {
            try
            {
                this.SendSocks4Request();
            }
            catch (CoreException error)
            {
                if (error.GetCode() != 0x76)
                {
                    throw error;
                }
                byte[] user = MimeHeaderCodec.ToDefaultBytes(this.userName);
                byte[] address = this.EncodeDestinationAddress();
                int length = address.Length;
                byte[] request = new byte[8 + user.Length + 1 + (length - 2) + 1];
                request[0] = 4;
                request[1] = 1;
                request[2] = (byte) (this.destinationPort >> 8);
                request[3] = (byte) (this.destinationPort & 0xff);
                request[4] = request[5] = request[6] = 0;
                request[7] = 1;
                SystemHelper.CopyArray(user, 0, request, 8, user.Length);
                request[8 + user.Length] = 0;
                SystemHelper.CopyArray(address, 2, request, 9 + user.Length, length - 2);
                request[request.Length - 1] = 0;
                this.socket.Send(request);
            }
        }

        private void SendSocks5Greeting()
        {
            // Version 5 with two offered methods: 0 (no authentication) and 2 (user name and
            // password).
            this.socket.Send(new byte[] { 5, 2, 0, 2 });
        }

        /// <summary>
        /// User/password sub-negotiation: version 1, name length, name, password length, password.
        /// Each length is a single byte.
        /// </summary>
        private void SendSocks5Credentials()
        {
            byte[] user = MimeHeaderCodec.ToDefaultBytes(this.userName);
            byte[] secret = MimeHeaderCodec.ToDefaultBytes(this.password);
            byte[] request = new byte[3 + user.Length + secret.Length];
            request[0] = 1;
            request[1] = (byte) user.Length;
            SystemHelper.CopyArray(user, 0, request, 2, user.Length);
            request[2 + user.Length] = (byte) secret.Length;
            SystemHelper.CopyArray(secret, 0, request, 3 + user.Length, secret.Length);
            this.socket.Send(request);
        }

        private byte[] EncodeDestinationAddress()
        {
            StringTokenizer tokenizer = new StringTokenizer(this.destinationHost, StringValue.FromText("."));
            byte[] address = new byte[] { AddressTypeIpv4, 0, 0, 0, 0 };
            int index = 1;
            while (tokenizer.HasMoreTokens())
            {
                try
                {
                    // A fifth token also switches to the domain form, by setting index to 6.
                    if (index <= 4)
                    {
                        address[index++] = (byte) int.Parse(StringValue.ToNativeString(tokenizer.NextToken()));
                        continue;
                    }
                    index = 6;
                }
                catch (FormatException)
                {
                    index = 6;
                }
                break;
            }
            if (index == 6)
            {
                byte length = (byte) this.destinationHost.Length();
                address = new byte[length + 2];
                address[0] = AddressTypeDomain;
                address[1] = length;
                SystemHelper.CopyArray(MimeHeaderCodec.ToDefaultBytes(this.destinationHost), 0, address, 2, length);
            }
            return address;
        }

        private void SendSocks5ConnectRequest()
        {
            byte[] address = this.EncodeDestinationAddress();
            int length = address.Length;
            byte[] request = new byte[length + 5];
            request[0] = 5;
            request[1] = 1;
            request[2] = 0;
            SystemHelper.CopyArray(address, 0, request, 3, length);
            request[3 + length] = (byte) (this.destinationPort >> 8);
            request[4 + length] = (byte) (this.destinationPort & 0xff);
            this.socket.Send(request);
        }

        /// <summary>
        /// Each reply chunk advances socks5State. data[1] holds the chosen method, the
        /// authentication status or the reply code, depending on the step.
        /// </summary>
        private void ProcessSocks5Response(byte[] data, bool lineComplete)
        {
            switch (this.socks5State)
            {
                case Socks5SelectingMethod:
                    // Method 2 leads to sending credentials and method 0 goes straight to the
                    // connect request. 0xFF means the proxy accepted neither method, and any other
                    // value fails with 0x1fc.
                    if (data[1] != 2)
                    {
                        if (data[1] != 0)
                        {
                            if (data[1] != 0xff)
                            {
                                throw new CoreException(0x1fc);
                            }
                            this.socks5State = Socks5Idle;
                            throw new CoreException(0x76, StringValue.FromText("No acceptable authentication methods."));
                        }
                        this.socks5State = Socks5Requesting;
                        // Five bytes cover version, reply, reserved, address type and the first
                        // address byte, which is enough to learn how much follows.
                        this.socket.SetBufferSize(5);
                        this.SendSocks5ConnectRequest();
                    }
                    else
                    {
                        this.socks5State = Socks5Authenticating;
                        this.SendSocks5Credentials();
                    }
                    break;

                case Socks5Authenticating:
                    // The authentication reply is two bytes, read at the size set for the
                    // greeting; any status other than 0 rejects the user.
                    if (data[1] != 0)
                    {
                        this.socks5State = Socks5Idle;
                        throw new CoreException(0x76, StringValue.Concat(StringValue.Concat(StringValue.FromText("User "), this.userName), StringValue.FromText(" not accepted.")));
                    }
                    this.socks5State = Socks5Requesting;
                    this.SendSocks5ConnectRequest();
                    this.socket.SetBufferSize(5);
                    break;

                case Socks5Requesting:
                {
                    if (data[1] != 0)
                    {
                        StringValue message;
                        this.socks5State = Socks5Idle;
                        try
                        {
                            // Reply codes 1 to 8 index Socks5ReplyMessages by number. Any other
                            // code goes out of range and is reported as "Unassigned".
                            message = StringValue.Concat(StringValue.FromText(data[1] + ": "), Socks5ReplyMessages[data[1]]);
                        }
                        catch (Exception)
                        {
                            message = StringValue.FromText(data[1] + ": Unassigned");
                        }
                        throw new CoreException(0x76, message);
                    }
                    this.socks5State = Socks5ReadingAddress;
                    // Sets the size of the rest of the reply. For IPv4, three more address bytes
                    // plus a 2-byte port make 5; for a domain name, data[4] is its length plus 2
                    // for the port, so a 7-byte name gives 9.
                    this.socket.SetBufferSize((data[3] == AddressTypeIpv4) ? 5 : (data[4] + 2));
                    break;
                }
                case Socks5ReadingAddress:
                    // The bound address in this last chunk is not read; its arrival ends the
                    // handshake.
                    this.CompleteConnection();
                    break;
            }
        }

        /// <summary>
        /// Puts back the user settings that negotiation replaced. Receiving is disabled while
        /// timeout, terminator and buffer size change, then re-enabled only if AcceptData is true.
        /// </summary>
        private void ApplySocketSettings()
        {
            this.socket.SetReceiveEnabled(false);
            this.socket.SetTimeout(base.Timeout);
            this.socket.SetTerminator(this.initialData);
            this.socket.SetBufferSize(this.bufferSize);
            this.socket.SetReceiveEnabled(this.keepAlive);
            ThreadLockHelper.Pause(LockObject);
        }

        /// <summary>
        /// A null error starts the handshake that matches proxyType, and with ProxyNone the
        /// connection completes at once. A non-null error sets Idle, keeps the first recorded
        /// error, and reports it as the connect result.
        /// </summary>
        internal void HandleError(CoreException error)
        {
            if (error != null)
            {
                this.state = StateIdle;
                if (this.PendingError == null)
                {
                    this.PendingError = error;
                }
                this.NotifyConnectResult(error);
            }
            else
            {
                try
                {
                    switch (this.proxyType)
                    {
                        case ProxyNone:
                            this.CompleteConnection();
                            break;

                        case ProxyHttp:
                            // HTTP replies are read by line, so LF becomes the terminator, and the
                            // buffer and status line are cleared for a fresh reply.
                            this.socket.SetTerminator(ComponentBase.LfByte);
                            this.headerBuffer.Reset();
                            this.statusLine = null;
                            this.SendHttpConnect();
                            break;

                        case ProxySocks4:
                            // The SOCKS4 reply is a fixed 8 bytes.
                            this.socket.SetBufferSize(8);
                            this.SendSocks4Request();
                            break;

                        case ProxySocks5:
                            this.socks5State = Socks5SelectingMethod;
                            // The method-selection reply is two bytes: version and chosen method.
                            this.socket.SetBufferSize(2);
                            this.SendSocks5Greeting();
                            break;

                        case ProxySocks4a:
                            // SOCKS4a is answered with the same 8-byte reply as SOCKS4.
                            this.socket.SetBufferSize(8);
                            this.SendSocks4aRequest();
                            break;
                    }
                }
                catch (CoreException negotiationError)
                {
                    if (this.PendingError == null)
                    {
                        this.PendingError = negotiationError;
                    }
                    // In blocking mode, Idle releases the wait loop in StartConnection. In
                    // non-blocking mode the state stays Connecting, so a later HandleFailure still
                    // reports the recorded error as the connect result.
                    if (this.waitMode == WaitBlocking)
                    {
                        this.state = StateIdle;
                    }
                    try
                    {
                        // The socket is closed and any close error is dropped, so the negotiation
                        // error stays the one recorded.
                        this.socket.Activate(false, 0L);
                    }
                    catch (CoreException)
                    {
                    }
                }
            }
        }

        /// <summary>
        /// Ignores everything once an error is recorded. Once Connected, data goes to OnDataIn;
        /// before that, it feeds the handshake handler for proxyType. With ProxyNone, data arriving
        /// before Connected is dropped.
        /// </summary>
        internal void ProcessData(byte[] data, bool lineComplete)
        {
            if (this.PendingError != null)
            {
                return;
            }
            if (this.state == StateConnected)
            {
                this.NotifyData(data, lineComplete);
                return;
            }
            try
            {
                switch (this.proxyType)
                {
                    case ProxyNone:
                        break;

                    case ProxyHttp:
                        this.ProcessHttpResponse(data, lineComplete);
                        break;

                    case ProxySocks4:
                    case ProxySocks4a:
                        this.ProcessSocks4Response(data, lineComplete);
                        break;

                    case ProxySocks5:
                        this.ProcessSocks5Response(data, lineComplete);
                        break;
                }
            }
            catch (CoreException negotiationError)
            {
                if (this.PendingError == null)
                {
                    this.PendingError = negotiationError;
                }
                // Same handling as the negotiation failure in HandleError: the error is recorded,
                // the state is released in blocking mode, and the socket is closed.
                if (this.waitMode == WaitBlocking)
                {
                    this.state = StateIdle;
                }
                try
                {
                    this.socket.Activate(false, 0L);
                }
                catch (CoreException)
                {
                }
            }
        }

        /// <summary>
        /// A link that ends while Connecting always leaves an error recorded, with 0x1fc used when
        /// none was given, and reports it as the connect result. In other non-Idle states the drop
        /// is reported as a disconnect.
        /// </summary>
        internal void HandleFailure(CoreException error)
        {
            // The incoming error may be null, and an earlier recorded error is kept over it.
            if (this.PendingError == null)
            {
                this.PendingError = error;
            }
            if (this.state == StateConnecting)
            {
                this.state = StateIdle;
                if (this.PendingError == null)
                {
                    this.PendingError = new CoreException(0x1fc);
                }
                this.NotifyConnectResult(this.PendingError);
            }
            else if (this.state != StateIdle)
            {
                // A drop from Connected or Disconnecting reports the given error as the reason,
                // not PendingError; a null error shows as code 0 with "OK".
                this.state = StateIdle;
                this.NotifyDisconnect(error);
            }
        }

        internal void HandleConnectedError(CoreException error)
        {
            // Errors are raised through OnError only while Connected.
            if (this.state == StateConnected)
            {
                this.NotifyError(error);
            }
        }

        internal void OnReady()
        {
            // OnReadyToSend is raised only while Connected.
            if (this.state == StateConnected)
            {
                this.NotifyConnected();
            }
        }

        /// <summary>
        /// The state becomes Connected before the result is reported, so handlers see IsConnected
        /// as true and WriteRange works inside OnConnected. ApplySocketSettings runs only after
        /// that report.
        /// </summary>
        private void CompleteConnection()
        {
            try
            {
                this.allowProcessing = false;
                this.state = StateConnected;
                this.NotifyConnectResult(null);
                this.ApplySocketSettings();
            }
            catch (CoreException connectError)
            {
                // A failure while reporting or applying settings overwrites any recorded error, is
                // reported, and closes the socket. The owner may therefore see a successful
                // OnConnected followed by a failed one.
                this.PendingError = connectError;
                this.state = StateIdle;
                this.NotifyConnectResult(connectError);
                try
                {
                    this.socket.Activate(false, 0L);
                }
                catch (CoreException)
                {
                }
            }
            finally
            {
                this.allowProcessing = true;
            }
        }

        public virtual void OnDataReceived(int count, byte[] data)
        {
        }

        /// <summary>
        /// Off the worker thread, the result is queued in pendingOperation and the caller waits
        /// until the worker dispatches it. Otherwise OnConnected is raised directly, with code 0
        /// and "OK" on success.
        /// </summary>
        public virtual void NotifyConnectResult(CoreException error)
        {
            if ((base.Worker != null) && (Thread.CurrentThread != base.Worker))
            {
                this.pendingOperation.SetSucceeded(error);
                this.WaitForCompletion();
            }
            else if (this.events != null)
            {
                if (error != null)
                {
                    this.events.OnConnected(error.GetCode(), error.GetDescription());
                }
                else
                {
                    this.events.OnConnected(0, StringValue.FromText("OK"));
                }
            }
        }

        public virtual void NotifyData(byte[] data, bool lineComplete)
        {
            if (this.events != null)
            {
                this.events.OnDataIn(data, lineComplete);
            }
        }

        public virtual void NotifyError(CoreException error)
        {
            if (this.events != null)
            {
                this.events.OnError(error.GetCode(), error.GetDescription());
            }
        }

        public virtual void NotifyConnected()
        {
            if (this.events != null)
            {
                this.events.OnReadyToSend();
            }
        }

        /// <summary>
        /// Follows the same thread rule as NotifyConnectResult, but queues with SetFailed and
        /// raises OnDisconnected.
        /// </summary>
        public virtual void NotifyDisconnect(CoreException error)
        {
            if ((base.Worker != null) && (Thread.CurrentThread != base.Worker))
            {
                this.pendingOperation.SetFailed(error);
                this.WaitForCompletion();
            }
            else if (this.events != null)
            {
                if (error != null)
                {
                    this.events.OnDisconnected(error.GetCode(), error.GetDescription());
                }
                else
                {
                    this.events.OnDisconnected(0, StringValue.FromText("OK"));
                }
            }
        }

        /// <summary>
        /// Repeatedly yields LockObject so the worker can take it and dispatch the queued result.
        /// The wait ends when pendingOperation is idle or an error has been recorded.
        /// </summary>
        internal void WaitForCompletion()
        {
            ThreadLockHelper.Pause(LockObject);
            while ((this.PendingError == null) && !this.pendingOperation.IsIdle())
            {
                ThreadLockHelper.YieldLock(LockObject, 100);
            }
        }

        /// <summary>
        /// Socks5ReplyMessages is indexed by SOCKS5 reply code, and Socks4ReplyMessages by SOCKS4
        /// code minus 90, so index 0 in each belongs to success and is empty.
        /// </summary>
        static SocksClient()
        {
            StringValue[] messages = new StringValue[9];
            messages[0] = StringValue.FromText("");
            messages[1] = StringValue.FromText("General SOCKS server failure.");
            messages[2] = StringValue.FromText("Connection not allowed by ruleset.");
            messages[3] = StringValue.FromText("Network unreachable.");
            messages[4] = StringValue.FromText("Host unreachable.");
            messages[5] = StringValue.FromText("Connection refused.");
            messages[6] = StringValue.FromText("TTL expired.");
            messages[7] = StringValue.FromText("Command not supported.");
            messages[8] = StringValue.FromText("Address type not supported.");
            Socks5ReplyMessages = messages;
            messages = new StringValue[4];
            messages[0] = StringValue.FromText("");
            messages[1] = StringValue.FromText("Request rejected or failed.");
            messages[2] = StringValue.FromText("Request rejected because SOCKS server cannot connect to identd on the client.");
            messages[3] = StringValue.FromText("Request rejected because the client program and identd report different user-ids.");
            Socks4ReplyMessages = messages;
            HttpVersion = StringValue.FromText("HTTP/1.0");
        }
    }
}
