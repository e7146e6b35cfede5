using System.Collections.Generic;
using System.IO;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class XmlpTests : ComponentTest
    {
        [Fact]
        public void ParsesTextAndWalksTheDocument()
        {
            var xmlp = new Xmlp { BuildDOM = true };
            var events = new List<string>();
            xmlp.OnStartElement += (s, e) => events.Add("<" + e.Element);
            xmlp.OnEndElement += (s, e) => events.Add("/" + e.Element);
            xmlp.OnCharacters += (s, e) => events.Add(e.Text);
            xmlp.Input("<a x=\"1\"><b>hi</b><b>yo</b></a>");
            xmlp.Flush();
            Assert.Equal(new[] { "<a", "<b", "hi", "/b", "<b", "yo", "/b", "/a" }, events);
            xmlp.XPath = "/a/b[2]";
            Assert.Equal("b", xmlp.XElement);
            Assert.Equal("yo", xmlp.XText);
        }
    }
}
