/*
 * Tests the Pop component against MailboxPeer, a scripted POP3 server on loopback. Each test
 * starts a peer with a greeting and Serve as its script, logs in through Connect, then drives the
 * component. It checks properties, events and the exact lines the peer received. Serve maps whole
 * command lines to canned replies, so any change in what the component sends shows up as an -ERR
 * unknown reply or a mismatch in Received.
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
    /// <summary>
    /// A one-connection mail server on loopback: it sends the greeting, then answers each line the
    /// client sends with what the script returns (null: no answer), and keeps the lines it got.
    /// </summary>
    internal sealed class MailboxPeer : IDisposable
    {
        private readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        private readonly Thread thread;
        private TcpClient client;
        public readonly List<string> Received = new List<string>();
        public readonly int Port;

        public MailboxPeer(string greeting, Func<string, string> script)
        {
            listener.Start();
            // The port is read right after the listener starts, so tests can use it before any
            // client connects.
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            thread = new Thread(() =>
            {
                try
                {
                    using (client = listener.AcceptTcpClient())
                    {
                        client.ReceiveTimeout = 10000;
                        NetworkStream stream = client.GetStream();
                        // StreamReader.ReadLine splits on CR, LF or CRLF, so each command is
                        // recorded without its line end.
                        var reader = new StreamReader(stream, Encoding.ASCII);
                        Write(stream, greeting);
                        string line;
                        while ((line = reader.ReadLine()) != null)
                        {
                            lock (Received) Received.Add(line);
                            string answer = script(line);
                            // Answers are written exactly as given, with no line end added, so
                            // each script reply carries its own CRLFs.
                            if (answer != null) Write(stream, answer);
                        }
                    }
                }
                catch (Exception) { }
            }) { IsBackground = true };
            thread.Start();
        }

        private static void Write(Stream stream, string text)
        {
            byte[] data = Encoding.ASCII.GetBytes(text);
            stream.Write(data, 0, data.Length);
        }

        public void Dispose()
        {
            // Stopping the listener ends a pending accept and closing the client ends a blocked
            // read, so the thread can finish before the join times out.
            listener.Stop();
            client?.Close();
            thread.Join(5000);
        }
    }

    public class PopTests : ComponentTest
    {
        /// <summary>
        /// The body is stored as it goes over the wire, with ..dotted dot-stuffed, so Retrieve must
        /// hand back .dotted.
        /// </summary>
        private const string Message1 =
            "From: Ann <ann@example.org>\r\nSubject: first\r\n\r\nline one\r\n..dotted\r\nline three\r\n";

        private static string Serve(string line)
        {
            // Lines are matched whole, so arguments must match too.
            switch (line)
            {
                case "USER joe": return "+OK user\r\n";
                case "PASS secret": return "+OK logged in\r\n";
                case "PASS wrong": return "-ERR bad password\r\n";
                // STAT reports 2 messages, 320 bytes in all.
                case "STAT": return "+OK 2 320\r\n";
                case "LIST 2": return "+OK 2 120\r\n";
                case "UIDL 2": return "+OK 2 uid-two\r\n";
                case "RETR 1": return "+OK message follows\r\n" + Message1 + ".\r\n";
                // The TOP reply holds the headers, the blank line and one body line.
                case "TOP 1 1": return "+OK top\r\nSubject: first\r\n\r\nline one\r\n.\r\n";
                case "RETR 9": return "-ERR no such message\r\n";
                case "DELE 1": return "+OK deleted\r\n";
                case "RSET": return "+OK reset\r\n";
                case "NOOP": return "+OK still here\r\n";
                case "QUIT": return "+OK bye\r\n";
            }
            return "-ERR unknown\r\n";
        }

        private static Pop Connect(MailboxPeer peer, string password = "secret")
        {
            // Connect sends only USER and PASS, as the GetRange check in the delete test shows.
            var pop = new Pop { MailServer = "127.0.0.1", MailPort = peer.Port, Timeout = 5, User = "joe", Password = password };
            pop.Connect();
            return pop;
        }

        [Fact]
        public void LogsInAndReadsMailboxStatistics()
        {
            using (var peer = new MailboxPeer("+OK ready\r\n", Serve))
            {
                Pop pop = Connect(peer);
                Assert.True(pop.Connected);
                Assert.Equal(2, pop.MessageCount);
                Assert.Equal(320, pop.TotalSize);
                pop.Disconnect();
                Assert.False(pop.Connected);
                // Connect sends no STAT, so the two STAT lines come from reading MessageCount and
                // TotalSize.
                Assert.Equal(new[] { "USER joe", "PASS secret", "STAT", "STAT", "QUIT" }, peer.Received);
            }
        }

        [Fact]
        public void RetrievesAMessageToPropertiesEventsAndLocalFile()
        {
            string file = Path.GetTempFileName();
            try
            {
                using (var peer = new MailboxPeer("+OK ready\r\n", Serve))
                {
                    Pop pop = Connect(peer);
                    var headers = new List<string>();
                    var text = new StringBuilder();
                    var events = new List<string>();
                    pop.OnHeader += (s, e) => headers.Add(e.Field + "=" + e.Value);
                    pop.OnStartTransfer += (s, e) => events.Add("start");
                    pop.OnEndTransfer += (s, e) => events.Add("end");
                    // A line end is added back only when EOL is set, so text rebuilds the body as
                    // it arrived.
                    pop.OnTransfer += (s, e) => text.Append(e.Text).Append(e.EOL ? "\r\n" : "");
                    pop.LocalFile = file;
                    pop.MessageNumber = 1;
                    pop.Retrieve();
                    Assert.Equal(new[] { "From=Ann <ann@example.org>", "Subject=first" }, headers);
                    Assert.Equal(new[] { "start", "end" }, events);
                    const string body = "line one\r\n.dotted\r\nline three\r\n";
                    Assert.Equal(body, text.ToString());
                    Assert.Equal(body, pop.MessageText);
                    // Only the body goes to the events, MessageText and LocalFile; the headers go
                    // to OnHeader and MessageHeaders.
                    Assert.Equal(body, File.ReadAllText(file));
                    Assert.Contains("Subject: first", pop.MessageHeaders);

                    // Clearing LocalFile stops the file write. MaxLines 1 makes Retrieve send TOP
                    // 1 1, so only one body line comes back.
                    pop.LocalFile = "";
                    pop.MaxLines = 1;
                    pop.Retrieve();
                    Assert.Equal("line one\r\n", pop.MessageText);
                    Assert.Contains("TOP 1 1", peer.Received);
                }
            }
            finally { File.Delete(file); }
        }

        [Fact]
        public void ReadsMessageSizeAndUid()
        {
            using (var peer = new MailboxPeer("+OK ready\r\n", Serve))
            {
                Pop pop = Connect(peer);
                pop.MessageNumber = 2;
                // Reading MessageSize sends LIST 2 and reading MessageUID sends UIDL 2; the peer's
                // replies give 120 and uid-two.
                Assert.Equal(120, pop.MessageSize);
                Assert.Equal("uid-two", pop.MessageUID);
            }
        }

        [Fact]
        public void DeletesResetsAndSendsRawCommands()
        {
            using (var peer = new MailboxPeer("+OK ready\r\n", Serve))
            {
                Pop pop = Connect(peer);
                pop.MessageNumber = 1;
                pop.Delete();
                Assert.Equal("+OK deleted", pop.LastReply);
                pop.Reset();
                pop.Command = "NOOP";
                Assert.Equal("+OK still here", pop.LastReply);
                // Skipping the USER and PASS lines, the next three show one command each for
                // Delete, Reset and Command.
                Assert.Equal(new[] { "DELE 1", "RSET", "NOOP" }, peer.Received.GetRange(2, 3));
            }
        }

        [Theory]
        [InlineData("wrong", 0, "-ERR bad password")]
        [InlineData("secret", 9, "-ERR no such message")]
        public void ServerErrorsRaiseTheServersText(string password, int message, string error)
        {
            using (var peer = new MailboxPeer("+OK ready\r\n", Serve))
            {
                var ex = Assert.Throws<IPWorksException>(() =>
                {
                    // With password wrong, Connect throws on the -ERR reply and message 0 is never
                    // used; with secret, it is RETR 9 that fails.
                    Pop pop = Connect(peer, password);
                    pop.MessageNumber = message;
                    pop.Retrieve();
                });
                // The exception message is exactly the server's reply line, without its CRLF.
                Assert.Equal(error, ex.Message);
            }
        }
    }
}
