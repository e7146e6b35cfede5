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
    /// <summary>Rexec, Rshell and Rcp against small r-command peers on loopback.</summary>
    public class RemoteTests : ComponentTest
    {
        /// <summary>What an rexec/rsh peer read from the client.</summary>
        class Startup
        {
            public string StderrPort, User, Second, Command;
            public int ClientPort, StderrSourcePort;
            public Socket Main, Err;
            public string Failure;
        }

        static string ReadZ(Socket s)
        {
            var sb = new StringBuilder();
            var b = new byte[1];
            while (s.Receive(b) == 1 && b[0] != 0) sb.Append((char)b[0]);
            return sb.ToString();
        }

        static byte[] Bytes(string s) { return Encoding.ASCII.GetBytes(s); }

        /// <summary>
        /// Starts a peer that reads the start-up (connecting back to the stderr port when one is
        /// given), then runs the job with the two sockets; it closes both afterwards.
        /// </summary>
        static Thread Peer(out int port, Startup st, Action<Startup> job)
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            port = ((IPEndPoint)l.LocalEndpoint).Port;
            var t = new Thread(() =>
            {
                try
                {
                    if (!l.Server.Poll(10000000, SelectMode.SelectRead)) return;
                    using (var s = l.AcceptSocket())
                    {
                        s.ReceiveTimeout = 10000;
                        st.Main = s;
                        st.ClientPort = ((IPEndPoint)s.RemoteEndPoint).Port;
                        st.StderrPort = ReadZ(s);
                        if (st.StderrPort.Length > 0)
                        {
                            var e = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
                            e.Connect(IPAddress.Loopback, int.Parse(st.StderrPort));
                            st.Err = e;
                            st.StderrSourcePort = int.Parse(st.StderrPort);
                        }
                        st.User = ReadZ(s);
                        st.Second = ReadZ(s);
                        st.Command = ReadZ(s);
                        job(st);
                        if (st.Err != null) st.Err.Close();
                        s.Shutdown(SocketShutdown.Both);
                    }
                }
                catch (Exception ex) { st.Failure = ex.ToString(); }
                finally { l.Stop(); }
            }) { IsBackground = true };
            t.Start();
            return t;
        }

        /// <summary>Answers a command with stdout and stderr text made from what it got.</summary>
        static void Answer(Startup st)
        {
            if (st.User == "bad") { st.Main.Send(Bytes("\u0001Login incorrect.\n")); return; }
            st.Main.Send(Bytes("\0out:" + st.Command + "\nmore\n"));
            if (st.Err != null) st.Err.Send(Bytes("err:" + st.User + "\n"));
            if (st.Command == "cat")
            {
                var sb = new StringBuilder();
                var b = new byte[1];
                while (st.Main.Receive(b) == 1 && b[0] != '\n') sb.Append((char)b[0]);
                st.Main.Send(Bytes("got:" + sb + "\n"));
            }
        }

        [Fact]
        public void RexecRunsACommandWithStdoutStderrAndStdin()
        {
            var st = new Startup();
            int port;
            var peer = Peer(out port, st, Answer);
            var r = new Rexec { RemoteHost = "127.0.0.1", RemotePort = port, RemoteUser = "alice", RemotePassword = "secret", Timeout = 5, EOL = "\n", ErrEOL = "\n" };
            var outLines = new List<string>();
            var errLines = new List<string>();
            bool disconnected = false;
            r.OnStdout += (s, e) => { outLines.Add(e.Text); if (e.Text == "more") r.Stdin = "hi\n"; };
            r.OnStderr += (s, e) => errLines.Add(e.Text + (e.EOL ? "" : "?"));
            r.OnDisconnected += (s, e) => disconnected = true;
            r.Command = "cat";
            Assert.True(peer.Join(5000));
            Assert.Null(st.Failure);
            Assert.Equal(new[] { "alice", "secret", "cat" }, new[] { st.User, st.Second, st.Command });
            Assert.Equal(new[] { "out:cat", "more", "got:hi" }, outLines);
            Assert.Equal(new[] { "err:alice" }, errLines);
            Assert.True(disconnected);
            Assert.Equal("cat", r.Command);
        }

        [Fact]
        public void RshellUsesReservedPortsAndSendsBothUsers()
        {
            var st = new Startup();
            int port;
            var peer = Peer(out port, st, Answer);
            var r = new Rshell { RemoteHost = "127.0.0.1", RemotePort = port, LocalUser = "luser", RemoteUser = "ruser", Timeout = 5, EOL = "\n", ErrEOL = "\n" };
            var outText = new StringBuilder();
            var errText = new StringBuilder();
            r.OnStdout += (s, e) => outText.Append(e.Text).Append('|');
            r.OnStderr += (s, e) => errText.Append(e.Text).Append('|');
            r.Execute("ls -l");
            Assert.True(peer.Join(5000));
            Assert.Null(st.Failure);
            Assert.Equal(new[] { "luser", "ruser", "ls -l" }, new[] { st.User, st.Second, st.Command });
            Assert.InRange(st.ClientPort, 512, 1023);
            Assert.InRange(st.StderrSourcePort, 512, 1023);
            Assert.Equal("out:ls -l|more|", outText.ToString());
            Assert.Equal("err:luser|", errText.ToString());
        }

        [Theory]
        [InlineData("login")]
        [InlineData("refused")]
        public void RexecFailures(string fault)
        {
            var st = new Startup();
            int port;
            Thread peer = null;
            if (fault == "login") peer = Peer(out port, st, Answer);
            else { var l = new TcpListener(IPAddress.Loopback, 0); l.Start(); port = ((IPEndPoint)l.LocalEndpoint).Port; l.Stop(); }
            var r = new Rexec { RemoteHost = "127.0.0.1", RemotePort = port, RemoteUser = "bad", RemotePassword = "x", Timeout = 5, EnableStderr = false };
            var ex = Assert.Throws<IPWorksException>(() => r.Execute("id"));
            if (peer != null)
            {
                Assert.True(peer.Join(5000));
                Assert.Equal(311, ex.Code);
                Assert.Equal("Login incorrect.", r.ErrorMessage);
            }
            Assert.False(r.Connected);
        }

        /// <summary>An rcp peer over rexec: the status byte, then the source or sink exchange.</summary>
        [Fact]
        public void RcpGetsAndPutsAFile()
        {
            string dir = Path.Combine(Path.GetTempPath(), "rcp" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            try
            {
                // Download: the data and the source's closing zero byte come in one write.
                var st = new Startup();
                int port;
                var peer = Peer(out port, st, p =>
                {
                    var b = new byte[1];
                    p.Main.Send(new byte[] { 0 });
                    p.Main.Receive(b);
                    p.Main.Send(Bytes("C0644 5 a.txt\n"));
                    p.Main.Receive(b);
                    p.Main.Send(Bytes("hello\0"));
                    p.Main.Receive(b);
                });
                var rcp = new Rcp { RemoteHost = "127.0.0.1", Protocol = RcpProtocols.protRexec, User = "u", Password = "p", Timeout = 5 };
                rcp.RemotePort = port;
                var progress = new List<int>();
                rcp.OnProgress += (s, e) => progress.Add(e.PercentDone);
                rcp.RemoteFile = "/r/a.txt";
                rcp.LocalFile = Path.Combine(dir, "got.txt");
                rcp.GetFile();
                Assert.True(peer.Join(5000));
                Assert.Null(st.Failure);
                Assert.Equal("/r/a.txt", st.Command);
                Assert.Equal("hello", File.ReadAllText(rcp.LocalFile));
                Assert.Equal(100, progress[progress.Count - 1]);

                // Upload: the sink answers each step with a zero byte.
                File.WriteAllText(Path.Combine(dir, "up.txt"), "upload!");
                st = new Startup();
                string header = null, data = null;
                peer = Peer(out port, st, p =>
                {
                    p.Main.Send(new byte[] { 0, 0 });
                    var sb = new StringBuilder();
                    var b = new byte[1];
                    while (p.Main.Receive(b) == 1 && b[0] != '\n') sb.Append((char)b[0]);
                    header = sb.ToString();
                    p.Main.Send(new byte[] { 0 });
                    var buf = new byte[8];
                    int n = 0;
                    while (n < 8) n += p.Main.Receive(buf, n, 8 - n, SocketFlags.None);
                    data = Encoding.ASCII.GetString(buf);
                    p.Main.Send(new byte[] { 0 });
                    p.Main.Receive(b);
                });
                rcp.RemotePort = port;
                rcp.FileMode = "0640";
                rcp.RemoteFile = "/r/up.txt";
                rcp.LocalFile = Path.Combine(dir, "up.txt");
                rcp.PutFile();
                Assert.True(peer.Join(5000));
                Assert.Null(st.Failure);
                Assert.Equal("C0640 7 /r/up.txt", header);
                Assert.Equal("upload!\0", data);
            }
            finally { Directory.Delete(dir, true); }
        }

        [Fact]
        public void RcpFailsWhenTheSourceReportsAnError()
        {
            var st = new Startup();
            int port;
            var peer = Peer(out port, st, p =>
            {
                var b = new byte[1];
                p.Main.Send(new byte[] { 0 });
                p.Main.Receive(b);
                p.Main.Send(Bytes("\u0001rcp: /r/none: No such file or directory\n"));
            });
            var rcp = new Rcp { RemoteHost = "127.0.0.1", User = "u", Password = "p", Timeout = 5, EnableStderr = false, RemoteFile = "/r/none", LocalFile = Path.Combine(Path.GetTempPath(), "rcp-none.txt") };
            rcp.RemotePort = port;
            Assert.Throws<IPWorksException>(() => rcp.GetFile());
            Assert.True(peer.Join(5000));
            Assert.Null(st.Failure);
            Assert.False(File.Exists(rcp.LocalFile));
        }
    }
}
