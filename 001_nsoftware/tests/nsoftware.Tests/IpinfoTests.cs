/*
 * Checks Ipinfo name resolution both as direct calls and as lookups started by setting HostName. A
 * lookup started that way ends through OnRequestComplete and is awaited with an event.
 */
using System.Threading;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class IpinfoTests : ComponentTest
    {
        [Fact]
        public void ResolvesNamesAndAddresses()
        {
            var ip = new Ipinfo();
            // The synchronous forms return this lookup's result, not the one before it.
            Assert.Equal("127.0.0.1", ip.ResolveName("localhost"));
            Assert.Equal("localhost", ip.ResolveAddress("127.0.0.1"));
            Assert.Equal(System.Net.Dns.GetHostName(), ip.LocalHost);

            // Setting HostName starts the lookup, so the handlers must be attached first; the wait
            // is capped at ten seconds.
            var done = new ManualResetEventSlim();
            IpinfoRequestCompleteEventArgs result = null;
            ip.OnRequestComplete += (s, e) => { result = e; done.Set(); };
            ip.HostName = "localhost";
            Assert.True(done.Wait(10000));
            Assert.Equal(0, result.StatusCode);
            Assert.Equal("127.0.0.1", ip.HostAddress);
            // After completion no lookup is counted as pending.
            Assert.Equal(0, ip.PendingRequests);
        }

        [Fact]
        public void UnknownHostRaisesErrorAndThrows()
        {
            // A label longer than 63 characters is refused by the resolver without a query.
            string bad = new string('x', 64) + ".invalid";
            var ip = new Ipinfo();
            int errorCode = 0, status = 0;
            var done = new ManualResetEventSlim();
            ip.OnError += (s, e) => errorCode = e.ErrorCode;
            ip.OnRequestComplete += (s, e) => { status = e.StatusCode; done.Set(); };
            ip.HostName = bad;
            Assert.True(done.Wait(10000));
            // OnError fires with a nonzero code, and OnRequestComplete reports that same code as
            // its status.
            Assert.NotEqual(0, errorCode);
            Assert.Equal(errorCode, status);
            Assert.Equal(11001, Assert.Throws<IPWorksException>(() => ip.ResolveName(bad)).Code);
            // A failed lookup leaves the component usable for the next one.
            Assert.Equal("127.0.0.1", ip.ResolveName("localhost"));
        }
    }
}
