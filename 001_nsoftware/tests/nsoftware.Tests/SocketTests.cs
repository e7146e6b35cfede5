using System;
using System.Collections.Generic;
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
                    int n = s.Read(buf, 0, buf.Length);
                    got = Encoding.ASCII.GetString(buf, 0, n);
                    var reply = Encoding.ASCII.GetBytes("one\r\ntwo\r\npar");
                    s.Write(reply, 0, reply.Length);
                    Thread.Sleep(300);
                }
            });
            var ipport = new Ipport();
            var lines = new List<string>();
            var events = new List<string>();
            ipport.OnConnected += (s, e) => events.Add("connected " + e.StatusCode);
            ipport.OnDataIn += (s, e) => { lock (lines) lines.Add(e.Text + (e.EOL ? "|" : "")); };
            ipport.OnDisconnected += (s, e) => events.Add("disconnected");
            ipport.Timeout = 5;
            ipport.EOL = "\r\n";
            ipport.Connect("127.0.0.1", port);
            Assert.True(ipport.Connected);
            ipport.SetDataToSend(Encoding.ASCII.GetBytes("xxhello"), 2, 5);
            Until(() => !ipport.Connected);
            ipport.DoEvents();
            server.Wait(5000);
            listener.Stop();
            Assert.Equal("hello", got);
            Assert.Equal(new[] { "one|", "two|", "par" }, lines);
            Assert.Equal(new[] { "connected 0", "disconnected" }, events);
        }
    }
}
