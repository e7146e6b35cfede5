/*
 * Round-trips the Mime component. A two-part message is encoded to a string, decoded back by a
 * second instance, then decoded again from a file. A lone text part with no type must decode back
 * as text, and three malformed messages must fail with the given error codes.
 */
using System.IO;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class MimeTests : ComponentTest
    {
        static string TempDir()
        {
            // A fresh random folder per test lets the attached file keep its exact name, which is
            // checked after decoding.
            string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            return dir;
        }

        [Fact]
        public void BuildsAMultipartMessageAndReadsItBack()
        {
            // A name this long folds the Content-Disposition line right after its filename.
            string name = "quarterly-report-for-the-northern-region-2026-final-notes.txt";
            string dir = TempDir(), attached = Path.Combine(dir, name), saved = Path.Combine(dir, "message.eml");
            File.WriteAllText(attached, "attached text");
            var mime = new Mime { PartCount = 2 };
            mime.PartDecodedString[0] = "Hello there";
            mime.PartContentType[0] = "text/plain";
            // Part 1 has no content type set, yet decoding below reports text/plain and the file's
            // name.
            mime.PartDecodedFile[1] = attached;
            mime.EncodeToString();
            Assert.Contains("multipart/", mime.MessageHeaders);
            Assert.Contains("text/plain", mime.Message);

            // Headers and body are handed over separately, just as EncodeToString left them.
            var back = new Mime { MessageHeaders = mime.MessageHeaders, Message = mime.Message };
            back.DecodeFromString();
            Assert.Equal(2, back.PartCount);
            Assert.Equal("Hello there", back.PartDecodedString[0]);
            Assert.Equal("attached text", back.PartDecodedString[1]);
            Assert.Equal(name, back.PartFilename[1]);
            Assert.Equal("text/plain", back.PartContentType[1]);

            // The saved file gets one Content-Type header rebuilt from ContentType and Boundary, a
            // blank line, then the body.
            File.WriteAllText(saved, "Content-Type: " + mime.ContentType + "; boundary=\"" + mime.Boundary + "\"\r\n\r\n" + mime.Message);
            // For DecodeFromFile, Message holds the path of the file.
            var fromFile = new Mime { Message = saved };
            fromFile.DecodeFromFile();
            Assert.Equal(2, fromFile.PartCount);
            Assert.Equal("attached text", fromFile.PartDecodedString[1]);
        }

        [Fact]
        public void TextPartWithNoContentTypeIsReadBackAsText()
        {
            var mime = new Mime { PartCount = 1 };
            mime.PartDecodedString[0] = "Hello there";
            mime.EncodeToString();
            var back = new Mime { MessageHeaders = mime.MessageHeaders, Message = mime.Message };
            back.DecodeFromString();
            Assert.Equal("Hello there", back.PartDecodedString[0]);
        }

        [Theory]
        [InlineData("Content-Type: multipart/mixed; boundary=\"abc\r\n", "--abc\r\n\r\nx\r\n--abc--\r\n", 289)]
        [InlineData("MIME-Version: 2.0\r\nContent-Type: multipart/mixed; boundary=abc\r\n", "--abc\r\n\r\nx\r\n--abc--\r\n", 281)]
        [InlineData("Content-Type: multipart/mixed; boundary=abc\r\n", "--abc\r\n\r\nno closing line\r\n", 282)]
        public void MalformedMessagesAreErrors(string headers, string body, int code)
        {
            var mime = new Mime { MessageHeaders = headers, Message = body };
            // Each case breaks one thing: an unclosed quote on the boundary, a MIME-Version of
            // 2.0, or a missing closing boundary line.
            Assert.Equal(code, Assert.Throws<IPWorksException>(() => mime.DecodeFromString()).Code);
        }
    }
}
