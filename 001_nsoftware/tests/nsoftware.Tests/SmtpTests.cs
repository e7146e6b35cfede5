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
                smtp.MessageText = "line 1\r\n.dot line\r\nend\r\n";
                var trail = new List<string>();
                smtp.OnPITrail += (s, e) => trail.Add(e.Direction + ":" + e.Message);
                smtp.Send();
                smtp.Disconnect();
                Assert.Equal(new[] { "EHLO client.test", "RSET", "MAIL FROM: <me@x.test>", "RCPT TO: <a@x.test>",
                    "RCPT TO: <b@x.test>", "RCPT TO: <c@x.test>", "RCPT TO: <d@x.test>", "DATA", "QUIT" }, peer.Commands);
                var (headers, body) = SmtpPeer.Split(peer.Messages.Single());
                Assert.Equal("a@x.test, b@x.test", headers["To"]);
                Assert.Equal("Me <me@x.test>", headers["From"]);
                Assert.Equal("c@x.test", headers["Cc"]);
                Assert.Equal("Hello", headers["Subject"]);
                Assert.Equal("one", headers["X-Test"]);
                Assert.False(headers.ContainsKey("Bcc"));
                Assert.StartsWith("line 1\r\n..dot line\r\nend\r\n", body);
                Assert.Contains("0:MAIL FROM: <me@x.test>", trail);
                Assert.Contains("1:250 queued", trail);
            }
        }
    }
}
