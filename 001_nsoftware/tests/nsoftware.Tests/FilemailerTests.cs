/*
 * Sends mail from a Filemailer to a local SMTP test peer and checks what arrives. With two file
 * attachments the message becomes multipart/mixed with one Base64 part per file. Without
 * attachments the text is the body as is. An attachment path that does not exist makes Send throw
 * before any message is delivered. Each test points the mailer at the peer's loopback port and
 * reads back the commands and messages the peer recorded.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class FilemailerTests : ComponentTest
    {
        [Fact]
        public void SendsAMailWithFileAttachments()
        {
            string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            File.WriteAllText(Path.Combine(dir, "a.bin"), "first attachment");
            File.WriteAllText(Path.Combine(dir, "b.bin"), "second one");
            using (var peer = new SmtpPeer())
            using (var mailer = new Filemailer { MailServer = "127.0.0.1", MailPort = peer.Port, Timeout = 5,
                From = "me@x.test", SendTo = "a@x.test", Subject = "Files", OtherHeaders = "X-Test: two" })
            {
                mailer.MessageText = "see the files\r\n";
                mailer.AddAttachment(Path.Combine(dir, "a.bin"));
                // Raising the count to two keeps the first attachment and opens slot 1, which is
                // then filled by index. The next assertion shows that slot 0 still holds the path
                // added first.
                mailer.AttachmentCount = 2;
                mailer.Attachments[1] = Path.Combine(dir, "b.bin");
                Assert.Equal(Path.Combine(dir, "a.bin"), mailer.Attachments[0]);
                mailer.Send();
                Assert.Equal("QUIT", peer.Commands.Last());
                var (headers, body) = SmtpPeer.Split(peer.Messages.Single());
                Assert.Equal("two", headers["X-Test"]);
                Assert.StartsWith("multipart/mixed", headers["Content-Type"]);
                // Splitting the Content-Type value on double quotes gives the text before the
                // boundary, the boundary itself and what follows, so element 1 is the boundary.
                string boundary = headers["Content-Type"].Split('"')[1];
                string[] parts = body.Split(new[] { "--" + boundary }, StringSplitOptions.None);
                // The five pieces are the preamble before the first delimiter, the text part, the
                // two file parts, and the tail after the closing delimiter, which starts with
                // "--".
                Assert.Equal(5, parts.Length);
                Assert.Contains("text/plain", parts[1]);
                Assert.Contains("see the files", parts[1]);
                Assert.Contains("filename=\"a.bin\"", parts[2]);
                Assert.Contains(Convert.ToBase64String(Encoding.ASCII.GetBytes("first attachment")), parts[2]);
                Assert.Contains("filename=\"b.bin\"", parts[3]);
                Assert.StartsWith("--", parts[4]);
            }
            Directory.Delete(dir, true);
        }

        [Fact]
        public void SendsPlainTextWithoutAttachments()
        {
            using (var peer = new SmtpPeer())
            using (var mailer = new Filemailer { MailServer = "127.0.0.1", MailPort = peer.Port, Timeout = 5,
                From = "me@x.test", SendTo = "a@x.test", OtherHeaders = "X-Test: three" })
            {
                mailer.MessageText = "plain\r\n";
                mailer.Send();
                var (headers, body) = SmtpPeer.Split(peer.Messages.Single());
                Assert.Equal("three", headers["X-Test"]);
                Assert.StartsWith("plain\r\n", body);
            }
        }

        [Fact]
        public void AMissingAttachmentFailsTheSend()
        {
            using (var peer = new SmtpPeer())
            using (var mailer = new Filemailer { MailServer = "127.0.0.1", MailPort = peer.Port, Timeout = 5,
                From = "me@x.test", SendTo = "a@x.test" })
            {
                mailer.AddAttachment(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()));
                // Send throws with code 4 and the peer holds no message, so the absent file stops
                // the send before any data is delivered.
                Assert.Equal(4, Assert.Throws<IPWorksException>(() => mailer.Send()).Code);
                Assert.Empty(peer.Messages);
            }
        }
    }
}
