/*
 * Tests the Mx component against a scripted DNS responder on a loopback UDP socket bound to an
 * OS-chosen port. NewMx points a component at that socket. Peer runs on a background thread, reads
 * one query, records the queried name and, unless its records are null, sends back MX answers. The
 * tests then check the OnResponse events, MailServer and Status, or the error thrown when no reply
 * comes.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class MxTests : ComponentTest
    {
        // A one-shot DNS peer on 127.0.0.1: answers the MX query with the given records
        // (preference, host), or stays silent when records is null.
        private static Thread Peer(UdpClient udp, int[] prefs, string[] hosts, List<string> asked)
        {
            // The reply reuses the query bytes, so its ID and question section already match what
            // the client sent.
            var t = new Thread(() =>
            {
                var from = new IPEndPoint(IPAddress.Any, 0);
                byte[] q = udp.Receive(ref from);
                lock (asked) asked.Add(ReadName(q, 12));
                if (prefs == null) return;
                var r = new List<byte>(q);
                // Per the DNS header layout, 0x8180 marks a response with recursion bits set and
                // no error code; bytes 6 and 7 are the answer count, so up to 255 records fit.
                r[2] = 0x81; r[3] = 0x80;
                r[6] = 0; r[7] = (byte)prefs.Length;
                for (int i = 0; i < prefs.Length; i++)
                {
                    var name = new List<byte>();
                    foreach (string label in hosts[i].Split('.')) { name.Add((byte)label.Length); name.AddRange(System.Text.Encoding.ASCII.GetBytes(label)); }
                    name.Add(0);
                    // Each answer points back at the question name (0xC0 12) and has type 15 (MX),
                    // class 1 and TTL 0x0E10 = 3600 seconds. Its data length is the host name plus
                    // the two preference bytes, and the preference's high byte is always 0.
                    r.AddRange(new byte[] { 0xC0, 12, 0, 15, 0, 1, 0, 0, 0x0E, 0x10, 0, (byte)(name.Count + 2), 0, (byte)prefs[i] });
                    r.AddRange(name);
                }
                udp.Send(r.ToArray(), r.Count, from);
            }) { IsBackground = true };
            t.Start();
            return t;
        }

        private static string ReadName(byte[] p, int o)
        {
            var parts = new List<string>();
            // Walks length-prefixed labels from offset o until the zero byte, so 7example3com0
            // gives example.com; offset 12 skips the fixed DNS header, and compression pointers
            // are not followed.
            while (p[o] != 0) { parts.Add(System.Text.Encoding.ASCII.GetString(p, o + 1, p[o])); o += p[o] + 1; }
            return string.Join(".", parts);
        }

        private static Mx NewMx(UdpClient udp)
        {
            var mx = new Mx();
            mx.LocalHost = "127.0.0.1";
            mx.DNSServer = "127.0.0.1";
            // The component sends its query to the port the test socket was bound to.
            mx.DNSPort = ((IPEndPoint)udp.Client.LocalEndPoint).Port;
            mx.Timeout = 3;
            return mx;
        }

        [Fact]
        public void FindsTheMailServersOfAnAddress()
        {
            using (var udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
            {
                var asked = new List<string>();
                var mx = NewMx(udp);
                var responses = new List<MxResponseEventArgs>();
                mx.OnResponse += (s, e) => responses.Add(e);
                // Records are given out of preference order, with 20 first, to show that events
                // follow the reply's order.
                var peer = Peer(udp, new[] { 20, 10 }, new[] { "mx2.example.com", "mx1.example.com" }, asked);
                mx.Resolve("user@example.com");
                Assert.True(peer.Join(5000));
                // Only the domain after the @ is queried.
                Assert.Equal(new[] { "example.com" }, asked);
                Assert.Equal(2, responses.Count);
                Assert.Equal("mx2.example.com", responses[0].MailServer);
                Assert.Equal(20, responses[0].Precedence);
                Assert.Equal(3600, responses[1].TimeToLive);
                Assert.Equal("example.com", responses[1].Domain);
                // MailServer is the server of the lowest preference.
                Assert.Equal("mx1.example.com", mx.MailServer);
                Assert.Equal("Ok", mx.Status);
            }
        }

        [Fact]
        public void ReplyWithoutAnswerNamesTheDomain()
        {
            using (var udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
            {
                var mx = NewMx(udp);
                MxResponseEventArgs response = null;
                mx.OnResponse += (s, e) => response = e;
                // Empty arrays send a reply with zero answers, unlike null, which sends nothing.
                Peer(udp, new int[0], new string[0], new List<string>());
                mx.Resolve("example.org");
                // No Join here: the event has already fired when Resolve returns, with status 100
                // and MailServer left empty.
                Assert.Equal("example.org", response.Domain);
                Assert.Equal(100, response.StatusCode);
                Assert.Equal("", mx.MailServer);
            }
        }

        [Fact]
        public void NoReplyTimesOut()
        {
            using (var udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
            {
                var mx = NewMx(udp);
                // The peer receives the query but never replies, so after one second Resolve
                // throws code 301.
                mx.Timeout = 1;
                Peer(udp, null, null, new List<string>());
                var ex = Assert.Throws<IPWorksException>(() => mx.Resolve("example.net"));
                Assert.Equal(301, ex.Code);
            }
        }
    }
}
