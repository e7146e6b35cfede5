/*
 * Round-trips text and files through the Netcode encoder and decoder. Each string case encodes
 * DecodedData into EncodedData and checks it against a known form where one is given. It then
 * decodes that output with a fresh instance and expects the original text back. The uuencode case
 * cuts off the closing lines and requires the decode to finish anyway. The file case treats both
 * data properties as paths, watches progress and checks the error for a missing input file.
 */
using System.IO;
using System.Text;
using System.Threading.Tasks;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class NetcodeTests : ComponentTest
    {
        /// <summary>
        /// A null expected value skips the exact-output check, so the uuencode row tests only the
        /// round trip.
        /// </summary>
        [Theory]
        [InlineData(NetcodeFormats.fmtBASE64, "Hello, world!", "SGVsbG8sIHdvcmxkIQ==")]
        [InlineData(NetcodeFormats.fmtQP, "1 + 1 = 2", "1 + 1 =3D 2")]
        [InlineData(NetcodeFormats.fmtURL, "Hello, world!", "Hello%2C%20world%21")]
        [InlineData(NetcodeFormats.fmtUUEncode, "Hello, world!", null)]
        // The ISO-2022-JP form of the text: ESC $ B, the JIS X 0208 codes, ESC ( B.
        [InlineData(NetcodeFormats.fmtJIS, "日本語", "\u001b$BF|K\\8l\u001b(B")]
        public void EncodesAndDecodesStrings(NetcodeFormats format, string text, string expected)
        {
            var codec = new Netcode { Format = format };
            codec.DecodedData = text;
            codec.EncodeToString();
            // Quoted-printable hex digits may come in either case.
            if (expected != null) Assert.Equal(expected, codec.EncodedData.TrimEnd('\r', '\n'), ignoreCase: format == NetcodeFormats.fmtQP);
            string encoded = codec.EncodedData;
            // A new instance decodes, so nothing left over from the encode can help the result.
            var back = new Netcode { Format = format, EncodedData = encoded };
            back.DecodeToString();
            Assert.Equal(text, back.DecodedData);
        }

        [Fact]
        public void DecodesUuDataThatEndsWithoutTheZeroLengthLine()
        {
            // One full 45-byte line, then the input ends with no "`" line.
            string text = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRS";
            var codec = new Netcode { Format = NetcodeFormats.fmtUUEncode, DecodedData = text };
            codec.EncodeToString();
            // Cutting at the last "`\r\nend" keeps the single 45-byte data line and drops the
            // zero-length line and the end marker after it.
            var back = new Netcode { Format = NetcodeFormats.fmtUUEncode, EncodedData = codec.EncodedData.Substring(0, codec.EncodedData.LastIndexOf("`\r\nend")) };
            // Running the decode on a task with a 10-second wait turns a hang into a failed
            // assertion instead of a stalled test run.
            Assert.True(Task.Run(() => back.DecodeToString()).Wait(10000));
            Assert.Equal(text, back.DecodedData);
        }

        [Fact]
        public void EncodesAndDecodesFiles()
        {
            string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            string plain = Path.Combine(dir, "in.txt"), encoded = Path.Combine(dir, "in.b64"), decoded = Path.Combine(dir, "out.txt");
            File.WriteAllText(plain, "line one\r\nline two\r\n");
            var codec = new Netcode { Format = NetcodeFormats.fmtBASE64, DecodedData = plain, EncodedData = encoded };
            int progress = -1;
            // Progress starts at -1, so the test fails if OnProgress never fires or never reports
            // 100.
            codec.OnProgress += (s, e) => progress = e.PercentDone;
            codec.EncodeToFile();
            Assert.Equal("bGluZSBvbmUNCmxpbmUgdHdvDQo=", File.ReadAllText(encoded).Trim());
            Assert.Equal(100, progress);
            var back = new Netcode { Format = NetcodeFormats.fmtBASE64, EncodedData = encoded, DecodedData = decoded, Overwrite = true };
            back.DecodeToFile();
            Assert.Equal("line one\r\nline two\r\n", File.ReadAllText(decoded));
            // The same instance is pointed at a file that does not exist; the decode must throw
            // with code 4.
            back.EncodedData = Path.Combine(dir, "missing");
            Assert.Equal(4, Assert.Throws<IPWorksException>(() => back.DecodeToFile()).Code);
        }
    }
}
