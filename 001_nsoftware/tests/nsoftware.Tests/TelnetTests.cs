/*
 * Drives the Telnet component against a raw socket peer on loopback. It checks option negotiation,
 * sub-option and command events, plain and urgent data, and disconnect, and that a refused connect
 * throws. The peer runs on its own thread and shares the received-byte list and the urgent and
 * failure strings with the test. The test reads them only after joining that thread. Component
 * events fire while WaitFor pumps DoEvents, so every wait on the component goes through it.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class TelnetTests : ComponentTest
    {
        /// <summary>
        /// Telnet command bytes from the protocol standard: IAC starts every command, and SB ...
        /// IAC SE frames a sub-option.
        /// </summary>
        const byte IAC = 255, DO = 253, WILL = 251, SB = 250, SE = 240, NOP = 241;

        static void WaitFor(Telnet t, Func<bool> done)
        {
            var sw = Stopwatch.StartNew();
            // Pumps the component every 10 ms for up to five seconds; the final check runs done
            // again so a timeout fails the test instead of passing silently.
            while (!done() && sw.ElapsedMilliseconds < 5000) { t.DoEvents(); Thread.Sleep(10); }
            Assert.True(done());
        }

        /// <summary>
        /// The peer asks for options, sends a sub-option, a command and data; the component answers
        /// the options from its events, sends data and one byte of urgent data, and disconnects.
        /// </summary>
        [Fact]
        public void NegotiatesExchangesDataAndSendsUrgentData()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            var got = new List<byte>();
            string urgent = null, failure = null;
            var peer = new Thread(() =>
            {
                try
                {
                    using (var s = l.AcceptSocket())
                    {
                        s.ReceiveTimeout = 5000;
                        s.Send(new byte[] { IAC, DO, 24, IAC, WILL, 1, IAC, SB, 24, 1, IAC, SE, IAC, NOP });
                        s.Send(Encoding.ASCII.GetBytes("login: "));
                        var b = new byte[64];
                        // The nine bytes expected are the two three-byte option replies plus
                        // "ab\r"; Poll waits 100 ms so Receive runs only when bytes are ready.
                        while (got.Count < 9)
                        {
                            if (s.Poll(100000, SelectMode.SelectRead))
                            {
                                int n = s.Receive(b);
                                if (n == 0) break;
                                for (int i = 0; i < n; i++) got.Add(b[i]);
                            }
                        }
                        var sw = Stopwatch.StartNew();
                        // An out-of-band read that throws before the urgent byte has arrived is
                        // retried after 20 ms, for up to three seconds.
                        while (urgent == null && sw.ElapsedMilliseconds < 3000)
                            try { if (s.Receive(b, 0, 1, SocketFlags.OutOfBand) == 1) urgent = ((char)b[0]).ToString(); }
                            catch (SocketException) { Thread.Sleep(20); }
                        // Bytes left unread would make the close a reset instead of an end.
                        while (s.Poll(200000, SelectMode.SelectRead) && s.Available > 0) s.Receive(b);
                    }
                }
                catch (Exception ex) { failure = ex.ToString(); }
                finally { l.Stop(); }
            }) { IsBackground = true };
            peer.Start();

            var t = new Telnet { RemotePort = port, Timeout = 5 };
            var seen = new ConcurrentQueue<string>();
            var data = new StringBuilder();
            // Answering each DO by setting WillOption to the same code is what puts IAC WILL 24 on
            // the wire; the OnWill handler does the same with DO 1.
            t.OnDo += (s, e) => { seen.Enqueue("do " + e.OptionCode); t.WillOption = e.OptionCode; };
            t.OnWill += (s, e) => { seen.Enqueue("will " + e.OptionCode); t.DoOption = e.OptionCode; };
            t.OnSubOption += (s, e) => seen.Enqueue("sb " + string.Join(",", e.SubOptionB));
            t.OnCommand += (s, e) => seen.Enqueue("cmd " + e.CommandCode);
            t.OnDataIn += (s, e) => { lock (data) data.Append(e.Text); };
            bool disconnected = false;
            t.OnDisconnected += (s, e) => disconnected = true;
            t.Connect("127.0.0.1");
            // Matching exactly "login: " shows the negotiation bytes were consumed, not passed
            // through as text.
            WaitFor(t, () => { lock (data) return data.ToString() == "login: "; });
            t.DataToSend = "ab\r";
            t.UrgentData = "!";
            // The peer thread ends only after nine bytes and the urgent byte, so joining it makes
            // got, urgent and failure final before the asserts.
            Assert.True(peer.Join(8000));
            Assert.Null(failure);
            Assert.Equal(new[] { "do 24", "will 1", "sb 24,1", "cmd 241" }, seen.ToArray());
            Assert.Equal(new byte[] { IAC, WILL, 24, IAC, DO, 1, (byte)'a', (byte)'b', (byte)'\r' }, got.ToArray());
            Assert.Equal("!", urgent);
            WaitFor(t, () => disconnected);
        }

        [Fact]
        public void RefusedConnectionThrows()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            // Stopping the listener frees a port that was just valid, so the connect below finds
            // nothing listening.
            l.Stop();
            var t = new Telnet { RemotePort = port, Timeout = 5 };
            Assert.Equal(10061, Assert.Throws<IPWorksException>(() => t.Connect("127.0.0.1")).Code);
            Assert.False(t.Connected);
        }
    }
}
