/*
 * Builds a small routed network in Linux network namespaces with the ip tool, so traceroute runs
 * against known hops. It then checks the hops, name resolution, an unreachable target and a silent
 * one. xUnit creates the Netns fixture once for the "netns" collection, passes it to each test
 * class in it, and disposes it after the last test.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    /// <summary>
    /// Three hosts on this machine: the test's own namespace, a router namespace with forwarding,
    /// and a far namespace, joined by veth pairs on a benchmarking prefix (198.18.0.0/15) that
    /// stays inside the machine. The router answers one prefix with Destination Unreachable and
    /// drops another. Made once for the collection and removed after it.
    /// </summary>
    public class Netns : IDisposable
    {
        public const string Local = "198.18.0.1", Router = "198.18.0.2", Far = "198.18.1.2";
        public const string Unreachable = "198.18.9.9", Blackhole = "198.18.8.8";

        public Netns()
        {
            // Removes any leftover link and namespaces first, since the add commands fail on names
            // that already exist.
            Dispose();
            Run("netns add t5mid", "netns add t5far",
                "link add t5r type veth peer name t5m0 netns t5mid",
                "-n t5mid link add t5m1 type veth peer name t5f netns t5far",
                "addr add 198.18.0.1/30 dev t5r", "link set t5r up",
                "-n t5mid addr add 198.18.0.2/30 dev t5m0", "-n t5mid link set t5m0 up",
                "-n t5mid addr add 198.18.1.1/30 dev t5m1", "-n t5mid link set t5m1 up",
                "-n t5far addr add 198.18.1.2/30 dev t5f", "-n t5far link set t5f up",
                "-n t5far route add default via 198.18.1.1",
                "route add 198.18.0.0/15 via 198.18.0.2",
                "-n t5mid route add unreachable 198.18.9.0/24",
                "-n t5mid route add blackhole 198.18.8.0/24",
                "netns exec t5mid sysctl -qw net.ipv4.ip_forward=1");
        }

        public void Dispose()
        {
            // Errors are ignored because any of these may already be gone.
            try { Run("link del t5r", "netns del t5mid", "netns del t5far"); } catch (Exception) { }
        }

        private static void Run(params string[] commands)
        {
            foreach (string command in commands)
            {
                // Standard error is read to the end before WaitForExit so a full pipe cannot stall
                // the child; a non-zero exit aborts with that text.
                var p = Process.Start(new ProcessStartInfo("ip", command) { UseShellExecute = false, RedirectStandardError = true });
                string error = p.StandardError.ReadToEnd();
                p.WaitForExit();
                if (p.ExitCode != 0) throw new Exception("ip " + command + ": " + error);
            }
        }
    }

    [CollectionDefinition("netns")]
    public class NetnsCollection : ICollectionFixture<Netns> { }

    [Collection("netns")]
    public class TracerouteTests : ComponentTest
    {
        private readonly Netns net;
        public TracerouteTests(Netns net) { this.net = net; }

        private static Traceroute NewTrace(string local)
        {
            var trace = new Traceroute();
            trace.LocalHost = local;
            trace.HopTimeout = 1;
            trace.HopLimit = 4;
            trace.Timeout = 10;
            return trace;
        }

        [Fact]
        public void TracesTheRouteThroughARouter()
        {
            var trace = NewTrace(Netns.Local);
            var hops = new List<string>();
            trace.OnHop += (s, e) => hops.Add(e.HopNumber + " " + e.HostAddress);
            trace.TraceTo(Netns.Far);
            // Hop 1 is the router and hop 2 the target, where the trace stops, well under HopLimit
            // 4.
            Assert.Equal(new[] { "1 " + Netns.Router, "2 " + Netns.Far }, hops);
            Assert.Equal(2, trace.HopCount);
            // Hop arrays are indexed from 1.
            Assert.Equal(Netns.Router, trace.HopHostAddress[1]);
            Assert.InRange(trace.HopTime[2], 0, 1000);
        }

        [Fact]
        public void ResolvesHopNames()
        {
            var trace = NewTrace("127.0.0.1");
            trace.ResolveNames = true;
            var names = new List<string>();
            trace.OnHopResolved += (s, e) => names.Add(e.HopNumber + " " + e.StatusCode + " " + e.HopHostName);
            trace.TraceTo("127.0.0.1");
            Assert.Equal(new[] { "1 0 localhost" }, names);
            Assert.Equal("localhost", trace.HopHostName[1]);
        }

        [Fact]
        public void UnreachableAndSilentHops()
        {
            var trace = NewTrace(Netns.Local);
            // The router's unreachable route answers the probe, which ends the trace with an
            // exception.
            var ex = Assert.Throws<IPWorksException>(() => trace.TraceTo(Netns.Unreachable));
            Assert.Equal(16001, ex.Code);

            var errors = new List<int>();
            trace.OnError += (s, e) => errors.Add(e.ErrorCode);
            // The blackhole drops probes silently, so each of the two hops raises OnError with
            // 201. TraceTo then returns without throwing and records no hops.
            trace.HopLimit = 2;
            trace.TraceTo(Netns.Blackhole);
            Assert.Equal(new[] { 201, 201 }, errors);
            Assert.Equal(0, trace.HopCount);
        }
    }
}
