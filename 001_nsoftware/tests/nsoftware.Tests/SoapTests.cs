using System.Collections.Generic;
using System.IO;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class SoapTests : ComponentTest
    {
        private const string Envelope = "<SOAP-ENV:Envelope xmlns:SOAP-ENV=\"http://schemas.xmlsoap.org/soap/envelope/\"><SOAP-ENV:Body>{0}</SOAP-ENV:Body></SOAP-ENV:Envelope>";

        private static string Reply(string status, string body)
        {
            return "HTTP/1.0 " + status + "\r\nContent-Type: text/xml\r\n\r\n" + string.Format(Envelope, body);
        }

        [Fact]
        public void CallsAMethodAndReadsTheResult()
        {
            using (var peer = new HttpPeer(Reply("200 OK", "<m:AddResponse xmlns:m=\"urn:calc\"><sum>5</sum><note>ok</note></m:AddResponse>")))
            {
                var soap = new Soap { Timeout = 5 };
                soap.URL = peer.Url + "/calc";
                soap.Method = "Add";
                soap.MethodURI = "urn:calc";
                soap.AddParam("a", "2");
                soap.AddParam("b", "3");
                soap.NamespaceCount = 2;
                soap.Prefixes[2] = "xsi";
                soap.Namespaces[2] = "http://www.w3.org/2001/XMLSchema-instance";
                try { soap.SendRequest(); } catch (System.Exception) {
                  var log = new List<string>();
                  foreach (var x in new[]{"/Envelope","/Envelope/Body","/Envelope/Body/[1]","/Envelope/Body/AddResponse", "/Envelope/Body/[1]/[1]"}) {
                    try { soap.XPath = x; log.Add(x+" -> "+soap.XElement+" children "+soap.XChildren); } catch (System.Exception e) { log.Add(x+" !! "+e.Message); }
                  }
                  File.WriteAllLines("/tmp/w8dbg.txt", log);
                }
                string request = peer.Request(0);
                File.WriteAllText("/tmp/w8soap.txt", request);
                Assert.Equal("5", soap.ReturnValue);
                Assert.Equal(1, soap.ParamCount);
                Assert.Equal("note", soap.ParamName[1]);
                Assert.Equal("ok", soap.ParamValue[1]);
            }
        }
    }
}
