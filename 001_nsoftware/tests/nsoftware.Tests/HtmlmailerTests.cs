/*
 * Checks that Htmlmailer turns an HTML body into a multipart/related message. The HTML travels
 * with a derived plain-text alternative inside multipart/alternative. Each local image referenced
 * by the markup is attached with a Content-ID, and that ID replaces its src. The second test shows
 * that setting MessageHTML alone derives MessageText and finds the images, with no peer and no
 * Send.
 */
using System;
using System.IO;
using System.Linq;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class HtmlmailerTests : ComponentTest
    {
        [Fact]
        public void SendsHtmlWithTextAlternativeAndInlineImage()
        {
            string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            string image = Path.Combine(dir, "logo.png");
            File.WriteAllBytes(image, new byte[] { 0x89, 0x50, 0x4e, 0x47, 1, 2, 3 });
            using (var peer = new SmtpPeer())
            using (var mailer = new Htmlmailer { MailServer = "127.0.0.1", MailPort = peer.Port, Timeout = 5,
                From = "me@x.test", SendTo = "a@x.test", Subject = "Html", OtherHeaders = "X-Test: four", ParseHTML = true })
            {
                // Setting MessageHTML with ParseHTML on fills Images and ImageIds right away,
                // before any send.
                mailer.MessageHTML = "<html><body><p>Hello <b>World</b></p><h2>Title</h2><img src=\"" + image + "\"/></body></html>";
                Assert.Equal(1, mailer.ImageCount);
                Assert.Equal(image, mailer.Images[0]);
                string cid = mailer.ImageIds[0];
                mailer.Send();
                var (headers, body) = SmtpPeer.Split(peer.Messages.Single());
                Assert.Equal("four", headers["X-Test"]);
                Assert.StartsWith("multipart/related", headers["Content-Type"]);
                Assert.Contains("multipart/alternative", body);
                Assert.Contains("text/plain", body);
                // Inline tags such as <b> are dropped, while the ends of the paragraph and the
                // heading become line breaks.
                Assert.Contains("Hello World\r\nTitle", body);
                Assert.Contains("text/html", body);
                // The HTML part is quoted-printable. Removing soft line breaks and turning =3d
                // back into = restores the rewritten tag, where the self-closing /> now ends as >.
                Assert.Contains("<img src=\"cid:" + cid + "\">", body.Replace("=\r\n", "").Replace("=3d", "="));
                Assert.Contains("Content-ID: <" + cid + ">", body);
                Assert.Contains(Convert.ToBase64String(File.ReadAllBytes(image)), body);
            }
            Directory.Delete(dir, true);
        }

        [Fact]
        public void FreshMailerDerivesTextAndFindsImages()
        {
            using (var mailer = new Htmlmailer())
            {
                mailer.MessageHTML = "<p>Hello <b>World</b></p><img src=\"logo.png\"/>";
                Assert.Equal("Hello World", mailer.MessageText.Trim());
                Assert.Equal(1, mailer.ImageCount);
            }
        }
    }
}
