/*
 * Runs the whois client against a scripted TCP peer on loopback port 43. It checks that the client
 * follows a referral in the first reply, and that a reply without one, or no server at all, throws
 * 125. The peer thread serves one connection per scripted reply. It records each query line into a
 * list the test reads after joining the thread.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class WhoisTests : ComponentTest
    {
        // A whois peer on 127.0.0.1:43 (the component's fixed port) that answers each connection
        // with the next reply and records the line it was sent.
        private static Thread Peer(TcpListener listener, string[] replies, List<string> asked)
        {
            var t = new Thread(() =>
            {
                foreach (string reply in replies)
                {
                    using (var client = listener.AcceptTcpClient())
                    {
                        var stream = client.GetStream();
                        // Reads only the first line of the query; then the reply is written, and
                        // disposing the client closes the connection, which ends the response.
                        asked.Add(new StreamReader(stream).ReadLine());
                        var bytes = System.Text.Encoding.ASCII.GetBytes(reply);
                        stream.Write(bytes, 0, bytes.Length);
                    }
                }
            }) { IsBackground = true };
            t.Start();
            return t;
        }

        private static Whois NewWhois()
        {
            var whois = new Whois();
            whois.DefaultServer = "127.0.0.1";
            whois.Timeout = 5;
            return whois;
        }

        [Fact]
        public void FollowsTheReferralAndReturnsTheDomainInfo()
        {
            var listener = new TcpListener(IPAddress.Loopback, 43);
            listener.Start();
            try
            {
                var asked = new List<string>();
                var peer = Peer(listener, new[] {
                    "   Domain Name: EXAMPLE.COM\r\n   Whois Server: 127.0.0.1\r\n",
                    "Domain Name: example.com\r\nRegistrant: Example Org\r\n" }, asked);
                var whois = NewWhois();
                whois.Query("example.com");
                Assert.True(peer.Join(5000));
                // The first query carries a "domain" prefix, and the referred query is the bare
                // name.
                Assert.Equal(new[] { "domain example.com", "example.com" }, asked);
                // Server holds the last server asked.
                Assert.Equal("127.0.0.1", whois.Server);
                Assert.Contains("Registrant: Example Org\r\n", whois.DomainInfo);
            }
            finally { listener.Stop(); }
        }

        [Fact]
        public void FailedQueriesThrow()
        {
            var listener = new TcpListener(IPAddress.Loopback, 43);
            listener.Start();
            try
            {
                // No referral in the reply: error 125.
                var peer = Peer(listener, new[] { "No match for domain.\r\n" }, new List<string>());
                var whois = NewWhois();
                var ex = Assert.Throws<IPWorksException>(() => whois.Query("nothing.test"));
                Assert.Equal(125, ex.Code);
                // Joining confirms the peer served its only connection.
                Assert.True(peer.Join(5000));
            }
            finally { listener.Stop(); }
            // No server on the port: the query fails.
            Assert.Equal(125, Assert.Throws<IPWorksException>(() => NewWhois().Query("example.com")).Code);
        }
    }
}
