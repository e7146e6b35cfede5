/*
 * Feeds XML to the parser as text and from a file and checks the event order, XPath navigation of
 * the built tree, namespace reporting and error handling. Each Input is followed by Flush, and
 * XPath is set only after parsing has finished.
 */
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
            var xmlp = new Xmlp { BuildDOM = true, Validate = true };
            var events = new List<string>();
            xmlp.OnStartElement += (s, e) => events.Add("<" + e.Element);
            xmlp.OnEndElement += (s, e) => events.Add("/" + e.Element);
            xmlp.OnCharacters += (s, e) => events.Add(e.Text);
            xmlp.OnError += (s, e) => events.Add("error " + e.ErrorCode);
            xmlp.Input("<a x=\"1\"><b>hi</b><b>yo</b></a>");
            xmlp.Flush();
            Assert.Equal(new[] { "<a", "<b", "hi", "/b", "<b", "yo", "/b", "/a" }, events);
            // XPath selects the node that XChildren, Attr, XElement and XText read; b[2] is the
            // second b, counted from 1.
            xmlp.XPath = "/a";
            Assert.Equal(2, xmlp.XChildren);
            Assert.Equal("1", xmlp.Attr("x"));
            xmlp.XPath = "/a/b[2]";
            Assert.Equal("b", xmlp.XElement);
            Assert.Equal("yo", xmlp.XText);
        }

        [Fact]
        public void ParsesAFileWithNamespaces()
        {
            string file = Path.GetTempFileName();
            File.WriteAllText(file, "<p:root xmlns:p=\"urn:p\"><p:item>text</p:item></p:root>");
            var xmlp = new Xmlp { BuildDOM = true, Validate = true };
            string prefix = null;
            // Reports each prefix declaration, here p bound to urn:p.
            xmlp.OnStartPrefixMapping += (s, e) => prefix = e.Prefix + "=" + e.URI;
            xmlp.ParseFile(file);
            Assert.Equal("p=urn:p", prefix);
            xmlp.XPath = "/p:root/p:item";
            // XElement keeps the prefix, while XPrefix and XNamespace give its parts.
            Assert.Equal("p:item", xmlp.XElement);
            Assert.Equal("p", xmlp.XPrefix);
            Assert.Equal("urn:p", xmlp.XNamespace);
        }

        [Fact]
        public void AcceptsSpaceBeforeTheCloseOfAnEndTag()
        {
            var xmlp = new Xmlp();
            var seen = new List<string>();
            xmlp.OnEndElement += (s, e) => seen.Add("/" + e.Element);
            xmlp.Input("<a><b>x</b ></a>");
            xmlp.Flush();
            Assert.Equal(new[] { "/b", "/a" }, seen);
        }

        [Fact]
        public void MalformedXmlIsReported()
        {
            var xmlp = new Xmlp { Validate = true };
            int reported = 0;
            xmlp.OnError += (s, e) => reported = e.ErrorCode;
            // A mismatched end tag throws 10201 under validation.
            Assert.Equal(10201, Assert.Throws<IPWorksException>(() => { xmlp.Input("<a><b></a>"); xmlp.Flush(); }).Code);
            xmlp.Reset();
            xmlp.Input("<q:a/>");
            xmlp.Flush();
            // The handler survives Reset, and an undeclared prefix is reported through OnError as
            // 202 instead of throwing.
            Assert.Equal(202, reported);
        }

        [Fact]
        public void FreshParserBuildsTheTreeAndValidates()
        {
            var xmlp = new Xmlp();
            xmlp.Input("<a><b>hi</b></a>");
            xmlp.Flush();
            xmlp.XPath = "/a/b";
            // A parser with default settings still builds the tree and, after Reset, throws on
            // mismatched tags.
            Assert.Equal("hi", xmlp.XText);
            xmlp.Reset();
            Assert.Equal(10201, Assert.Throws<IPWorksException>(() => { xmlp.Input("<a><b></a>"); xmlp.Flush(); }).Code);
        }

        [Fact]
        public void NamespaceListHoldsOnlyTheDocumentsDeclarations()
        {
            var xmlp = new Xmlp();
            var seen = new List<string>();
            // Prefixes and Namespaces are indexed from 1 and are read while the element's start
            // event runs.
            xmlp.OnStartElement += (s, e) => seen.Add(e.Element + xmlp.NamespaceCount
                + (xmlp.NamespaceCount > 0 ? " " + xmlp.Prefixes[1] + "=" + xmlp.Namespaces[1] : ""));
            xmlp.OnError += (s, e) => seen.Add("error " + e.ErrorCode);
            xmlp.Input("<a xml:lang=\"en\"><b xmlns:p=\"urn:x\"/></a>");
            xmlp.Flush();
            // The xml:lang attribute adds nothing to the list, and b sees only its own p
            // declaration.
            Assert.Equal(new[] { "a0", "b1 p=urn:x" }, seen);
        }
    }
}
