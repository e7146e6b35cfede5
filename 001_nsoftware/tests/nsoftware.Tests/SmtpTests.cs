/*
 * Drives the Smtp component against SmtpPeer and checks the exact command sequence the server saw
 * and the message it stored. NewSmtp gives every test the same sender, two To recipients and
 * subject. Tests then add Cc, Bcc, a login, an attachment or Reject rules, and inspect
 * peer.Commands, the messages split by SmtpPeer.Split, LastReply and event logs.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class SmtpTests : ComponentTest
    {
        private static Smtp NewSmtp(SmtpPeer peer)
        {
            // SendTo lists two addresses, so each Send issues at least two RCPT commands.
            return new Smtp { MailServer = "127.0.0.1", MailPort = peer.Port, Timeout = 5, Hello = "client.test",
                From = "Me <me@x.test>", SendTo = "a@x.test, b@x.test", Subject = "Hello" };
        }

        [Fact]
        public void SendsATextMail()
        {
            using (var peer = new SmtpPeer())
            using (var smtp = NewSmtp(peer))
            {
                smtp.Cc = "c@x.test";
                smtp.BCc = "d@x.test";
                smtp.OtherHeaders = "X-Test: one";
                // The second line starts with a dot, so it must arrive dot-stuffed as "..dot
                // line".
                smtp.MessageText = "line 1\r\n.dot line\r\nend\r\n";
                var trail = new List<string>();
                // Direction 0 tags lines the client sent and 1 the server's replies, as the two
                // Contains checks show.
                smtp.OnPITrail += (s, e) => trail.Add(e.Direction + ":" + e.Message);
                smtp.Send();
                smtp.Disconnect();
                // Expected order: EHLO, RSET, MAIL, then RCPT for To, Cc and Bcc in that order,
                // DATA, and QUIT from Disconnect.
                Assert.Equal(new[] { "EHLO client.test", "RSET", "MAIL FROM: <me@x.test>", "RCPT TO: <a@x.test>",
                    "RCPT TO: <b@x.test>", "RCPT TO: <c@x.test>", "RCPT TO: <d@x.test>", "DATA", "QUIT" }, peer.Commands);
                var (headers, body) = SmtpPeer.Split(peer.Messages.Single());
                Assert.Equal("a@x.test, b@x.test", headers["To"]);
                Assert.Equal("Me <me@x.test>", headers["From"]);
                Assert.Equal("c@x.test", headers["Cc"]);
                Assert.Equal("Hello", headers["Subject"]);
                Assert.Equal("one", headers["X-Test"]);
                // Bcc gets a RCPT but no header.
                Assert.False(headers.ContainsKey("Bcc"));
                Assert.StartsWith("line 1\r\n..dot line\r\nend\r\n", body);
                Assert.Contains("0:MAIL FROM: <me@x.test>", trail);
                Assert.Contains("1:250 queued", trail);
            }
        }

        [Fact]
        public void LogsInAndSendsAFileAfterTheBody()
        {
            string file = Path.GetTempFileName();
            // The file has a lone "." line, which must be stuffed to "..".
            File.WriteAllText(file, "file text\r\n.\r\nmore\r\n");
            using (var peer = new SmtpPeer())
            using (var smtp = NewSmtp(peer))
            {
                smtp.User = "user";
                smtp.Password = "secret";
                smtp.MessageText = "body\r\n";
                smtp.AttachedFile = file;
                var transfer = new List<string>();
                smtp.OnStartTransfer += (s, e) => transfer.Add("start");
                smtp.OnTransfer += (s, e) => transfer.Add(e.BytesTransferred.ToString());
                smtp.OnEndTransfer += (s, e) => transfer.Add("end");
                smtp.Send();
                // Skip(1) passes EHLO; the two lines after AUTH LOGIN are the client's answers to
                // the peer's two prompts.
                Assert.Equal(new[] { "AUTH LOGIN", "dXNlcg==", "c2VjcmV0" }, peer.Commands.Skip(1).Take(3));
                Assert.Equal("250 queued", smtp.LastReply);
                // Two transfers: the 6-byte body "body\r\n", then the file, whose 20 bytes count
                // as 21 once its "." line is doubled.
                Assert.Equal(new[] { "start", "6", "end", "start", "21", "end" }, transfer);
                Assert.StartsWith("body\r\nfile text\r\n..\r\nmore\r\n", SmtpPeer.Split(peer.Messages.Single()).body);
            }
            File.Delete(file);
        }

        [Fact]
        public void VerifiesAndExpandsAddresses()
        {
            using (var peer = new SmtpPeer())
            using (var smtp = NewSmtp(peer))
            {
                var expanded = new List<string>();
                smtp.OnExpand += (s, e) => expanded.Add(e.Address);
                // Verify puts the peer's reply in both LastReply and SendTo.
                smtp.Verify("jo@x.test");
                Assert.Equal("250 Jo <jo@x.test>", smtp.LastReply);
                Assert.Equal("250 Jo <jo@x.test>", smtp.SendTo);
                // Each line of the two-line EXPN reply raises OnExpand with the text after the
                // reply code.
                smtp.Expand("list@x.test");
                Assert.Equal(new[] { "One <one@x.test>", "Two <two@x.test>" }, expanded);
                // Assigning Command sends it as a raw line, and the connection stays open
                // afterwards.
                smtp.Command = "NOOP";
                Assert.True(smtp.Connected);
                smtp.Disconnect();
                Assert.False(smtp.Connected);
                // No RSET or MAIL appears because nothing was sent; QUIT comes from Disconnect.
                Assert.Equal(new[] { "EHLO client.test", "VRFY jo@x.test", "EXPN list@x.test", "NOOP", "QUIT" }, peer.Commands);
            }
        }

        [Fact]
        public void ResetHeadersAlsoDropsTheSentBody()
        {
            using (var peer = new SmtpPeer())
            using (var smtp = NewSmtp(peer))
            {
                smtp.MessageText = "first body\r\n";
                smtp.Send();
                // After ResetHeaders, From and SendTo are set again before the second Send.
                smtp.ResetHeaders();
                smtp.From = "me@x.test";
                smtp.SendTo = "a@x.test";
                smtp.Send();
                // Last() is the second message, which must not repeat the first body.
                Assert.DoesNotContain("first body", SmtpPeer.Split(peer.Messages.Last()).body);
            }
        }

        [Theory]
        [InlineData("SAML")]
        [InlineData("SOML")]
        [InlineData("SEND")]
        public void SendsToTerminals(string verb)
        {
            using (var peer = new SmtpPeer())
            using (var smtp = NewSmtp(peer))
            {
                // Each call uses its own verb in place of MAIL and still delivers one message.
                if (verb == "SAML") smtp.SendToTerminalAndEmail();
                if (verb == "SOML") smtp.SendToTerminalOrEmail();
                if (verb == "SEND") smtp.SendToTerminalOnly();
                Assert.Contains(verb + " FROM: <me@x.test>", peer.Commands);
                Assert.Single(peer.Messages);
            }
        }

        [Theory]
        [InlineData("MAIL", "451 try later")]
        [InlineData("RCPT TO: <b@x.test>", "550 no such user")]
        [InlineData("DATA", "554 no data")]
        [InlineData("AUTH", "535 bad login")]
        public void ARefusalEndsTheSendWithTheReply(string command, string reply)
        {
            using (var peer = new SmtpPeer())
            using (var smtp = NewSmtp(peer))
            {
                peer.Reject[command] = reply;
                smtp.User = "user";
                smtp.Password = "secret";
                var e = Assert.Throws<IPWorksException>(() => smtp.Send());
                // Every case expects code 161, the peer's reply in the message, and nothing
                // delivered.
                Assert.Equal(161, e.Code);
                Assert.Contains(reply, e.Message);
                Assert.Empty(peer.Messages);
            }
        }

        [Fact]
        public void FallsBackToHeloAndSkipsARefusedBcc()
        {
            using (var peer = new SmtpPeer())
            using (var smtp = NewSmtp(peer))
            {
                // A refused EHLO must lead to HELO; a refused Bcc recipient, unlike the refused To
                // recipient in the test above, must not stop delivery.
                peer.Reject["EHLO"] = "502 unknown";
                peer.Reject["RCPT TO: <d@x.test>"] = "550 no such user";
                smtp.BCc = "d@x.test";
                smtp.Send();
                Assert.Equal(new[] { "EHLO client.test", "HELO client.test" }, peer.Commands.Take(2));
                Assert.Single(peer.Messages);
            }
        }

        [Fact]
        public void FailsOnARefusedConnectionAndAMissingFile()
        {
            int port;
            // The peer is disposed at once, so nothing listens on its port and the connect fails
            // with 10061.
            using (var closed = new SmtpPeer()) port = closed.Port;
            using (var smtp = new Smtp { MailServer = "127.0.0.1", MailPort = port, Timeout = 5, From = "me@x.test", SendTo = "a@x.test" })
                Assert.Equal(10061, Assert.Throws<IPWorksException>(() => smtp.Send()).Code);
            using (var peer = new SmtpPeer())
            using (var smtp = NewSmtp(peer))
            {
                // A random name in the temp directory names a file that does not exist; the test
                // expects code 0.
                smtp.AttachedFile = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
                Assert.Equal(0, Assert.Throws<IPWorksException>(() => smtp.Send()).Code);
            }
        }

        /// <summary>
        /// In the second case bare LF line ends become CRLF and both lone "." lines are doubled.
        /// </summary>
        [Theory]
        [InlineData(".\r\nx\r\n", "..\r\nx\r\n")]
        [InlineData("\n.\nx\r\n.\r\n", "\r\n..\r\nx\r\n..\r\n")]
        public void DotStuffsLinesThatStartWithADot(string text, string received)
        {
            using (var peer = new SmtpPeer())
            using (var smtp = NewSmtp(peer))
            {
                smtp.MessageText = text;
                smtp.Send();
                Assert.StartsWith(received, SmtpPeer.Split(peer.Messages.Single()).body);
                // An unstuffed "." line would end DATA early at the peer and the remaining text
                // would be recorded as commands, so DATA must be the last command.
                Assert.Equal("DATA", peer.Commands.Last());
            }
        }
    }
}
