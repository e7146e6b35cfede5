/*
 * Tests the Rexec, Rshell and Rcp components against a peer thread listening on a loopback port
 * the OS picks. For each connection, Peer reads the zero-terminated start-up fields into a shared
 * Startup object. When the client sent a stderr port, Peer connects back to it, then hands both
 * sockets to a job: Answer for command runs, RcpProgram for file copies. The tests join the peer
 * thread and check what it captured, and Startup.Failure carries any exception the thread hit so a
 * test can assert it stayed null.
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
    /// <summary>Rexec, Rshell and Rcp against small r-command peers on loopback.</summary>
    public class RemoteTests : ComponentTest
    {
        /// <summary>What an rexec/rsh peer read from the client.</summary>
        class Startup
        {
            /// <summary>
            /// User holds the user name for rexec and the local user for rsh; Second holds the
            /// password for rexec and the remote user for rsh, as the tests' assertions show.
            /// StderrPort is the text the client sent and is empty when it asked for no stderr
            /// channel.
            /// </summary>
            public string StderrPort, User, Second, Command;
            /// <summary>
            /// ClientPort is the source port of the main connection; StderrSourcePort is the number
            /// parsed from StderrPort, the port the peer connects back to. The Rshell test checks
            /// that both fall in 512..1023.
            /// </summary>
            public int ClientPort, StderrSourcePort;
            /// <summary>
            /// Main is the accepted socket and Err the connect-back socket or null; both belong to
            /// the current connection only, and Peer closes them after the job.
            /// </summary>
            public Socket Main, Err;
            /// <summary>
            /// Set on the peer thread to the exception text; it also stays null when no client
            /// connected within the poll time, so the tests check Join as well.
            /// </summary>
            public string Failure;
        }

        /// <summary>Reads up to the terminator (a zero byte unless another is given).</summary>
        static string ReadZ(Socket s, byte end = 0)
        {
            // Stops at the terminator, or when Receive returns 0 at end of stream, so a closed
            // connection yields what was read so far; the terminator itself is dropped. Each byte
            // maps to one char, so only ASCII text comes back intact.
            var sb = new StringBuilder();
            var b = new byte[1];
            while (s.Receive(b) == 1 && b[0] != end) sb.Append((char)b[0]);
            return sb.ToString();
        }

        /// <summary>
        /// ASCII, matching the byte-per-char decoding in ReadZ.
        /// </summary>
        static byte[] Bytes(string s) { return Encoding.ASCII.GetBytes(s); }

        /// <summary>
        /// Starts a peer that, for each of its connections in turn, reads the start-up (connecting
        /// back to the stderr port when one is given), then runs the job with the two sockets; it
        /// closes both afterwards.
        /// </summary>
        static Thread Peer(out int port, Startup st, Action<Startup> job, int connections = 1)
        {
            // Port 0 makes the OS pick a free port, returned through the out parameter before the
            // thread starts so the caller can aim the client at it right away.
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            port = ((IPEndPoint)l.LocalEndpoint).Port;
            var t = new Thread(() =>
            {
                try
                {
                    for (int i = 0; i < connections; i++)
                    {
                        // Poll takes microseconds, so this waits up to 10 seconds for a client; if
                        // none comes, the thread ends without setting Failure.
                        if (!l.Server.Poll(10000000, SelectMode.SelectRead)) return;
                        using (var s = l.AcceptSocket())
                        {
                            // A stalled client then ends in an exception recorded in Failure
                            // instead of a hung thread.
                            s.ReceiveTimeout = 10000;
                            st.Main = s;
                            // Reset for each connection so the second rcp connection does not see
                            // the first one's closed stderr socket.
                            st.Err = null;
                            st.ClientPort = ((IPEndPoint)s.RemoteEndPoint).Port;
                            // Fields arrive in r-command order: stderr port, two names, then the
                            // command, each ending in a zero byte.
                            st.StderrPort = ReadZ(s);
                            // An empty port means the client wants no stderr channel.
                            if (st.StderrPort.Length > 0)
                            {
                                var e = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
                                // The peer connects back before it reads the names, the order an
                                // rsh or rexec daemon uses.
                                e.Connect(IPAddress.Loopback, int.Parse(st.StderrPort));
                                st.Err = e;
                                st.StderrSourcePort = int.Parse(st.StderrPort);
                            }
                            st.User = ReadZ(s);
                            st.Second = ReadZ(s);
                            st.Command = ReadZ(s);
                            // The job runs on the peer thread and may use the sockets only until
                            // it returns.
                            job(st);
                            // Closing stderr and then shutting down the main socket gives the
                            // client end of stream on both channels, which ends its run; the Rexec
                            // test sees its disconnect event.
                            if (st.Err != null) st.Err.Close();
                            s.Shutdown(SocketShutdown.Both);
                        }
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
            // A leading byte 1 marks failure and the rest is the message; RexecFailures expects
            // ErrorMessage to be exactly "Login incorrect." without that byte or the newline.
            if (st.User == "bad") { st.Main.Send(Bytes("\u0001Login incorrect.\n")); return; }
            // The zero status byte comes first, then two stdout lines; for "cat" the client sees
            // "out:cat" and "more".
            st.Main.Send(Bytes("\0out:" + st.Command + "\nmore\n"));
            // stderr echoes the user, so "alice" gives "err:alice".
            if (st.Err != null) st.Err.Send(Bytes("err:" + st.User + "\n"));
            // For cat the peer reads one stdin line up to '\n' and echoes it. The Rexec test
            // writes "hi\n" when it sees "more", so the reply is "got:hi"; without that input the
            // peer blocks until its receive timeout.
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
            // EOL and ErrEOL of "\n" split both channels into the lines the peer writes.
            var r = new Rexec { RemoteHost = "127.0.0.1", RemotePort = port, RemoteUser = "alice", RemotePassword = "secret", Timeout = 5, EOL = "\n", ErrEOL = "\n" };
            var outLines = new List<string>();
            var errLines = new List<string>();
            bool disconnected = false;
            // Stdin is written from inside the stdout event after the second line, while the peer
            // waits for it in Answer.
            r.OnStdout += (s, e) => { outLines.Add(e.Text); if (e.Text == "more") r.Stdin = "hi\n"; };
            // A "?" marks text delivered without an end of line, so the expected "err:alice" also
            // proves the line was complete.
            r.OnStderr += (s, e) => errLines.Add(e.Text + (e.EOL ? "" : "?"));
            r.OnDisconnected += (s, e) => disconnected = true;
            // Assigning Command starts the run here; no Execute follows, yet the peer receives
            // "cat".
            r.Command = "cat";
            Assert.True(peer.Join(5000));
            Assert.Null(st.Failure);
            Assert.Equal(new[] { "alice", "secret", "cat" }, new[] { st.User, st.Second, st.Command });
            Assert.Equal(new[] { "out:cat", "more", "got:hi" }, outLines);
            Assert.Equal(new[] { "err:alice" }, errLines);
            Assert.True(disconnected);
            // The property still reads back the command after the run.
            Assert.Equal("cat", r.Command);
        }

        [Fact]
        public void RshellUsesReservedPortsAndSendsBothUsers()
        {
            var st = new Startup();
            int port;
            var peer = Peer(out port, st, Answer);
            // LocalUser and RemoteUser are sent in that order and land in User and Second.
            var r = new Rshell { RemoteHost = "127.0.0.1", RemotePort = port, LocalUser = "luser", RemoteUser = "ruser", Timeout = 5, EOL = "\n", ErrEOL = "\n" };
            var outText = new StringBuilder();
            var errText = new StringBuilder();
            r.OnStdout += (s, e) => outText.Append(e.Text).Append('|');
            r.OnStderr += (s, e) => errText.Append(e.Text).Append('|');
            r.Execute("ls -l");
            Assert.True(peer.Join(5000));
            Assert.Null(st.Failure);
            Assert.Equal(new[] { "luser", "ruser", "ls -l" }, new[] { st.User, st.Second, st.Command });
            // Both the main connection's source port and the stderr port the client offers must be
            // reserved ports in 512..1023.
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
            // "login" uses a real peer that refuses user "bad"; "refused" takes a port that was
            // briefly held and then released, so nothing listens on it.
            if (fault == "login") peer = Peer(out port, st, Answer);
            else { var l = new TcpListener(IPAddress.Loopback, 0); l.Start(); port = ((IPEndPoint)l.LocalEndpoint).Port; l.Stop(); }
            // With EnableStderr false an empty stderr port is sent, so the peer reads the names
            // without connecting back.
            var r = new Rexec { RemoteHost = "127.0.0.1", RemotePort = port, RemoteUser = "bad", RemotePassword = "x", Timeout = 5, EnableStderr = false };
            var ex = Assert.Throws<IPWorksException>(() => r.Execute("id"));
            if (peer != null)
            {
                Assert.True(peer.Join(5000));
                // 311 is the code the test expects when the peer reports failure, with the peer's
                // text in ErrorMessage.
                Assert.Equal(311, ex.Code);
                Assert.Equal("Login incorrect.", r.ErrorMessage);
            }
            else Assert.Equal(10061, ex.Code);
            // Either way the component must end disconnected.
            Assert.False(r.Connected);
        }

        /// <summary>
        /// The rcp program behind the peer (after the daemon's status byte): the sink for
        /// "rcp -t NAME" keeps the file in files, the source for "rcp -f NAME" sends it back; any
        /// other command line is refused with the rcp error byte and text.
        /// </summary>
        static void RcpProgram(Startup p, Dictionary<string, byte[]> files)
        {
            var b = new byte[1];
            // This zero is the daemon's success status, sent before the rcp program's own exchange
            // begins.
            p.Main.Send(new byte[] { 0 });
            string[] args = p.Command.Split(' ');
            // && binds tighter than ||, so this refuses a line that is not three words, does not
            // start with "rcp", or has a flag that is neither -t nor -f.
            if (args.Length != 3 || args[0] != "rcp" || args[1] != "-t" && args[1] != "-f")
            {
                p.Main.Send(Bytes("\u0001rcp: bad command: " + p.Command + "\n"));
                return;
            }
            string name = args[2];
            if (args[1] == "-t")
            {
                // Sink side: this first zero lets the client send the file header.
                p.Main.Send(new byte[] { 0 });
                // The header is "C<mode> <size> <name>" up to a newline; the mode must be C0600
                // and the name must match the one in the command.
                string[] header = ReadZ(p.Main, (byte)'\n').Split(' ');
                Assert.Equal(new[] { "C0600", name }, new[] { header[0], header[2] });
                p.Main.Send(new byte[] { 0 });
                // One extra byte holds the zero the client sends after the data: 10000 file bytes
                // mean 10001 are read, the last must be 0, and Array.Resize trims it off.
                var data = new byte[int.Parse(header[1]) + 1];
                int n = 0;
                while (n < data.Length) n += p.Main.Receive(data, n, data.Length - n, SocketFlags.None);
                Assert.Equal(0, data[data.Length - 1]);
                Array.Resize(ref data, data.Length - 1);
                files[name] = data;
                // Acknowledges the data, then reads the client's final byte before returning, so
                // Peer's shutdown comes after the client is done.
                p.Main.Send(new byte[] { 0 });
                p.Main.Receive(b);
                return;
            }
            // Source side: waits for the client's zero that asks for the file.
            p.Main.Receive(b);
            // A missing name ends with byte 1 and an error line, which
            // RcpFailsWhenTheSourceReportsAnError relies on.
            if (!files.ContainsKey(name))
            {
                p.Main.Send(Bytes("\u0001rcp: " + name + ": No such file or directory\n"));
                return;
            }
            // For example "C0644 10000 up1.bin\n" for the uploaded file.
            p.Main.Send(Bytes("C0644 " + files[name].Length + " " + name + "\n"));
            // Waits for the client's acknowledgement of the header before any data.
            p.Main.Receive(b);
            // The data and the source's closing zero byte come in one write.
            var sent = new byte[files[name].Length + 1];
            files[name].CopyTo(sent, 0);
            p.Main.Send(sent);
            // Reads the client's acknowledgement of the data.
            p.Main.Receive(b);
        }

        [Theory]
        [InlineData(RcpProtocols.protRexec)]
        [InlineData(RcpProtocols.protRshell)]
        public void RcpPutsAFileAndGetsItBack(RcpProtocols protocol)
        {
            // A fresh directory for each run, deleted with its contents in finally.
            string dir = Path.Combine(Path.GetTempPath(), "rcp" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            try
            {
                var bytes = new byte[10000];
                // Seed 1 gives the same 10000 bytes on every run.
                new Random(1).NextBytes(bytes);
                File.WriteAllBytes(Path.Combine(dir, "up1.bin"), bytes);
                var st = new Startup();
                var files = new Dictionary<string, byte[]>();
                int port;
                // Two connections: the first serves PutFile and the second GetFile, both sharing
                // files, so the get returns what the put stored.
                var peer = Peer(out port, st, p => RcpProgram(p, files), 2);
                // Runs under both the rexec and the rsh start-up; RcpProgram looks only at the
                // command.
                var rcp = new Rcp { RemoteHost = "127.0.0.1", Protocol = protocol, User = "u", Password = "p", Timeout = 5 };
                rcp.RemotePort = port;
                rcp.RemoteFile = "up1.bin";
                rcp.LocalFile = Path.Combine(dir, "up1.bin");
                rcp.PutFile();
                // Pointing LocalFile at a new name keeps the download apart from the original it
                // is compared with.
                rcp.LocalFile = Path.Combine(dir, "got.bin");
                rcp.GetFile();
                Assert.True(peer.Join(5000));
                Assert.Null(st.Failure);
                Assert.Equal(bytes, File.ReadAllBytes(rcp.LocalFile));
            }
            finally { Directory.Delete(dir, true); }
        }

        [Fact]
        public void RcpFailsWhenTheSourceReportsAnError()
        {
            var st = new Startup();
            int port;
            // An empty dictionary, so the source step answers "No such file or directory".
            var peer = Peer(out port, st, p => RcpProgram(p, new Dictionary<string, byte[]>()));
            // EnableStderr false keeps the peer from connecting back.
            var rcp = new Rcp { RemoteHost = "127.0.0.1", User = "u", Password = "p", Timeout = 5, EnableStderr = false, RemoteFile = "/r/none", LocalFile = Path.Combine(Path.GetTempPath(), "rcp-none.txt") };
            rcp.RemotePort = port;
            var ex = Assert.Throws<IPWorksException>(() => rcp.GetFile());
            // The test expects code 0 for an error reported by the remote rcp.
            Assert.Equal(0, ex.Code);
            Assert.True(peer.Join(5000));
            Assert.Null(st.Failure);
            Assert.Equal("rcp -f /r/none", st.Command);
            // A failed get must leave no local file behind.
            Assert.False(File.Exists(rcp.LocalFile));
        }
    }
}
