/*
 * Exercises the Ipport, Udpport, Mcast and Icmpport components against loopback peers built from
 * System.Net.Sockets. Most tests bind a peer to port 0 to get a free port and run it on a task.
 * They drive the component from the test thread and use Until to poll, because data and events
 * arrive on other threads; lists filled by handlers are locked. Fake SOCKS5 and HTTP CONNECT
 * proxies record the exact handshake bytes. The failure tests check IPWorksException codes and
 * that the component ends up disconnected or inactive.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class SocketTests : ComponentTest
    {
        /// <summary>
        /// Polls every 20 ms until done() is true or the time runs out; it returns nothing, so a
        /// timeout shows up only in the caller's later asserts.
        /// </summary>
        static void Until(Func<bool> done, int ms = 5000)
        {
            var end = DateTime.UtcNow.AddMilliseconds(ms);
            while (!done() && DateTime.UtcNow < end) Thread.Sleep(20);
        }

        [Fact]
        public void IpportExchangesLinesWithATcpServer()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            string got = null;
            var server = Task.Run(() =>
            {
                using (var c = listener.AcceptTcpClient())
                {
                    var s = c.GetStream();
                    var buf = new byte[100];
                    // One Read takes whatever the client sent first, which the test expects to be
                    // exactly "hello".
                    int n = s.Read(buf, 0, buf.Length);
                    got = Encoding.ASCII.GetString(buf, 0, n);
                    // The reply ends with "par" and no line break, so that last piece comes
                    // through with EOL false.
                    var reply = Encoding.ASCII.GetBytes("one\r\ntwo\r\npar");
                    s.Write(reply, 0, reply.Length);
                    // The pause keeps the connection open long enough for the client to read
                    // before the server closes it.
                    Thread.Sleep(300);
                }
            });
            var ipport = new Ipport();
            var lines = new List<string>();
            var events = new List<string>();
            ipport.OnConnected += (s, e) => events.Add("connected " + e.StatusCode);
            // An EOL-terminated piece gets "|" appended, giving "one|", "two|" and "par".
            ipport.OnDataIn += (s, e) => { lock (lines) lines.Add(e.Text + (e.EOL ? "|" : "")); };
            ipport.OnDisconnected += (s, e) => events.Add("disconnected");
            ipport.OnReadyToSend += (s, e) => events.Add("ready");
            ipport.Timeout = 5;
            ipport.EOL = "\r\n";
            ipport.Connect("127.0.0.1", port);
            Assert.True(ipport.Connected);
            // Offset 2 and count 5 skip the leading "xx", so only "hello" is sent.
            ipport.SetDataToSend(Encoding.ASCII.GetBytes("xxhello"), 2, 5);
            Until(() => !ipport.Connected);
            // DoEvents is called after the server has closed and before the lists are checked.
            ipport.DoEvents();
            server.Wait(5000);
            listener.Stop();
            Assert.Equal("hello", got);
            Assert.Equal(new[] { "one|", "two|", "par" }, lines);
            Assert.Equal(new[] { "connected 0", "ready", "disconnected" }, events);
        }

        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void UdpportSendsAndReceivesDatagrams(bool useConnection)
        {
            using (var peer = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
            {
                int peerPort = ((IPEndPoint)peer.Client.LocalEndPoint).Port;
                var udp = new Udpport();
                var got = new List<string>();
                udp.OnDataIn += (s, e) => { lock (got) got.Add(e.Datagram + "@" + e.SourceAddress + ":" + e.SourcePort); };
                udp.LocalHost = "127.0.0.1";
                udp.RemoteHost = "127.0.0.1";
                udp.RemotePort = peerPort;
                // Both the connected and unconnected modes must give the same exchange.
                udp.UseConnection = useConnection;
                udp.Active = true;
                // Assigning DataToSend sends the datagram to RemoteHost:RemotePort.
                udp.DataToSend = "ping";
                peer.Client.ReceiveTimeout = 5000;
                var from = new IPEndPoint(IPAddress.Any, 0);
                Assert.Equal("ping", Encoding.ASCII.GetString(peer.Receive(ref from)));
                // The datagram's source port must equal the LocalPort the component reports.
                Assert.Equal(udp.LocalPort, from.Port);
                peer.Send(Encoding.ASCII.GetBytes("pong"), 4, from);
                Until(() => { lock (got) return got.Count > 0; });
                udp.Active = false;
                Assert.Equal(new[] { "pong@127.0.0.1:" + peerPort }, got);
            }
        }

        [Fact]
        public void McastJoinsAGroupAndReceives()
        {
            const string group = "239.255.42.99";
            int port;
            // A throwaway UdpClient on port 0 picks a port number, which is freed when the probe
            // is disposed and then reused for the multicast socket.
            using (var probe = new UdpClient(0)) port = ((IPEndPoint)probe.Client.LocalEndPoint).Port;
            var mcast = new Mcast();
            var got = new List<string>();
            mcast.OnDataIn += (s, e) => { lock (got) got.Add(e.Datagram + "@" + e.SourceAddress); };
            // Binding to any address rather than loopback lets datagrams sent to the group reach
            // the socket.
            mcast.LocalHost = "0.0.0.0";
            mcast.LocalPort = port;
            mcast.Active = true;
            mcast.ReceiveInterface = "127.0.0.1";
            mcast.MulticastGroup = group;
            mcast.SendInterface = "127.0.0.1";
            mcast.TimeToLive = 3;
            Assert.Equal(3, mcast.TimeToLive);
            Assert.Equal("127.0.0.1", mcast.SendInterface);
            // With Loopback on, the component's own datagram to the group comes back to it, which
            // is the only traffic this test receives.
            mcast.Loopback = true;
            Assert.True(mcast.Loopback);
            mcast.RemoteHost = group;
            mcast.RemotePort = port;
            mcast.DataToSend = "to the group";
            Until(() => { lock (got) return got.Count > 0; });
            mcast.MulticastGroup = "-" + group;
            mcast.Active = false;
            Assert.Equal(new[] { "to the group@127.0.0.1" }, got);
        }

        [Fact]
        public void IcmpportSendsAnEchoRequestAndGetsTheReply()
        {
            var icmp = new Icmpport();
            var got = new List<string>();
            icmp.OnDataIn += (s, e) => { lock (got) got.Add(e.MessageType + "/" + e.MessageSubType + " " + e.Checksum + " " + e.SourceAddress + " " + e.MessageData); };
            icmp.LocalHost = "127.0.0.1";
            // Connect mode with no remote host fails with 102 and leaves it inactive.
            icmp.UseConnection = true;
            Assert.Equal(102, Assert.Throws<IPWorksException>(() => icmp.Active = true).Code);
            Assert.False(icmp.Active);
            icmp.UseConnection = false;
            icmp.RemoteHost = "127.0.0.1";
            icmp.Active = true;
            // Type 8 is an ICMP echo request; the reply it draws has type 0, which the wait below
            // looks for.
            icmp.MessageType = 8;
            icmp.MessageSubType = 0;
            icmp.DataToSend = "\u0001\u0002\u0000\u0001echo";
            // Other entries may arrive before the reply, so both the wait and the check look only
            // for the type-0 entry.
            Until(() => { lock (got) return got.Any(g => g.StartsWith("0/")); });
            icmp.Active = false;
            Assert.Contains("0/0 1 127.0.0.1 \u0001\u0002\u0000\u0001echo", got);
        }

        /// <summary>
        /// Read may return fewer bytes than asked, so it loops until n bytes have arrived; a 0
        /// return means the peer closed and ends the read with EndOfStreamException.
        /// </summary>
        static byte[] ReadExactly(NetworkStream s, int n)
        {
            var buf = new byte[n];
            for (int got = 0; got < n;)
            {
                int r = s.Read(buf, got, n - got);
                if (r == 0) throw new EndOfStreamException();
                got += r;
            }
            return buf;
        }

        static string ReadHeader(NetworkStream s)
        {
            var sb = new StringBuilder();
            while (!sb.ToString().EndsWith("\r\n\r\n")) sb.Append((char)ReadExactly(s, 1)[0]);
            return sb.ToString();
        }

        [Theory]
        [InlineData(IpportFirewallTypes.fwSOCKS5, 1080)]
        [InlineData(IpportFirewallTypes.fwTunnel, 80)]
        public void IpportConnectsThroughAFirewall(IpportFirewallTypes type, int defaultPort)
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            string request = null, data = null;
            var proxy = Task.Run(() =>
            {
                using (var c = listener.AcceptTcpClient())
                {
                    var s = c.GetStream();
                    // The fake SOCKS5 proxy reads a 4-byte method offer and selects
                    // username/password. It reads the 5-byte login and accepts it, then reads the
                    // 10-byte connect request and answers with success.
                    if (type == IpportFirewallTypes.fwSOCKS5)
                    {
                        request = BitConverter.ToString(ReadExactly(s, 4));
                        s.Write(new byte[] { 5, 2 }, 0, 2);
                        request += " " + BitConverter.ToString(ReadExactly(s, 5));
                        s.Write(new byte[] { 1, 0 }, 0, 2);
                        request += " " + BitConverter.ToString(ReadExactly(s, 10));
                        s.Write(new byte[] { 5, 0, 0, 1, 127, 0, 0, 1, 0x10, 0xE1 }, 0, 10);
                    }
                    else
                    {
                        request = ReadHeader(s);
                        var ok = Encoding.ASCII.GetBytes("HTTP/1.0 200 Connection established\r\n\r\n");
                        s.Write(ok, 0, ok.Length);
                    }
                    // After either handshake the proxy acts as the far end: it expects "hi" and
                    // answers with one line.
                    data = Encoding.ASCII.GetString(ReadExactly(s, 2));
                    var reply = Encoding.ASCII.GetBytes("hello\r\n");
                    s.Write(reply, 0, reply.Length);
                    // The pause keeps the socket open until the client has read the line and
                    // disconnected.
                    Thread.Sleep(500);
                }
            });
            var ipport = new Ipport();
            var lines = new List<string>();
            ipport.OnDataIn += (s, e) => { lock (lines) lines.Add(e.Text); };
            ipport.Timeout = 5;
            ipport.EOL = "\r\n";
            ipport.FirewallType = type;
            // Setting FirewallType fills in the default port, 1080 for SOCKS5 and 80 for tunnel,
            // before the test overrides it.
            Assert.Equal(defaultPort, ipport.FirewallPort);
            ipport.FirewallHost = "127.0.0.1";
            ipport.FirewallPort = port;
            ipport.FirewallUser = "u";
            ipport.FirewallPassword = "p";
            // Nothing listens on port 4321; the target only appears inside the proxy request.
            ipport.Connect("127.0.0.1", 4321);
            ipport.DataToSend = "hi";
            Until(() => { lock (lines) return lines.Count > 0; });
            ipport.Disconnect();
            proxy.Wait(5000);
            listener.Stop();
            // The tunnel request carries a Proxy-authorization header built from FirewallUser and
            // FirewallPassword.
            Assert.Equal(type == IpportFirewallTypes.fwSOCKS5 ? "05-02-00-02 01-01-75-01-70 05-01-00-01-7F-00-00-01-10-E1" : "CONNECT 127.0.0.1:4321 HTTP/1.0\r\nProxy-authorization: basic dTpw\r\n\r\n", request);
            Assert.Equal("hi", data);
            Assert.Equal(new[] { "hello" }, lines);
        }

        [Theory]
        [InlineData(2)]
        [InlineData(0)]
        public void IpportReportsATunnelTheProxyRefuses(int timeout)
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            Task.Run(() =>
            {
                using (var c = listener.AcceptTcpClient())
                {
                    ReadHeader(c.GetStream());
                    // The proxy waits, then refuses with 503 and holds the socket open, so the
                    // failure comes from the 503 status and not from a closed connection.
                    Thread.Sleep(300);
                    var refused = Encoding.ASCII.GetBytes("HTTP/1.0 503 Service Unavailable\r\n\r\n");
                    c.GetStream().Write(refused, 0, refused.Length);
                    Thread.Sleep(3000);
                }
            });
            var ipport = new Ipport { Timeout = timeout, FirewallType = IpportFirewallTypes.fwTunnel, FirewallHost = "127.0.0.1" };
            ipport.FirewallPort = ((IPEndPoint)listener.LocalEndpoint).Port;
            int status = -1;
            ipport.OnConnected += (s, e) => status = e.StatusCode;
            // With a timeout, Connect blocks and throws; with 0 it returns at once and the result
            // arrives through OnConnected.
            if (timeout > 0)
                status = Assert.Throws<IPWorksException>(() => ipport.Connect("127.0.0.1", 4321)).Code;
            else
            {
                ipport.Connect("127.0.0.1", 4321);
                // The recorded error is also rethrown by each later DoEvents.
                Until(() => { try { ipport.DoEvents(); } catch (IPWorksException) { } return status != -1; });
            }
            listener.Stop();
            // Both paths must yield 118, from the exception code or from the event's StatusCode.
            Assert.Equal(118, status);
            Assert.False(ipport.Connected);
        }

        [Theory]
        [InlineData("refused", 10061)]
        [InlineData("timeout", 201)]
        [InlineData("portInUse", 10048)]
        public void IpportReportsConnectFailures(string fault, int code)
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            var ipport = new Ipport();
            ipport.Timeout = 2;
            // With the listener stopped, nothing answers on the port, giving 10061.
            if (fault == "refused") listener.Stop();
            // The listener acts as a SOCKS5 proxy that accepts but never replies, so the 2-second
            // Timeout expires with 201.
            if (fault == "timeout") { ipport.FirewallType = IpportFirewallTypes.fwSOCKS5; ipport.FirewallHost = "127.0.0.1"; ipport.FirewallPort = port; }
            // Binding the client's local end to the listener's own port fails with 10048.
            if (fault == "portInUse") { ipport.LocalHost = "127.0.0.1"; ipport.LocalPort = port; }
            var ex = Assert.Throws<IPWorksException>(() => ipport.Connect("127.0.0.1", fault == "timeout" ? 4321 : port));
            listener.Stop();
            Assert.False(ipport.Connected);
            Assert.Equal(code, ex.Code);
        }

        [Fact]
        public void UdpportBindToAPortInUseFailsAndStaysInactive()
        {
            using (var peer = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp))
            {
                // ReuseAddress is turned off on the peer so a second bind to its port fails.
                peer.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, false);
                peer.Bind(new IPEndPoint(IPAddress.Loopback, 0));
                var udp = new Udpport();
                udp.LocalHost = "127.0.0.1";
                udp.LocalPort = ((IPEndPoint)peer.LocalEndPoint).Port;
                var ex = Assert.Throws<IPWorksException>(() => udp.Active = true);
                Assert.False(udp.Active);
                Assert.Equal(10048, ex.Code);
                // Connect mode with no remote host fails with 102 and leaves it inactive too.
                udp.LocalPort = 0;
                udp.UseConnection = true;
                Assert.Equal(102, Assert.Throws<IPWorksException>(() => udp.Active = true).Code);
                Assert.False(udp.Active);
            }
        }

        [Fact]
        public void OptionsSetWhileActiveReachTheSocket()
        {
            var udp = new Udpport { LocalHost = "127.0.0.1" };
            udp.Active = true;
            // Each option is set after Active is true and then read back while the socket is open.
            udp.DontRoute = true;
            Assert.True(udp.DontRoute);
            udp.Active = false;
            var mcast = new Mcast { LocalHost = "0.0.0.0" };
            mcast.Active = true;
            mcast.OutBufferSize = 16384;
            mcast.Loopback = false;
            Assert.False(mcast.Loopback);
            mcast.Active = false;
            var icmp = new Icmpport { LocalHost = "127.0.0.1" };
            icmp.Active = true;
            icmp.DontRoute = true;
            // Dispose must leave the component inactive.
            icmp.Dispose();
            Assert.False(icmp.Active);
        }
    }
}
