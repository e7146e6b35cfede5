/*
 * Tests PagerClient against Snpp, a scripted SNPP server, and defines DirPeer, the one-connection
 * loopback peer the NNTP tests also use. DirPeer accepts a single client on a background thread
 * and runs the test's serve delegate there. Serve talks through Send and ReadLine, and every line
 * read is kept in Received. Tests call Finish to wait for serve to end and surface its error
 * before checking Received. Dispose stops the listener and closes the client so a blocked serve
 * thread can end.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class PagerClientTests : ComponentTest
    {
        static PagerClient Pager(DirPeer peer)
        {
            return new PagerClient { ServerName = "127.0.0.1", ServerPort = peer.Port, Timeout = 5 };
        }

        // An SNPP peer: greets, answers each command by the reply the test gives for its verb.
        static DirPeer Snpp(Func<string, string> reply)
        {
            return new DirPeer(s =>
            {
                s.Send("220 SNPP ready");
                for (string line; (line = s.ReadLine()) != null;)
                {
                    // DATA lines are read up to the lone dot and never passed to reply, but
                    // ReadLine still records each one in Received.
                    if (line == "DATA")
                    {
                        s.Send("354 Begin input; end with <CRLF>.<CRLF>");
                        while ((line = s.ReadLine()) != "." && line != null) { }
                        s.Send("250 Message OK");
                        continue;
                    }
                    // A reply may hold several CRLF-separated lines; Send adds only the final
                    // CRLF.
                    s.Send(reply(line));
                    if (line == "QUIT") return;
                }
            });
        }

        [Fact]
        public void SendsAPage()
        {
            using (var peer = Snpp(l => l == "QUIT" ? "221 bye" : l == "SEND" ? "250 Message Sent Successfully" : "250 OK"))
            {
                var pager = Pager(peer);
                pager.PagerId = "5551234";
                // The CRLF in Message turns into two separate DATA lines.
                pager.Message = "Server down\r\ncall back";
                pager.CallerId = "777";
                pager.Send();
                Assert.Equal("250 Message Sent Successfully", pager.LastReply);
                pager.Disconnect();
                peer.Finish();
                // Send connects on demand and issues CALL, PAGE, the DATA block and SEND in that
                // order; QUIT comes only from Disconnect.
                Assert.Equal(new[] { "CALL 777", "PAGE 5551234", "DATA", "Server down", "call back", ".", "SEND", "QUIT" }, peer.Received);
            }
        }

        [Fact]
        public void ControlsTheSession()
        {
            using (var peer = Snpp(l => l == "QUIT" ? "221 bye" : "214 help text follows\r\n214 PAGE DATA SEND\r\n250 End of help"))
            {
                var pager = Pager(peer);
                pager.Connect();
                Assert.True(pager.Connected);
                pager.Command = "HELP";
                // For a multi-line reply, LastReply holds the final line.
                Assert.Equal("250 End of help", pager.LastReply);
                pager.PagerId = "42";
                // Reset clears PagerId without sending any command, as the Received list below
                // shows only HELP and QUIT.
                pager.Reset();
                Assert.Equal("", pager.PagerId);
                pager.Disconnect();
                Assert.False(pager.Connected);
                peer.Finish();
                Assert.Equal(new[] { "HELP", "QUIT" }, peer.Received);
            }
        }

        [Fact]
        public void BadPagerIdFails()
        {
            using (var peer = Snpp(l => l.StartsWith("PAGE") ? "550 Error, Invalid Pager ID" : "221 bye"))
            {
                var pager = Pager(peer);
                pager.PagerId = "0000";
                var ex = Assert.Throws<IPWorksException>(() => pager.Send());
                // A 550 reply to PAGE raises code 321, and the message carries the server's text.
                Assert.Equal(321, ex.Code);
                Assert.Contains("550 Error, Invalid Pager ID", ex.Message);
            }
        }
    }

    /// <summary>A one-connection loopback peer; serve runs on its own thread.</summary>
    sealed class DirPeer : IDisposable
    {
        /// <summary>
        /// Port 0 lets the OS choose a free port, and Port reads it back from the listener.
        /// </summary>
        readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        readonly Thread thread;
        NetworkStream stream;
        TcpClient client;
        public readonly List<string> Received = new List<string>();
        public Exception Error;

        public DirPeer(Action<DirPeer> serve)
        {
            listener.Start();
            thread = new Thread(() =>
            {
                try
                {
                    // Only one client is ever accepted; the using block closes it when serve
                    // returns.
                    using (client = listener.AcceptTcpClient())
                    {
                        // The 5 second receive timeout stops reads from blocking forever on a
                        // silent client; the timeout surfaces as an exception saved in Error.
                        client.ReceiveTimeout = 5000;
                        stream = client.GetStream();
                        serve(this);
                    }
                }
                catch (Exception e) { Error = e; }
            }) { IsBackground = true };
            thread.Start();
        }

        public int Port { get { return ((IPEndPoint)listener.LocalEndpoint).Port; } }

        public void Send(string text) { SendBytes(Encoding.ASCII.GetBytes(text + "\r\n")); }

        public void SendBytes(byte[] data) { stream.Write(data, 0, data.Length); }

        /// <summary>The next CRLF line from the client (recorded), or null at its end.</summary>
        public string ReadLine()
        {
            var line = new MemoryStream();
            // Bytes are read one at a time so nothing past the CRLF is consumed; a lone LF does
            // not end a line.
            for (int b; (b = stream.ReadByte()) != -1;)
            {
                line.WriteByte((byte)b);
                var a = line.ToArray();
                if (a.Length >= 2 && a[a.Length - 2] == '\r' && a[a.Length - 1] == '\n')
                {
                    string s = Encoding.ASCII.GetString(a, 0, a.Length - 2);
                    lock (Received) Received.Add(s);
                    return s;
                }
            }
            // The stream ended before a CRLF, so any partial line is dropped unrecorded.
            return null;
        }

        /// <summary>Reads exactly n bytes, or fewer at the end of the stream.</summary>
        public byte[] Read(int n)
        {
            var data = new byte[n];
            int got = 0;
            // Stream.Read may return fewer bytes than asked, so this loops until n bytes arrive or
            // the stream ends, then trims the array to what came.
            for (int k; got < n && (k = stream.Read(data, got, n - got)) > 0;) got += k;
            Array.Resize(ref data, got);
            return data;
        }

        /// <summary>Waits for serve to end and rethrows what failed in it.</summary>
        public void Finish()
        {
            // The assert fails if serve has not finished within 5 seconds.
            Assert.True(thread.Join(5000), "peer still running");
            if (Error != null) throw new Exception("peer failed", Error);
        }

        public void Dispose()
        {
            // Stopping the listener makes a pending accept throw, and closing the client ends a
            // blocked read, so the join can finish.
            listener.Stop();
            if (client != null) client.Close();
            thread.Join(5000);
        }
    }
}
