/*
 * Tests the Soap component against an HttpPeer that answers with one canned HTTP/1.0 reply. Reply
 * wraps a body fragment in a SOAP envelope, and NewSoap prepares an Add call on urn:calc with a=2
 * and b=3. The tests check the request text the peer received, the parsed result and parameters,
 * XPath navigation over the reply, and how faults surface.
 */
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class SoapTests : ComponentTest
    {
        /// <summary>
        /// The start tag is left open so both Reply and the request check can add attributes before
        /// its "&gt;".
        /// </summary>
        private const string Open = "<SOAP-ENV:Envelope xmlns:SOAP-ENV=\"http://schemas.xmlsoap.org/soap/envelope/\"";
        /// <summary>
        /// A Client fault with a string and an actor, checked field by field in ReportsAFault.
        /// </summary>
        private const string Fault = "<SOAP-ENV:Fault><faultcode>SOAP-ENV:Client</faultcode><faultstring>bad input</faultstring><faultactor>urn:calc</faultactor></SOAP-ENV:Fault>";

        private static string Reply(string status, string body)
        {
            // Builds "HTTP/1.0 <status>" with a text/xml body that puts body inside SOAP-ENV:Body.
            return "HTTP/1.0 " + status + "\r\nContent-Type: text/xml\r\n\r\n" + Open + "><SOAP-ENV:Body>" + body + "</SOAP-ENV:Body></SOAP-ENV:Envelope>";
        }

        private static Soap NewSoap(HttpPeer peer)
        {
            var soap = new Soap { Timeout = 5 };
            soap.URL = peer.Url + "/calc";
            soap.Method = "Add";
            soap.MethodURI = "urn:calc";
            soap.AddParam("a", "2");
            soap.AddParam("b", "3");
            return soap;
        }

        [Fact]
        public void CallsAMethodAndReadsTheResult()
        {
            using (var peer = new HttpPeer(Reply("200 OK", "<m:AddResponse xmlns:m=\"urn:calc\"><sum>5</sum><note>ok</note></m:AddResponse>")))
            {
                Soap soap = NewSoap(peer);
                // Raising NamespaceCount to 2 adds a slot, and filling index 2 with xsi puts an
                // xmlns:xsi attribute on the envelope.
                soap.NamespaceCount = 2;
                soap.Prefixes[2] = "xsi";
                soap.Namespaces[2] = "http://www.w3.org/2001/XMLSchema-instance";
                soap.SendRequest();
                string request = peer.Request(0);
                Assert.StartsWith("POST /calc HTTP/1.0\r\n", request);
                // SOAPAction joins MethodURI and Method with "#".
                Assert.Contains("\r\nSOAPAction: urn:calc#Add\r\n", request);
                Assert.Contains("\r\nContent-Type: text/xml\r\n", request);
                Assert.EndsWith("\r\n\r\n" + Open + " SOAP-ENV:encodingStyle=\"http://schemas.xmlsoap.org/soap/encoding/\""
                    + " xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\"><SOAP-ENV:Body>"
                    + "<m:Add xmlns:m=\"urn:calc\"><a>2</a><b>3</b></m:Add></SOAP-ENV:Body></SOAP-ENV:Envelope>", request);
                // The first child of the response element becomes ReturnValue and the rest are
                // listed as parameters, so only "note" remains, at index 1.
                Assert.Equal("5", soap.ReturnValue);
                Assert.Equal(1, soap.ParamCount);
                Assert.Equal("note", soap.ParamName[1]);
                Assert.Equal("ok", soap.ParamValue[1]);
            }
        }

        [Fact]
        public void BuildsSendsAndEvaluatesInStepsAndWalksTheReply()
        {
            using (var peer = new HttpPeer(Reply("200 OK", "<m:AddResponse xmlns:m=\"urn:calc\" m:unit=\"kg\"><sum>7</sum></m:AddResponse>")))
            {
                Soap soap = NewSoap(peer);
                // BuildPacket only fills SOAPPacket; the edit below changes b to 5 before
                // SendPacket sends the edited text.
                soap.BuildPacket();
                Assert.Contains("<a>2</a><b>3</b>", soap.SOAPPacket);
                soap.SOAPPacket = soap.SOAPPacket.Replace("<b>3</b>", "<b>5</b>");
                soap.SendPacket();
                Assert.Contains("<a>2</a><b>5</b>", peer.Request(0));
                // EvalPacket parses the reply that SendPacket received.
                soap.EvalPacket();
                Assert.Equal("7", soap.ReturnValue);
                // Path steps name elements without prefixes, while XElement reports the prefixed
                // name.
                soap.XPath = "/Envelope/Body/AddResponse";
                Assert.Equal("m:AddResponse", soap.XElement);
                Assert.Equal("urn:calc", soap.XNamespace);
                Assert.Equal(1, soap.XChildren);
                Assert.Equal(1, soap.XAttrCount);
                Assert.Equal("unit=kg", soap.XAttrName[1] + "=" + soap.XAttrValue[1]);
                // "[1]" picks the first child of Body without naming it.
                soap.XPath = "/Envelope/Body/[1]/sum";
                Assert.Equal("7", soap.XText);
                Assert.Equal("m:AddResponse", soap.XParent);
            }
        }

        [Theory]
        [InlineData("200 OK")]
        [InlineData("500 Internal Server Error")]
        public void ReportsAFault(string status)
        {
            using (var peer = new HttpPeer(Reply(status, Fault)))
            {
                Soap soap = NewSoap(peer);
                var e = Assert.Throws<IPWorksException>(() => soap.SendRequest());
                // With 200 OK the fault comes straight from SendRequest; with a 500 status
                // SendRequest first fails with 151, and EvalPacket then parses the fault from the
                // received reply.
                if (status != "200 OK")
                {
                    Assert.Equal(151, e.Code);
                    e = Assert.Throws<IPWorksException>(() => soap.EvalPacket());
                }
                // Both paths end with code 11173 and the three fault fields filled.
                Assert.Equal(11173, e.Code);
                Assert.Equal("SOAP-ENV:Client", soap.FaultCode);
                Assert.Equal("bad input", soap.FaultString);
                Assert.Equal("urn:calc", soap.FaultActor);
            }
        }
    }
}
