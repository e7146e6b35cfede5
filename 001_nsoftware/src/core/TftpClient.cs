/*
 * Runs one TFTP read or write transfer at a time over the inherited UDP socket, asking for octet
 * mode and moving 512-byte data blocks. RunTransfer builds each outgoing packet in sendBuffer and
 * hands it to WaitForPacket, which sends it and, when told to wait, resends after each per-packet
 * timeout. The wait ends once OnReceive has stored a reply whose opcode is ERROR or whose block
 * number equals blockNumber. OnReceive accepts packets only from the resolved server address and,
 * after the first reply, only from that reply's port. Cancel works through PendingError, which the
 * wait loop, the event raisers and the final cleanup check.
 */
namespace nsoftware.core {
    using System;
    using System.IO;
    using nsoftware.core.Interop;
    internal class TftpClient : UdpSocket {
        /// <summary>
        /// Destination port of the request; the first reply's port replaces it for the rest of the
        /// transfer, as set in OnReceive.
        /// </summary>
        private const int DefaultPort = ((byte) 69);
        internal const int ModeIdle = 0;
        internal const int ModeGet = 1;
        internal const int ModePut = 2;
        /// <summary>
        /// Two opcode bytes and two block-number bytes precede the data of every DATA packet, so
        /// both buffers hold 516 bytes.
        /// </summary>
        private const int HeaderSize = ((2 + 1) + 1);
        private const int BlockSize = 512;
        private const int PacketSize = (512 + 2 + 2);
        /// <summary>
        /// Number of leading sendBuffer bytes that WaitForPacket sends and resends.
        /// </summary>
        private int sendLength;
        /// <summary>
        /// Size of the last packet OnReceive stored; a DATA packet carries receiveLength - 4 data
        /// bytes.
        /// </summary>
        private int receiveLength;
        /// <summary>
        /// Server port learned from the first reply; it is 0 until then, so OnReceive takes
        /// whichever port answers first.
        /// </summary>
        private int remotePort;
        private ITftpEventSink eventSink;
        /// <summary>
        /// Start of the overall limit in milliseconds, or 0 when Timeout is 0 and there is no
        /// limit.
        /// </summary>
        private long startTime;
        private bool packetReceived;
        /// <summary>
        /// Block number the awaited reply must carry; SendAck advances it before waiting, and the
        /// send loop advances it after each acknowledged block.
        /// </summary>
        private int blockNumber;
        private int mode = ModeIdle;
        private byte[] receiveBuffer = new byte[BlockSize + HeaderSize];
        private byte[] sendBuffer = new byte[BlockSize + HeaderSize];
        private StringValue localFileName = StringValue.FromText("");
        private StringValue remoteFileName = StringValue.FromText("");
        private StringValue remoteAddress = StringValue.FromText("");
        /// <summary>
        /// Resends per packet and seconds between them, separate from the inherited Timeout that
        /// limits the whole transfer.
        /// </summary>
        private int retries = 3;
        private int port = DefaultPort;
        private int timeout = 5;
        private int lastOpcode = 0;
        public TftpClient(object owner, object context) : base(owner, context) {
                if (owner is ITftpEventSink) {
                    this.eventSink = (ITftpEventSink) owner;
                }

                this.SetTimeout(60);
            }

        public void Get() {
                this.Transfer(ModeGet);
            }

        public void Cancel() {
                this.Transfer(ModeIdle);
            }

        public void Put() {
                this.Transfer(ModePut);
            }

        public void SetLocalFileName(StringValue fileName) {
                this.localFileName = (fileName != null) ? fileName : ComponentBase.EmptyBuffer;
            }

        public StringValue GetLocalFileName() {
                return this.localFileName;
            }

        public void SetRemoteFileName(StringValue fileName) {
                this.remoteFileName = (fileName != null) ? fileName : ComponentBase.EmptyBuffer;
            }

        public StringValue GetRemoteFileName() {
                return this.remoteFileName;
            }

        /// <summary>
        /// OnReceive compares each sender with remoteAddress. When resolving throws
        /// ConversionException, the host text is kept, so only senders matching that exact text are
        /// accepted.
        /// </summary>
        public void SetTftpServer(StringValue host) {
                this.SetRemoteHost(StringValue.ToNativeString(host));
                try {
                    this.remoteAddress = StringValue.FromText(AddressResolver.ResolveHost(host).ToString());
                } catch (ConversionException) {
                    this.remoteAddress = host;
                }
            }

        public StringValue GetTftpServer() {
                return StringValue.FromText(this.GetRemoteHost());
            }

        public void SetRetries(int count) {
                // Negative counts become 0; with 0, WaitForPacket sends once and fails with 201
                // straight away unless the reply is already stored.
                this.retries = (count > 0) ? count : 0;
            }

        public int GetRetries() {
                return this.retries;
            }

        public void SetRetransmitTimeout(int seconds) {
                this.timeout = seconds;
            }

        public int GetRetransmitTimeout() {
                return this.timeout;
            }

        public void SetPort(int value) {
                this.port = value;
            }

        public int GetPort() {
                return this.port;
            }

        /// <summary>
        /// Records 301 unless an error is already pending and closes the socket, ignoring failures.
        /// A wait in progress then throws the pending error on its next pass, and the transfer's
        /// cleanup rethrows it.
        /// </summary>
        internal void Reset() {
                ThreadLockHelper.AcquireLock(this.LockObject);
                try {
                    if (this.PendingError == null) {
                        this.PendingError = new CoreException(301);
                    }

                    try {
                        base.SetOpen(false);
                    } catch (CoreException) {
                    }

                    ThreadLockHelper.Pause(this.LockObject);
                }
                finally {
                    ThreadLockHelper.ReleaseLock(this.LockObject);
                }
            }

        /// <summary>
        /// Clearing PendingError at the start of each transfer keeps an error or cancel from an
        /// earlier transfer from failing this one.
        /// </summary>
        internal void ArmDeadline() {
                ThreadLockHelper.AcquireLock(this.LockObject);
                try {
                    this.startTime = (this.Timeout == 0) ? 0 : SystemHelper.CurrentTimeMillis();
                    this.PendingError = null;
                }
                finally {
                    ThreadLockHelper.ReleaseLock(this.LockObject);
                }
            }

        public void Transfer(int operation) {
                this.RunTransfer(operation);
            }

        private void RunTransfer(int operation) {
                if (operation == ModeIdle) {
                    this.Reset();
                    return;
                }

                ThreadLockHelper.AcquireLock(this.LockObject);
                try {
                    // A transfer started while another runs fails with 130 before the try, so the
                    // running transfer's mode is untouched.
                    if (this.mode != ModeIdle) {
                        throw new CoreException(130);
                    }

                    this.ArmDeadline();
                    this.mode = operation;
                }
                finally {
                    ThreadLockHelper.ReleaseLock(this.LockObject);
                }

                ByteStream output = null;
                ByteStream input = null;
                try {
                    if ((operation) != ModeIdle) {
                        this.SetLocalPort(0);
                        this.SetRemotePort(this.port);
                        base.SetOpen(true);
                    }

                    byte[] chunk;
                    int count;
                    int read;
                    byte[] block;
                    int selected = operation;
                    // An operation other than ModeGet and ModePut opens and closes the socket
                    // without sending anything.
                    switch (selected) {
                    case ModeGet:
                        // Read request: receive the remote file.
                        this.remotePort = 0;
                        // Without a local file, each block is handed to RaiseData as a copy; with
                        // one, the block is written to the file and RaiseData gets an empty array.
                        if (this.localFileName.Length() > 0) {
                            try {
                                output = new WriteFileStream(StringValue.ToNativeString(this.localFileName));
                            } catch (System.IO.IOException) {
                                throw new CoreException(8127);
                            }
                        }

                        // The read request's reply must carry block 1, so SendRequest waits for
                        // DATA 1 or an ERROR.
                        this.blockNumber = 1;
                        this.SendRequest(OpRead);
                        if (this.lastOpcode != OpData) {
                            throw new CoreException(123);
                        }

                        this.RaiseStarted();
                        // begin data receive loop
                        for (;
                         ; ) {
                            // Overall limit: Timeout is read as whole seconds counted from
                            // startTime (0: no limit). Once it is exceeded the transfer fails with 201.
                            if (this.startTime != 0 && this.startTime + this.Timeout * 1000 - SystemHelper.CurrentTimeMillis() <= 0) {
                                throw new CoreException(201);
                            }

                            if (output != null) {
                                try {
                                    count = this.receiveLength - HeaderSize;
                                    output.Write(this.receiveBuffer, HeaderSize, count);
                                    chunk = ComponentBase.EmptyBytes;
                                }
                                catch (System.IO.IOException) {
                                    throw new CoreException(128);
                                }
                            }
                            else {
                                count = this.receiveLength - HeaderSize;
                                chunk = new byte[count];
                                SystemHelper.CopyArray(this.receiveBuffer, HeaderSize, chunk, 0, chunk.Length);
                            }

                            // blockNumber equals the block just received, so bytesTransferred
                            // counts all bytes so far: block 3 holding 100 bytes reports 2 * 512 +
                            // 100 = 1124.
                            this.RaiseData((this.blockNumber - 1) * BlockSize + count, chunk);
                            // A block under 512 bytes, including an empty one, ends the transfer.
                            if (count < BlockSize) {
                                // Last block: acknowledge without waiting.
                                this.SendAck(!WaitForAck);
                                break;
                            }
                            else {
                                // SendAck advances blockNumber before waiting, so only the next
                                // block matches; an ERROR reply throws 124 inside SendAck.
                                this.SendAck(WaitForAck);
                                if (this.lastOpcode != OpData) {
                                    throw new CoreException(123);
                                }
                            }

                        }
                        // end data receive loop
                        this.RaiseCompleted();
                        break;
                    case ModePut:
                        // Write request: send the local file.
                        if (this.localFileName.Length() == 0) {
                            throw new CoreException(126);
                        }

                        this.remotePort = 0;
                        try {
                            input = new ReadFileStream(StringValue.ToNativeString(this.localFileName));
                        } catch (System.IO.IOException) {
                            throw new CoreException(8127);
                        }

                        // The reply to a write request must carry block 0, so SendRequest waits
                        // for ACK 0 or an ERROR.
                        this.blockNumber = 0;
                        this.SendRequest(OpWrite);
                        if (this.lastOpcode != OpAck || ((this.receiveBuffer[2] << 8) + this.receiveBuffer[3]) != 0) {
                            throw new CoreException(125);
                        }

                        this.RaiseStarted();
                        this.sendBuffer[0] = (byte) 0;
                        this.sendBuffer[1] = OpData;
                        // -1 forces the first pass. The loop ends after a block shorter than 512
                        // bytes (0 bytes for a multiple of 512) has been sent and acknowledged.
                        read = -1;
                        this.blockNumber = 1;
                        // begin data send loop
                        while (read == -1 || read == BlockSize) {
                            if (this.startTime != 0 && this.startTime + this.Timeout * 1000 - SystemHelper.CurrentTimeMillis() <= 0) {
                                throw new CoreException(201);
                            }

                            // The block number is stored high byte first: block 300 is written as
                            // 1 and 44.
                            this.sendBuffer[2] = (byte) (this.blockNumber / 256);
                            this.sendBuffer[3] = (byte) (this.blockNumber % 256);
                            try {
                                read = input.Read(this.sendBuffer, HeaderSize, BlockSize);
                            } catch (System.IO.IOException) {
                                throw new CoreException(129);
                            }

                            // A -1 from Read counts as zero bytes, so an empty final block is
                            // sent.
                            if (read == -1) {
                                read = 0;
                            }

                            this.sendLength = HeaderSize + read;
                            // The block is sent and resent until an ACK or ERROR carrying this
                            // number arrives. An ERROR here fails with 125, not 124.
                            this.WaitForPacket(WaitForAck);
                            if (this.lastOpcode != OpAck) {
                                throw new CoreException(125);
                            }

                            block = new byte[read];
                            SystemHelper.CopyArray(this.sendBuffer, HeaderSize, block, 0, block.Length);
                            this.RaiseData((this.blockNumber - 1) * BlockSize + read, block);
                            this.blockNumber++;
                        }
                        // end data send loop
                        this.RaiseCompleted();
                        break;
                    }
                }
                finally {
                    // An IOException on closing the written file becomes 128 and, being thrown
                    // from finally, replaces any exception already leaving the try block.
                    if (output != null) {
                        try {
                            output.Close();
                        }
                        catch (System.IO.IOException) {
                            throw new CoreException(128);
                        }
                    }

                    if (input != null) {
                        try {
                            input.Close();
                        }
                        catch (System.IO.IOException) {
                        }
                    }

                    // Closing the socket and returning to idle happen on every exit. A pending
                    // error thrown here takes the place of any exception already on its way out,
                    // so a transfer cancelled through Cancel ends with 301 unless another error
                    // was pending first.
                    base.SetOpen(false);
                    ThreadLockHelper.AcquireLock(this.LockObject);
                    try {
                        this.mode = ModeIdle;
                        if (this.PendingError != null) {
                            throw this.PendingError;
                        }
                    }
                    finally {
                        ThreadLockHelper.ReleaseLock(this.LockObject);
                    }
                }
            }

        public int CurrentMode() {
                return this.mode;
            }

        /// <summary>
        /// The packet consists of a zero byte, the opcode, the remote name, a zero, "octet" and a
        /// zero, so the name a.txt gives 2 + 5 + 1 + 5 + 1 = 14 bytes. The caller sets blockNumber
        /// to the number the reply must carry.
        /// </summary>
        internal void SendRequest(byte opcode) {
                this.sendLength = 0;
                byte[] nameBytes, modeBytes;
                int errorCode;
                this.sendBuffer[this.sendLength++] = 0;
                this.sendBuffer[this.sendLength++] = opcode;
                nameBytes = MimeHeaderCodec.ToDefaultBytes(this.remoteFileName);
                SystemHelper.CopyArray(nameBytes, 0, this.sendBuffer, this.sendLength, nameBytes.Length);
                this.sendLength += nameBytes.Length;
                this.sendBuffer[this.sendLength++] = (byte) 0;
                modeBytes = MimeHeaderCodec.ToDefaultBytes(StringValue.FromText("octet"));
                SystemHelper.CopyArray(modeBytes, 0, this.sendBuffer, this.sendLength, modeBytes.Length);
                this.sendLength += modeBytes.Length;
                this.sendBuffer[this.sendLength++] = (byte) 0;
                this.WaitForPacket(WaitForAck);
                if (this.lastOpcode == OpError) {
                    // it's an error message
                    errorCode = ((this.receiveBuffer[2] & 255) << 8) + (this.receiveBuffer[3] & 255);
                    // The exception carries the code from bytes 2 and 3 and the text from byte 4
                    // to the packet end.
                    throw new CoreException(124, StringValue.Concat(StringValue.Concat(StringValue.FromText("Code: [" + errorCode + "] "), MimeHeaderCodec.ToAsciiStringRange(this.receiveBuffer, 4, this.receiveLength - 4)), StringValue.FromText(".")));
                }
            }

        /// <summary>
        /// Acknowledges blockNumber and then advances it, so a wait matches the following DATA
        /// block. When wait is false, the ack is sent once and no reply is checked.
        /// </summary>
        internal void SendAck(bool wait) {
                this.sendLength = 0;
                int errorCode;
                this.sendBuffer[this.sendLength++] = 0;
                this.sendBuffer[this.sendLength++] = OpAck;
                this.sendBuffer[this.sendLength++] = (byte) (this.blockNumber / 256);
                this.sendBuffer[this.sendLength++] = (byte) (this.blockNumber % 256);
                this.blockNumber++;
                this.WaitForPacket(wait);
                if (!wait) {
                    return;
                }
                else if (this.lastOpcode == OpError) {
                    // It's an error message
                    errorCode = ((this.receiveBuffer[2] & 255) << 8) + (this.receiveBuffer[3] & 255);
                    throw new CoreException(124, StringValue.Concat(StringValue.Concat(StringValue.FromText("Code: [" + errorCode + "] "), MimeHeaderCodec.ToAsciiStringRange(this.receiveBuffer, 4, this.receiveLength - 4)), StringValue.FromText(".")));
                }
            }

        internal void WaitForPacket(bool wait) {
                /* If waiting, the caller waits until a matching packet is received. */
                try {
                    // Cleared before sending, so only a reply stored after this send can end the
                    // wait.
                    this.packetReceived = false;
                    this.SendTo(this.sendBuffer, 0, this.sendLength);
                    // Send the request.
                    this.SetReceiveReady(true);
                    if (!wait) {
                        return;
                    }

                    // Each attempt has its own deadline. With retries 3 and timeout 5, the packet
                    // goes out at 0, 5, 10 and 15 seconds, and the loop ends right after the last
                    // resend, failing with 201 unless a match was stored by then.
                    long deadline = SystemHelper.CurrentTimeMillis() + this.timeout * 1000;
                    int attemptsLeft = this.retries;
                    // while not received yet and we have attempts left
                    while (!this.packetReceived && attemptsLeft > 0) {
                        // A pending error, such as 301 from Cancel, ends the wait at once.
                        if (this.PendingError != null) {
                            throw this.PendingError;
                        }

                        ThreadLockHelper.AcquireLock(this.LockObject);
                        try {
                            this.ReportProgress(this.timeout * 1000 + 1);
                        }
                        finally {
                            ThreadLockHelper.ReleaseLock(this.LockObject);
                        }

                        if (SystemHelper.CurrentTimeMillis() >= deadline) {
                            this.SendTo(this.sendBuffer, 0, this.sendLength);
                            deadline = SystemHelper.CurrentTimeMillis() + this.timeout * 1000;
                            attemptsLeft--;
                        }

                    }
                    // packet received or attempts completed
                    if (!this.packetReceived) {
                        throw new CoreException(201);
                    }

                    return;
                }
                finally {
                    this.SetReceiveReady(false);
                }
            }

        public override void OnReceive(byte[] data, StringValue sender, int senderPort) {
                // Packets from any other address are dropped without notice.
                if (!sender.Equals(StringValue.ToNativeString(this.remoteAddress))) {
                    return;
                }

                // An oversized packet raises an error event with 122 and is dropped without
                // setting PendingError, so the wait goes on.
                if (data.Length > BlockSize + HeaderSize) {
                    this.OnError(new CoreException(122, StringValue.FromText("Packet too large.")));
                    return;
                }

                // The first reply fixes remotePort and passes it to SetRemotePort, whose errors
                // are ignored; later packets from another port are dropped.
                if (this.remotePort != senderPort) {
                    if (this.remotePort == 0) {
                        this.remotePort = senderPort;
                    }
                    else {
                        return;
                    }

                    // port changed, switch to sending on the port of the transfer
                    try {
                        this.SetRemotePort(this.remotePort);
                    }
                    catch (CoreException) {
                    }
                }

                this.receiveLength = data.Length;
                SystemHelper.CopyArray(data, 0, this.receiveBuffer, 0, this.receiveLength);
                this.lastOpcode = ((this.receiveBuffer[0] & 255) << 8) + (this.receiveBuffer[1] & 255);
                // An error packet, or a packet whose bytes 2 and 3 equal blockNumber, is the awaited
                // reply. A packet with another number still overwrites receiveBuffer and lastOpcode
                // but leaves the wait running.
                this.packetReceived = this.lastOpcode == OpError || this.blockNumber == ((this.receiveBuffer[2] << 8) + this.receiveBuffer[3]);
                // After a match, receiving is switched off and Pause is called on the lock, the
                // same call Reset makes.
                if (this.packetReceived) {
                    this.SetReceiveReady(false);
                    ThreadLockHelper.Pause(this.LockObject);
                }

            }

        /// <summary>
        /// This method, RaiseData, RaiseCompleted and OnError forward to the event sink under the
        /// lock, and only while no error is pending, so no events follow Cancel or a stored error.
        /// </summary>
        public virtual void RaiseStarted() {
                ThreadLockHelper.AcquireLock(this.LockObject);
                try {
                    if (this.PendingError == null) {
                        if (this.eventSink != null) {
                            this.eventSink.OnStartTransfer();
                        }
                    }
                }
                finally {
                    ThreadLockHelper.ReleaseLock(this.LockObject);
                }
            }

        public virtual void RaiseData(int bytesTransferred, byte[] data) {
                ThreadLockHelper.AcquireLock(this.LockObject);
                try {
                    if (this.PendingError == null) {
                        if (this.eventSink != null) {
                            this.eventSink.OnTransfer(bytesTransferred, data);
                        }
                    }
                }
                finally {
                    ThreadLockHelper.ReleaseLock(this.LockObject);
                }
            }

        public virtual void RaiseCompleted() {
                ThreadLockHelper.AcquireLock(this.LockObject);
                try {
                    if (this.PendingError == null) {
                        if (this.eventSink != null) {
                            this.eventSink.OnEndTransfer();
                        }
                    }
                }
                finally {
                    ThreadLockHelper.ReleaseLock(this.LockObject);
                }
            }

        /// <summary>
        /// Only reports the error to the sink; it does not store it in PendingError, so the
        /// transfer keeps running.
        /// </summary>
        public override void OnError(CoreException error) {
                ThreadLockHelper.AcquireLock(this.LockObject);
                try {
                    if (this.PendingError == null) {
                        if (this.eventSink != null) {
                            this.eventSink.OnError(error.GetCode(), error.GetDescription());
                        }
                    }
                }
                finally {
                    ThreadLockHelper.ReleaseLock(this.LockObject);
                }
            }

        /// <summary>
        /// Passed to SendAck and WaitForPacket to ask for a wait.
        /// </summary>
        private static bool WaitForAck = true;
        /// <summary>
        /// TFTP opcodes for read request, write request, DATA, ACK and ERROR, matched against the
        /// value OnReceive builds from a packet's first two bytes.
        /// </summary>
        private static byte OpRead = 1;
        private static byte OpWrite = 2;
        private static byte OpData = 3;
        private static byte OpAck = 4;
        private static byte OpError = 5;
    }
}
