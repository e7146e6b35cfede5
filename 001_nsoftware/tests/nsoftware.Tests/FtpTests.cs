/*
 * Drives the Ftp component against FtpPeer, a scripted loopback server that answers one control
 * connection on a background thread and keeps its files in a dictionary. Each test gets a fresh
 * peer and temp directory through the constructor and Dispose. The component logs on by itself on
 * its first operation, and the peer records each command in order. Data moves over a passive
 * listener or an active connection, depending on whether PASV or PORT came last. Assertions
 * compare the files the peer holds and the exact command sequence it saw.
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
    /// <summary>A scripted FTP server on loopback: one control connection, files kept in memory.</summary>
    sealed class FtpPeer : IDisposable
    {
        /// <summary>
        /// Port 0 lets the system pick a free port, which Port reads back, so concurrent peers do
        /// not collide.
        /// </summary>
        readonly TcpListener ctl = new TcpListener(IPAddress.Loopback, 0);
        public readonly Dictionary<string, byte[]> Files = new Dictionary<string, byte[]>();
        /// <summary>
        /// It is written under a lock on the server thread, and tests read it after the component's
        /// call has returned.
        /// </summary>
        public readonly List<string> Commands = new List<string>();
        public string Cwd = "/";
        public string OwnerGroup = "ftp ftp";
        /// <summary>
        /// PASV sets this and Data consumes it once, clearing it. While it is null, Data connects
        /// out to the endpoint from the last PORT.
        /// </summary>
        TcpListener pasv;
        IPEndPoint port;
        /// <summary>
        /// This is the offset from the last REST. It applies to the next RETR and is then reset to
        /// zero.
        /// </summary>
        int rest;

        public FtpPeer()
        {
            ctl.Start();
            // A background thread does not keep the test process alive if a session never ends.
            new Thread(Run) { IsBackground = true }.Start();
        }

        public int Port => ((IPEndPoint)ctl.LocalEndpoint).Port;

        void Run()
        {
            try
            {
                // Only one client is ever accepted, so a second connection would get no greeting.
                using (var c = ctl.AcceptTcpClient())
                {
                    // A ReadLine blocked for 10 seconds throws, which lands in the catch below and
                    // ends the session.
                    c.ReceiveTimeout = 10000;
                    var r = new StreamReader(c.GetStream(), Encoding.ASCII);
                    // CRLF line endings and AutoFlush make every reply reach the client as soon as
                    // it is written.
                    var w = new StreamWriter(c.GetStream(), Encoding.ASCII) { NewLine = "\r\n", AutoFlush = true };
                    w.WriteLine("220 ready");
                    // from keeps the RNFR argument until the following RNTO uses it.
                    string line, from = null;
                    while ((line = r.ReadLine()) != null)
                    {
                        lock (Commands) Commands.Add(line);
                        int sp = line.IndexOf(' ');
                        // The line splits at the first space, so "RETR sub dir" yields cmd RETR
                        // and arg "sub dir". A line without a space gets an empty argument.
                        string cmd = sp < 0 ? line : line.Substring(0, sp), arg = sp < 0 ? "" : line.Substring(sp + 1);
                        switch (cmd)
                        {
                            case "USER": w.WriteLine("331 password please"); break;
                            // Only the password "secret" logs in. Anything else gets the 530 reply
                            // that ServerRefusalRaisesTheReply expects.
                            case "PASS": w.WriteLine(arg == "secret" ? "230 logged in" : "530 Login incorrect."); break;
                            case "TYPE": w.WriteLine("200 type set"); break;
                            case "PASV":
                                pasv = new TcpListener(IPAddress.Loopback, 0);
                                pasv.Start();
                                int p = ((IPEndPoint)pasv.LocalEndpoint).Port;
                                // The port goes out as its high and low bytes: port 50000 is sent
                                // as 195 and 80, since 195*256+80 = 50000.
                                w.WriteLine("227 Entering Passive Mode (127,0,0,1," + p / 256 + "," + p % 256 + ")");
                                break;
                            case "PORT":
                                var n = arg.Split(',');
                                port = new IPEndPoint(IPAddress.Parse(string.Join(".", n, 0, 4)), int.Parse(n[4]) * 256 + int.Parse(n[5]));
                                w.WriteLine("200 PORT ok");
                                break;
                            case "REST": rest = int.Parse(arg); w.WriteLine("350 restarting"); break;
                            case "RETR":
                                if (!Files.ContainsKey(arg)) { w.WriteLine("550 " + arg + ": No such file."); break; }
                                w.WriteLine("150 sending");
                                // Only the bytes from the REST offset on are sent: with rest 1000
                                // and a 1300-byte file, 300 bytes go out.
                                using (var d = Data()) d.GetStream().Write(Files[arg], rest, Files[arg].Length - rest);
                                rest = 0;
                                w.WriteLine("226 sent");
                                break;
                            case "STOR": case "APPE": case "STOU":
                                // STOU always stores under unique.1 and names it in the 150 reply.
                                string name = cmd == "STOU" ? "unique.1" : arg;
                                w.WriteLine(cmd == "STOU" ? "150 FILE: unique.1" : "150 receiving");
                                var ms = new MemoryStream();
                                using (var d = Data()) d.GetStream().CopyTo(ms);
                                // APPE adds the upload after existing content when the file
                                // exists, while STOR and STOU replace it.
                                Files[name] = (cmd == "APPE" && Files.ContainsKey(name) ? Files[name] : new byte[0]).Concat(ms.ToArray()).ToArray();
                                w.WriteLine("226 stored");
                                break;
                            case "LIST": case "NLST":
                                w.WriteLine("150 listing");
                                // NLST sends bare names. LIST sends a total line, a directory
                                // entry whose name contains a space, and then one line per file
                                // with its size and a fixed date, with OwnerGroup in the owner and
                                // group columns.
                                var text = cmd == "NLST" ? string.Concat(Files.Keys.Select(k => k + "\r\n"))
                                    : "total 2\r\ndrwxr-xr-x   2 " + OwnerGroup + "     4096 Feb 03 10:00 sub dir\r\n"
                                      + string.Concat(Files.Keys.Select(k => "-rw-r--r--   1 " + OwnerGroup + " " + Files[k].Length + " Jan 02 03:04 " + k + "\r\n"));
                                // text.Length works as the byte count because ASCII encodes each
                                // character as one byte.
                                using (var d = Data()) d.GetStream().Write(Encoding.ASCII.GetBytes(text), 0, text.Length);
                                w.WriteLine("226 listed");
                                break;
                            case "DELE": w.WriteLine(Files.Remove(arg) ? "250 deleted" : "550 " + arg + ": No such file."); break;
                            case "RNFR": from = arg; w.WriteLine("350 ready for RNTO"); break;
                            // The new name takes the bytes stored under the RNFR name, so RNFR
                            // must have been sent first.
                            case "RNTO": Files[arg] = Files[from]; Files.Remove(from); w.WriteLine("250 renamed"); break;
                            case "MKD": w.WriteLine("257 \"" + arg + "\" created"); break;
                            case "RMD": w.WriteLine("250 removed"); break;
                            case "CWD": Cwd = arg; w.WriteLine("250 changed"); break;
                            case "CDUP": Cwd = "/"; w.WriteLine("250 changed"); break;
                            case "PWD": w.WriteLine("257 \"" + Cwd + "\" is current"); break;
                            case "ABOR": w.WriteLine("226 nothing to abort"); break;
                            // This is a multi-line reply: the "200-" line continues and the "200 "
                            // line ends it, so the component's last reply is "200 ping done".
                            case "SITE": w.WriteLine("200-hello\r\n200 " + arg + " done"); break;
                            // Returning leaves the using block, which closes the control
                            // connection.
                            case "QUIT": w.WriteLine("221 bye"); return;
                            default: w.WriteLine("502 not implemented"); break;
                        }
                    }
                }
            }
            catch (Exception) { }
        }

        TcpClient Data()
        {
            // In passive mode Data accepts one data connection on the PASV listener and then stops
            // it, so the next transfer needs a new PASV.
            if (pasv != null)
            {
                var l = pasv;
                pasv = null;
                var c = l.AcceptTcpClient();
                l.Stop();
                return c;
            }
            // In active mode Data connects out to the endpoint announced by PORT.
            var t = new TcpClient();
            t.Connect(port);
            return t;
        }

        /// <summary>
        /// This stops only the control listener. A Run still waiting in AcceptTcpClient then throws
        /// and ends through its catch, but an accepted session is unaffected.
        /// </summary>
        public void Dispose() => ctl.Stop();
    }

    public class FtpTests : ComponentTest, IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance per test, so each test gets its own peer and temp folder,
        /// which Dispose removes.
        /// </summary>
        readonly FtpPeer peer = new FtpPeer();
        readonly string dir = Path.Combine(Path.GetTempPath(), "ftptest" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// These are 1300 bytes of i*7 truncated to a byte (index 37 gives 259, stored as 3), so a
        /// shifted or dropped byte changes the comparison.
        /// </summary>
        static readonly byte[] Content = Enumerable.Range(0, 1300).Select(i => (byte)(i * 7)).ToArray();

        public FtpTests() { Directory.CreateDirectory(dir); }

        public void Dispose()
        {
            peer.Dispose();
            Directory.Delete(dir, true);
        }

        Ftp Client(bool passive = true)
        {
            return new Ftp
            {
                RemoteHost = "127.0.0.1", RemotePort = peer.Port, User = "joe", Password = "secret",
                Timeout = 5, TransferMode = FtpTransferModes.tmBinary, Passive = passive
            };
        }

        [Fact]
        public void LogsOnAndOff()
        {
            var ftp = Client();
            var trail = new List<string>();
            ftp.OnPITrail += (s, e) => trail.Add(e.Direction + ":" + e.Message);
            ftp.Logon();
            Assert.True(ftp.Connected);
            Assert.Equal("200 type set", ftp.LastReply);
            // Direction 0 marks lines sent and 1 marks lines received. The password is masked in
            // the trail even though the command list shows the peer got it in clear.
            Assert.Contains("0:PASS ****", trail);
            Assert.Contains("1:230 logged in", trail);
            ftp.Logoff();
            Assert.False(ftp.Connected);
            Assert.Equal(new[] { "USER joe", "PASS secret", "TYPE I", "QUIT" }, peer.Commands);
        }

        /// <summary>
        /// The same download runs once in passive mode and once in active mode.
        /// </summary>
        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public void DownloadsToLocalFile(bool passive)
        {
            peer.Files["a.bin"] = Content;
            var ftp = Client(passive);
            var events = new List<string>();
            ftp.OnStartTransfer += (s, e) => events.Add("start");
            ftp.OnEndTransfer += (s, e) => events.Add("end");
            ftp.RemoteFile = "a.bin";
            ftp.LocalFile = Path.Combine(dir, "a.bin");
            ftp.Download();
            Assert.Equal(Content, File.ReadAllBytes(ftp.LocalFile));
            // Distinct collapses repeated events, so only the order in which start and end first
            // appear is checked.
            Assert.Equal(new[] { "start", "end" }, events.Distinct());
            // Passive runs send PASV, and active runs send PORT with the loopback address as its
            // first four fields.
            Assert.Contains(passive ? "PASV" : "PORT 127,0,0,1,", string.Join("|", peer.Commands));
            ftp.Logoff();
        }

        [Fact]
        public void DownloadResumesFromStartByteIntoFileOrTransferEvent()
        {
            peer.Files["a.bin"] = Content;
            var ftp = Client();
            ftp.RemoteFile = "a.bin";
            ftp.LocalFile = Path.Combine(dir, "part.bin");
            // The local file already holds the first 1000 bytes. StartByte 1000 sends REST 1000,
            // and the remaining 300 bytes complete the file.
            File.WriteAllBytes(ftp.LocalFile, Content.Take(1000).ToArray());
            ftp.StartByte = "1000";
            ftp.Download();
            Assert.Equal(Content, File.ReadAllBytes(ftp.LocalFile));
            Assert.Contains("REST 1000", peer.Commands);

            var got = new MemoryStream();
            ftp.OnTransfer += (s, e) => got.Write(e.TextB, 0, e.TextB.Length);
            // With no local file the data arrives only through OnTransfer. StartByte goes back to
            // 0 so the whole file is sent again.
            ftp.LocalFile = "";
            ftp.StartByte = "0";
            ftp.Download();
            Assert.Equal(Content, got.ToArray());
            ftp.Logoff();
        }

        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public void UploadsAppendsAndStoresUnique(bool passive)
        {
            var ftp = Client(passive);
            ftp.LocalFile = Path.Combine(dir, "up.bin");
            File.WriteAllBytes(ftp.LocalFile, Content);
            ftp.RemoteFile = "up.bin";
            ftp.Upload();
            Assert.Equal(Content, peer.Files["up.bin"]);
            ftp.Append();
            // Append sends APPE, so the peer's file now holds the content twice.
            Assert.Equal(Content.Concat(Content), peer.Files["up.bin"]);
            ftp.StoreUnique();
            Assert.Equal(Content, peer.Files["unique.1"]);
            ftp.Logoff();
        }

        [Fact]
        public void ListsDirectoryShortAndLong()
        {
            peer.Files["a.txt"] = new byte[1234];
            peer.Files["b.txt"] = new byte[5];
            var ftp = Client();
            var entries = new List<FtpDirListEventArgs>();
            ftp.OnDirList += (s, e) => entries.Add(e);
            ftp.ListDirectory();
            Assert.Equal(new[] { "a.txt", "b.txt" }, entries.Select(e => e.DirEntry));
            entries.Clear();
            ftp.ListDirectoryLong();
            // LIST gives the directory line first and then the files, and the name "sub dir" must
            // keep its space.
            Assert.Equal(new[] { "sub dir", "a.txt", "b.txt" }, entries.Select(e => e.FileName));
            Assert.Equal(new[] { true, false, false }, entries.Select(e => e.IsDir));
            // 4096 comes from the size column of the directory line.
            Assert.Equal(new[] { 4096, 1234, 5 }, entries.Select(e => e.FileSize));
            Assert.Equal("Jan 02 03:04", entries[1].FileTime);
            ftp.Logoff();
        }

        [Fact]
        public void LongListingWithNumericOwnerAndGroupGivesTheSize()
        {
            // The numeric owner and group columns must not be read as the size, so 13009 has to
            // come from the size column.
            peer.Files["bin1.dat"] = new byte[13009];
            peer.OwnerGroup = "1001 1001";
            var ftp = Client();
            var entries = new List<FtpDirListEventArgs>();
            ftp.OnDirList += (s, e) => entries.Add(e);
            ftp.ListDirectoryLong();
            Assert.Equal(new[] { 4096, 13009 }, entries.Select(e => e.FileSize));
            Assert.Equal("Jan 02 03:04", entries[1].FileTime);
            ftp.Logoff();
        }

        [Fact]
        public void ManagesRemoteFilesAndDirectories()
        {
            peer.Files["old"] = Content;
            peer.Files["gone"] = Content;
            var ftp = Client();
            ftp.Logon();
            ftp.RemoteFile = "old";
            ftp.AltFile = "new";
            ftp.RenameFile();
            ftp.RemoteFile = "gone";
            ftp.DeleteFile();
            Assert.Equal(new[] { "new" }, peer.Files.Keys);
            ftp.RemoteFile = "d";
            ftp.MakeDirectory();
            ftp.RemoveDirectory();
            ftp.RemotePath = "/pub/x";
            Assert.Equal("/pub/x", ftp.RemotePath);
            ftp.RemotePath = "..";
            Assert.Equal("/", ftp.RemotePath);
            // Skip(3) drops USER, PASS and TYPE. Setting RemotePath sends CWD and then PWD to read
            // the path back, and ".." is sent as CDUP.
            Assert.Equal(new[] { "RNFR old", "RNTO new", "DELE gone", "MKD d", "RMD d", "CWD /pub/x", "PWD", "CDUP", "PWD" },
                peer.Commands.Skip(3));
            ftp.Logoff();
        }

        [Fact]
        public void SendsRawCommandAndAbort()
        {
            var ftp = Client();
            ftp.Logon();
            ftp.Command = "SITE ping";
            Assert.Equal("200 ping done", ftp.LastReply);
            ftp.Abort();
            Assert.Equal("226 nothing to abort", ftp.LastReply);
            ftp.Logoff();
        }

        /// <summary>
        /// With the right password the refusal is RETR's 550, and with the wrong one it is PASS's
        /// 530. Either way the exception message is the server's reply line.
        /// </summary>
        [Theory]
        [InlineData("secret", "550 missing: No such file.")]
        [InlineData("wrong", "530 Login incorrect.")]
        public void ServerRefusalRaisesTheReply(string password, string reply)
        {
            var ftp = Client();
            ftp.Password = password;
            ftp.RemoteFile = "missing";
            ftp.LocalFile = Path.Combine(dir, "missing");
            var ex = Assert.Throws<IPWorksException>(() => ftp.Download());
            Assert.Equal(reply, ex.Message);
        }
    }
}
