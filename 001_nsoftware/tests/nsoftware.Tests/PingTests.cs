/*
 * Sends ICMP echoes through the Ping component: one to loopback, which must answer, and one to
 * Netns.Blackhole, which must time out. The class joins the netns collection to receive the shared
 * Netns fixture.
 */
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    [Collection("netns")]
    public class PingTests : ComponentTest
    {
        private readonly Netns net;
        public PingTests(Netns net) { this.net = net; }

        [Fact]
        public void PingsAHost()
        {
            var ping = new Ping();
            ping.LocalHost = "127.0.0.1";
            ping.Timeout = 5;
            ping.PingHost("127.0.0.1");
            Assert.Equal("127.0.0.1", ping.ResponseSource);
            Assert.InRange(ping.ResponseTime, 0, 5000);
        }

        [Fact]
        public void UnansweredPingTimesOut()
        {
            // The middle namespace drops this prefix without an answer.
            var ping = new Ping();
            ping.LocalHost = Netns.Local;
            ping.Timeout = 1;
            // With a 1 second timeout and no answer, PingHost throws code 201.
            var ex = Assert.Throws<IPWorksException>(() => ping.PingHost(Netns.Blackhole));
            Assert.Equal(201, ex.Code);
        }
    }
}
