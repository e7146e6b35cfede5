/*
 * Tests the Tftp client against TftpPeer, a small TFTP server on loopback. The peer's background
 * thread takes each request on its listening port and reads the file name from it. It serves the
 * transfer on a new UdpClient connected to the client, sending blocks from Files or storing
 * received blocks into Files. The names "silent" and "denied", and names missing from Files,
 * produce no reply or an error packet. xUnit builds a TftpTests instance per test, so each test
 * gets its own peer and temp directory, both disposed afterwards.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    /// <summary>A TFTP server on loopback that answers each request from a new transfer port.</summary>
    sealed class TftpPeer : IDisposable
    {
        readonly UdpClient listen = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0));
        public readonly Dictionary<string, byte[]> Files = new Dictionary<string, byte[]>();
        public int ExtraPackets;

        public TftpPeer()
        {
            new Thread(Run) { IsBackground = true }.Start();
        }

        public int Port => ((IPEndPoint)listen.Client.LocalEndPoint).Port;

        /// <summary>
        /// The header is a 2-byte opcode and a 2-byte big-endian number; for example, Packet(4,
        /// 300) gives 0, 4, 1, 44.
        /// </summary>
        static byte[] Packet(int op, int n, byte[] data = null) =>
            new byte[] { 0, (byte)op, (byte)(n >> 8), (byte)n }.Concat(data ?? new byte[0]).ToArray();

        static byte[] Error(int code, string text) => Packet(5, code, Encoding.ASCII.GetBytes(text + "\0"));

        void Run()
        {
            try
            {
                for (;;)
                {
                    var from = new IPEndPoint(IPAddress.Any, 0);
                    var req = listen.Receive(ref from);
                    // The file name runs from offset 2 up to the first zero byte after it.
                    var name = Encoding.ASCII.GetString(req, 2, Array.IndexOf(req, (byte)0, 2) - 2);
                    // No reply is sent at all, so the client has to time out or be interrupted.
                    if (name == "silent") continue;
                    using (var t = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
                    {
                        t.Client.ReceiveTimeout = 3000;
                        // The transfer socket has its own port, and connecting it limits its
                        // receives to the requesting client.
                        t.Connect(from);
                        // Opcode 1 is a read request; anything else is handled as a write.
                        if (req[1] == 1) Send(t, from, name);
                        else Receive(t, from, name);
                    }
                }
            }
            catch (Exception) { }
        }

        void Send(UdpClient t, IPEndPoint to, string name)
        {
            if (!Files.ContainsKey(name)) { var e = Error(1, "File not found"); t.Send(e, e.Length); return; }
            var data = Files[name];
            // Data goes out in 512-byte blocks and any reply is taken as the ack. A block under
            // 512 ends the transfer, so 1024 bytes goes out as 512, 512 and an empty third block.
            for (int block = 1; ; block++)
            {
                var chunk = data.Skip((block - 1) * 512).Take(512).ToArray();
                var p = Packet(3, block, chunk);
                t.Send(p, p.Length);
                t.Receive(ref to);
                if (chunk.Length < 512) return;
            }
        }

        void Receive(UdpClient t, IPEndPoint from, string name)
        {
            if (name == "denied") { var e = Error(2, "Access violation"); t.Send(e, e.Length); return; }
            var got = new MemoryStream();
            for (int block = 0; ; block++)
            {
                var ack = Packet(4, block);
                t.Send(ack, 4);
                // The loop stops after acking a short block: for 1300 bytes, the ack for block 3
                // is sent with 1300 bytes stored, and 1300 < 3 * 512 breaks the loop.
                if (block > 0 && got.Length < block * 512) break;
                var p = t.Receive(ref from);
                got.Write(p, 4, p.Length - 4);
            }
            Files[name] = got.ToArray();
            // The peer listens another 700 ms after the final ack and counts anything that arrives
            // in ExtraPackets.
            try
            {
                t.Client.ReceiveTimeout = 700;
                t.Receive(ref from);
                ExtraPackets++;
            }
            catch (SocketException) { }
        }

        /// <summary>
        /// Closing the listener makes the blocked Receive in Run throw, and its catch ends the
        /// thread.
        /// </summary>
        public void Dispose() => listen.Close();
    }

    public class TftpTests : ComponentTest, IDisposable
    {
        readonly TftpPeer peer = new TftpPeer();
        readonly string dir = Path.Combine(Path.GetTempPath(), "tftptest" + Guid.NewGuid().ToString("N"));

        /// <summary>
        /// i * 13 wraps into a byte; for example, i = 20 gives 260, stored as 4.
        /// </summary>
        static byte[] Bytes(int n) => Enumerable.Range(0, n).Select(i => (byte)(i * 13)).ToArray();

        public TftpTests() { Directory.CreateDirectory(dir); }

        public void Dispose()
        {
            peer.Dispose();
            Directory.Delete(dir, true);
        }

        Tftp Client(string remoteFile) => new Tftp
        {
            TFTPServer = "127.0.0.1", TFTPPort = peer.Port, LocalHost = "127.0.0.1", RemoteFile = remoteFile,
            Timeout = 10, MaxRetransmits = 2, RetransmitTimeout = 1
        };

        [Fact]
        public void GetsFileToLocalFile()
        {
            peer.Files["a.bin"] = Bytes(1300);
            var tftp = Client("a.bin");
            var events = new List<string>();
            tftp.OnStartTransfer += (s, e) => events.Add("start");
            tftp.OnTransfer += (s, e) => events.Add(e.BytesTransferred.ToString());
            tftp.OnEndTransfer += (s, e) => events.Add("end");
            tftp.LocalFile = Path.Combine(dir, "a.bin");
            // A local address this machine doesn't have fails to bind; the next get still runs.
            tftp.LocalHost = "192.0.2.1";
            Assert.Throws<IPWorksException>(() => tftp.GetFile());
            tftp.LocalHost = "127.0.0.1";
            tftp.GetFile();
            Assert.Equal(Bytes(1300), File.ReadAllBytes(tftp.LocalFile));
            // BytesTransferred is cumulative: 1300 bytes arrive as 512, 512 and 276.
            Assert.Equal(new[] { "start", "512", "1024", "1300", "end" }, events);
        }

        [Fact]
        public void GetsFileIntoTransferEventWithNoOverallTimeout()
        {
            peer.Files["b.bin"] = Bytes(1024);
            var tftp = Client("b.bin");
            // With no LocalFile and an overall Timeout of 0, the data is collected from TextB in
            // each Transfer event.
            tftp.Timeout = 0;
            var got = new MemoryStream();
            tftp.OnTransfer += (s, e) => got.Write(e.TextB, 0, e.TextB.Length);
            tftp.GetFile();
            Assert.Equal(Bytes(1024), got.ToArray());
        }

        [Theory]
        [InlineData(1300)]
        [InlineData(1024)]
        public void PutsFileEndingOnTheShortBlock(int size)
        {
            var tftp = Client("up.bin");
            tftp.LocalFile = Path.Combine(dir, "up.bin");
            File.WriteAllBytes(tftp.LocalFile, Bytes(size));
            tftp.PutFile();
            Assert.Equal(Bytes(size), peer.Files["up.bin"]);
            // The sleep outlasts the peer's 700 ms window, so ExtraPackets is final when it is
            // checked.
            Thread.Sleep(1000);
            Assert.Equal(0, peer.ExtraPackets);
        }

        [Theory]
        [InlineData("missing", false, 124, "Code: [1] File not found")]
        [InlineData("denied", true, 124, "Code: [2] Access violation")]
        [InlineData("silent", false, 201, "")]
        [InlineData("silent", true, 301, "")]
        public void FailuresEndTheTransfer(string remoteFile, bool put, int code, string message)
        {
            var tftp = Client(remoteFile);
            tftp.LocalFile = Path.Combine(dir, "x");
            File.WriteAllBytes(tftp.LocalFile, Bytes(10));
            // The timer fires once after 300 ms and only interrupts in the 301 case, which would
            // otherwise wait on the silent peer.
            var timer = new Timer(_ => { if (code == 301) tftp.Interrupt(); }, null, 300, Timeout.Infinite);
            var ex = Assert.Throws<IPWorksException>(() => { if (put) tftp.PutFile(); else tftp.GetFile(); });
            timer.Dispose();
            Assert.Equal(code, ex.Code);
            // The message starts with the peer's error code and text; the silent cases use an
            // empty prefix, which any message matches.
            Assert.StartsWith(message, ex.Message);
        }
    }
}
