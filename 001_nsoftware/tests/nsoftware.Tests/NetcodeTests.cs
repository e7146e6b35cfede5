using System.IO;
using System.Text;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class NetcodeTests : ComponentTest
    {
        [Theory]
        [InlineData(NetcodeFormats.fmtBASE64, "SGVsbG8sIHdvcmxkIQ==")]
        [InlineData(NetcodeFormats.fmtQP, "Hello, world!")]
        [InlineData(NetcodeFormats.fmtURL, "Hello%2C%20world%21")]
        [InlineData(NetcodeFormats.fmtUUEncode, null)]
        [InlineData(NetcodeFormats.fmtJIS, null)]
        public void EncodesAndDecodesStrings(NetcodeFormats format, string expected)
        {
            var codec = new Netcode { Format = format };
            codec.DecodedData = "Hello, world!";
            codec.EncodeToString();
            if (expected != null) Assert.Equal(expected, codec.EncodedData.TrimEnd('\r', '\n'));
            string encoded = codec.EncodedData;
            var back = new Netcode { Format = format, EncodedData = encoded };
            back.DecodeToString();
            Assert.Equal("Hello, world!", back.DecodedData);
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
            codec.OnProgress += (s, e) => progress = e.PercentDone;
            codec.EncodeToFile();
            Assert.Equal("bGluZSBvbmUNCmxpbmUgdHdvDQo=", File.ReadAllText(encoded).Trim());
            Assert.Equal(100, progress);
            var back = new Netcode { Format = NetcodeFormats.fmtBASE64, EncodedData = encoded, DecodedData = decoded, Overwrite = true };
            back.DecodeToFile();
            Assert.Equal("line one\r\nline two\r\n", File.ReadAllText(decoded));
            back.EncodedData = Path.Combine(dir, "missing");
            Assert.Equal(4, Assert.Throws<IPWorksException>(() => back.DecodeToFile()).Code);
        }
    }
}
