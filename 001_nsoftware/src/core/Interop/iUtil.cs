/*
 * Two thin wrappers over .NET I/O. RandomAccessStream opens a FileStream read-only for mode "r" or
 * read-write for "rw" and offers positioned reads and writes. It reports end of file as -1 from
 * the array reads, as an exception from ReadRequiredByte, and as 0 from ReadUpTo. ListenSocket
 * binds and listens on a TCP socket in its constructor. Connections then come from a blocking
 * Accept bounded by a millisecond timeout, or from the BeginAccept/EndAccept pair, which ignores
 * that timeout.
 */
using System;

namespace nsoftware.core.Interop
{
    internal class RandomAccessStream
    {
        private System.IO.FileStream file;

        internal RandomAccessStream(StringValue path, StringValue mode)
        {
            Open(path, mode);
        }

        private void Open(StringValue path, StringValue mode)
        {
            try
            {
                // Any other mode is rejected; that IOException propagates, because the catch
                // handles only UnauthorizedAccessException.
                if (mode.Equals("r"))
                {
                    file = System.IO.File.OpenRead(StringValue.ToNativeString(path));
                }
                else if (mode.Equals("rw"))
                {
                    // OpenOrCreate keeps existing contents and creates the file when it is absent.
                    file = System.IO.File.Open(StringValue.ToNativeString(path), System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.ReadWrite);
                }
                else
                {
                    throw new System.IO.IOException("Invalid argument to RandomAccessFile constructor.");
                }
            }
            catch (System.UnauthorizedAccessException ex)
            {
                throw new System.IO.IOException(ex.Message);
            }
        }

        public void Close2()
        {
            file.Close();
        }

        public long GetPosition()
        {

            return file.Position;
        }

        [System.Runtime.CompilerServices.SpecialName]
        internal long Length()
        {

            return file.Length;
        }

        public int ReadByte2()
        {
            return file.ReadByte();
        }

        public int ReadBytes(byte[] buffer)
        {
            return this.Read2(buffer, 0, buffer.Length);
        }

        public virtual int Read2(byte[] buffer, int offset, int length)
        {
            int read, result;
            // A zero-length request returns 0 without touching the file, so -1 means only end of
            // file.
            if (length == 0)
            {
                result = 0;
            }
            else
            {
                read = file.Read(buffer, offset, length);
                result = read == 0 ? -1 : read;
            }
            return result;
        }

        public byte ReadRequiredByte()
        {
            int value = file.ReadByte();
            if (value == -1)
            {
                throw new System.IO.IOException("EOF");
            }
            return (byte)value;
        }

        public void Seek2(long position)
        {
            file.Seek(position, System.IO.SeekOrigin.Begin);
        }

        public void SetLength2(long length)
        {
            file.SetLength(length);
        }

        public void WriteByte2(int value)
        {
            file.WriteByte((byte)value);
        }

        public void Write3(byte[] buffer)
        {
            this.Write2(buffer, 0, buffer.Length);
        }

        public void Write2(byte[] buffer, int offset, int length)
        {
            file.Write(buffer, offset, length);
        }

        public int ReadUpTo(int length)
        {
            byte[] buffer;
            int read, result;
            if (length < 1)
            {
                result = 0;
            }
            else
            {
                // Reads into a scratch buffer that is then dropped, which advances the position by
                // up to length bytes. The result is the number of bytes consumed: 0 at end of file
                // or when length is below 1.
                buffer = new byte[length];
                read = this.Read2(buffer, 0, length);
                result = read > 0 ? read : 0;
            }
            return result;
        }
    }

    internal partial class ListenSocket
    {
        internal ListenSocket(int port, int backlog, string host)
            : this(port, backlog, AddressResolver.ResolveHost(StringValue.FromText(host)))
        {
        }
        internal ListenSocket(int port, int backlog)
            : this(port, backlog, AddressResolver.GetLocalAddress())
        {
        }
        /// <summary>
        /// Default backlog of 50 on the local address.
        /// </summary>
        internal ListenSocket(int port)
            : this(port, 50, AddressResolver.GetLocalAddress())
        {
        }
        internal void SetTimeout(int timeout)
        {
            // Milliseconds; Accept multiplies by 1000 because Socket.Poll takes microseconds.
            acceptTimeout = timeout;
        }
        internal int GetLocalPort()
        {
            // After binding to port 0, this reports the port that was chosen.
            return ((System.Net.IPEndPoint)socket.LocalEndPoint).Port;
        }
        internal System.Net.Sockets.Socket Accept()
        {
            System.Net.Sockets.Socket accepted;
            // A timeout of 5000 ms polls for 5,000,000 µs. With the field left at 0, Poll returns
            // at once, so Accept throws unless a connection is already pending; a negative value
            // makes Poll wait without limit.
            if (socket.Poll(acceptTimeout * 1000, System.Net.Sockets.SelectMode.SelectRead))
            {
                accepted = socket.Accept();
            }
            else
            {
                throw new AcceptTimeoutException();
            }
            return accepted;
        }
        internal System.IAsyncResult BeginAccept(System.AsyncCallback callback, object state)
        {
            // The asynchronous path does not use acceptTimeout.
            return socket.BeginAccept(callback, state);
        }
        internal System.Net.Sockets.Socket EndAccept(System.IAsyncResult result)
        {
            return socket.EndAccept(result);
        }
        internal void Close()
        {
            socket.Close();
        }
        private System.Net.Sockets.Socket socket;
        /// <summary>
        /// Stays 0 until SetTimeout is called.
        /// </summary>
        private int acceptTimeout;

        /// <summary>Listens on the address and port (0 picks a free port).</summary>
        internal ListenSocket(int port, int backlog, System.Net.IPAddress address)
        {
            // The address family is taken from the address, so IPv4 and IPv6 addresses both bind.
            socket = new System.Net.Sockets.Socket(address.AddressFamily, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp);
            socket.Bind(new System.Net.IPEndPoint(address, port));
            socket.Listen(backlog);
        }
    }
}
