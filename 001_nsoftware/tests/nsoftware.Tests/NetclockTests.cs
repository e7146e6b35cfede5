/*
 * Checks the Netclock component against a loopback UDP socket standing in for the time server.
 * NewClock points the component at the socket's port. One test answers a single request with an
 * RFC 868 reply; the other never answers.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class NetclockTests : ComponentTest
    {
        private static Netclock NewClock(UdpClient udp)
        {
            var clock = new Netclock();
            clock.LocalHost = "127.0.0.1";
            clock.TimeServer = "127.0.0.1";
            clock.TimePort = ((IPEndPoint)udp.Client.LocalEndPoint).Port;
            return clock;
        }

        [Fact]
        public void ReadsTheTimeFromAnRfc868Server()
        {
            var when = new DateTime(2024, 2, 29, 13, 14, 15);
            using (var udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
            {
                new Thread(() =>
                {
                    var from = new IPEndPoint(IPAddress.Any, 0);
                    udp.Receive(ref from);
                    // RFC 868 sends seconds since 1900-01-01 as 32 bits in network order;
                    // BitConverter gives host order, which Array.Reverse flips on a little-endian
                    // host.
                    uint seconds = (uint)(when - new DateTime(1900, 1, 1)).TotalSeconds;
                    var reply = BitConverter.GetBytes(seconds);
                    Array.Reverse(reply);
                    udp.Send(reply, 4, from);
                }) { IsBackground = true }.Start();
                var clock = NewClock(udp);
                clock.Timeout = 5;
                // The constructor's lookup of the default server has failed here; that error
                // must not end this request.
                clock.GetTime();
                Assert.Equal(when.ToString() + " GMT", clock.ServerTime);
                // when has an unspecified kind, so ToLocalTime treats it as UTC, which matches a
                // server time given in GMT.
                Assert.Equal(when.ToLocalTime().ToString(), clock.LocalTime);
            }
        }

        [Fact]
        public void SilentServerTimesOut()
        {
            using (var udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
            {
                var clock = NewClock(udp);
                clock.Timeout = 1;
                // The socket is bound but nothing reads it, so the request goes unanswered and
                // GetTime throws code 201 with ServerTime still empty.
                var ex = Assert.Throws<IPWorksException>(() => clock.GetTime());
                Assert.Equal(201, ex.Code);
                Assert.Equal("", clock.ServerTime);
            }
        }
    }
}
