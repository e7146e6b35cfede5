/*
 * Drives the Http component against HttpPeer, a loopback listener that plays each canned reply in
 * turn, one connection per reply, and keeps the raw requests it read. Each test builds a client
 * with a short timeout and points it at the peer's URL, or names the peer as its proxy. The test
 * then makes its calls in order and checks both what went out, through Request(i), and what the
 * component reports: status line, headers, body, events and error codes. Request(i) counts
 * connections, so a test that makes two calls reads the second call's request at index 1.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    /// <summary>
    /// A loopback HTTP peer: for each connection it reads one request (headers and a body of
    /// Content-Length bytes), keeps it, sends the next canned reply and closes.
    /// </summary>
    public sealed class HttpPeer : IDisposable
    {
        /// <summary>
        /// Port 0 lets the system pick a free port, and Port reads the chosen one back, so tests
        /// need no fixed port.
        /// </summary>
        private readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        private readonly Task task;
        /// <summary>
        /// Filled by the accept task and read by the test thread, so both sides lock the list.
        /// </summary>
        public readonly List<string> Requests = new List<string>();

        public HttpPeer(params string[] replies)
        {
            listener.Start();
            // Replies are served strictly in order, one accepted connection per reply; once they
            // run out, the task ends and accepts no further connections.
            task = Task.Run(() =>
            {
                foreach (string reply in replies)
                {
                    using (TcpClient client = listener.AcceptTcpClient())
                    {
                        // A client that never finishes its request makes Read throw after 5
                        // seconds instead of blocking the task forever.
                        client.ReceiveTimeout = 5000;
                        NetworkStream stream = client.GetStream();
                        string request = ReadRequest(stream);
                        lock (Requests) Requests.Add(request);
                        byte[] bytes = Encoding.UTF8.GetBytes(reply);
                        // Leaving the using block closes the connection, and that close is what
                        // ends a reply that has no Content-Length.
                        stream.Write(bytes, 0, bytes.Length);
                    }
                }
            });
        }

        public int Port => ((IPEndPoint)listener.LocalEndpoint).Port;
        public string Url => "http://127.0.0.1:" + Port;

        /// <summary>
        /// Polls up to 100 times at 50 ms, about five seconds, because the request is recorded on
        /// the accept task and may land after the client call has returned.
        /// </summary>
        public string Request(int i)
        {
            for (int t = 0; t < 100; t++)
            {
                lock (Requests) if (Requests.Count > i) return Requests[i];
                Thread.Sleep(50);
            }
            throw new TimeoutException("no request " + i);
        }

        private static string ReadRequest(NetworkStream stream)
        {
            var data = new MemoryStream();
            int headerEnd = -1, length = 0;
            var buffer = new byte[4096];
            // Reads until the blank line is found, then until the body reaches Content-Length;
            // with no Content-Length, length stays 0 and the loop stops right after the headers.
            // Example: a 60-byte header block with Content-Length: 7 stops once 67 bytes are held.
            while (headerEnd < 0 || data.Length < headerEnd + length)
            {
                int n = stream.Read(buffer, 0, buffer.Length);
                // The client closed its side, so whatever has arrived is returned as it is.
                if (n <= 0) break;
                data.Write(buffer, 0, n);
                string text = Encoding.UTF8.GetString(data.ToArray());
                if (headerEnd < 0 && (headerEnd = text.IndexOf("\r\n\r\n")) >= 0)
                {
                    // headerEnd now points past the CR LF CR LF, at the first body byte.
                    headerEnd += 4;
                    // Only the header block is scanned, and Substring(15) skips the 15 characters
                    // of "Content-Length:".
                    foreach (string line in text.Substring(0, headerEnd).Split('\n'))
                        if (line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase))
                            length = int.Parse(line.Substring(15).Trim());
                }
            }
            return Encoding.UTF8.GetString(data.ToArray());
        }

        public void Dispose()
        {
            // Stops accepting; the task is not awaited, so a peer with unused replies stays
            // blocked in Accept until Stop ends it.
            listener.Stop();
        }
    }

    public class HttpTests : ComponentTest
    {
        private static Http NewHttp()
        {
            // A short timeout makes a broken exchange fail the test within seconds.
            return new Http { Timeout = 5 };
        }

        [Fact]
        public void GetsAUrlIntoMemoryWithEvents()
        {
            // An HTTP/1.0 reply with no Content-Length, so the body runs until the peer closes.
            using (var peer = new HttpPeer("HTTP/1.0 200 OK\r\nContent-Type: text/plain\r\nConnection: close\r\n\r\nhello world"))
            {
                Http http = NewHttp();
                var events = new List<string>();
                http.OnHeader += (s, e) => events.Add(e.Field + "=" + e.Value);
                http.OnStartTransfer += (s, e) => events.Add("start" + e.Direction);
                http.OnTransfer += (s, e) => events.Add("data:" + e.Text);
                http.OnEndTransfer += (s, e) => events.Add("end" + e.Direction);
                http.Get(peer.Url + "/a/b?x=1");
                // The request line carries only the path and query, and Host carries the port.
                Assert.StartsWith("GET /a/b?x=1 HTTP/1.0\r\nHost: 127.0.0.1:" + peer.Port + "\r\n", peer.Request(0));
                Assert.Equal("HTTP/1.0 200 OK", http.StatusLine);
                Assert.Equal("hello world", http.TransferredData);
                Assert.Equal("Content-Type: text/plain\r\nConnection: close\r\n", http.TransferredHeaders);
                // Header events come first, then the transfer events; the incoming body shows
                // Direction 1.
                Assert.Equal(new[] { "Content-Type=text/plain", "Connection=close", "start1", "data:hello world", "end1" }, events);
            }
        }

        [Fact]
        public void GetsIntoAFileAndHeads()
        {
            string file = Path.GetTempFileName();
            // The old content is longer than the new body, so the exact match below shows that the
            // file is replaced rather than written over its start.
            File.WriteAllText(file, "old content that is longer");
            using (var peer = new HttpPeer("HTTP/1.0 200 OK\r\n\r\nfile body", "HTTP/1.0 200 OK\r\nContent-Length: 9\r\n\r\n"))
            {
                Http http = NewHttp();
                http.LocalFile = file;
                http.Get(peer.Url + "/f.txt");
                Assert.Equal("file body", File.ReadAllText(file));
                // With LocalFile set, the body goes to the file only.
                Assert.Equal("", http.TransferredData);
                http.LocalFile = "";
                // LocalFile is cleared so HEAD leaves the file alone; the reply declares 9 bytes
                // but sends none, and the call must still finish.
                http.Head(peer.Url + "/f.txt");
                // The second call is the peer's second connection, hence index 1.
                Assert.StartsWith("HEAD /f.txt HTTP/1.0\r\n", peer.Request(1));
                Assert.Equal("HTTP/1.0 200 OK", http.StatusLine);
                Assert.Equal("Content-Length: 9\r\n", http.TransferredHeaders);
            }
            File.Delete(file);
        }

        [Fact]
        public void PostsABodyAndPutsAFile()
        {
            string file = Path.GetTempFileName();
            File.WriteAllText(file, "file to put");
            using (var peer = new HttpPeer("HTTP/1.0 201 Created\r\n\r\nposted", "HTTP/1.0 200 OK\r\n\r\nput"))
            {
                Http http = NewHttp();
                http.ContentType = "application/x-www-form-urlencoded";
                http.PostData = "a=1&b=2";
                http.Post(peer.Url + "/form");
                string post = peer.Request(0);
                Assert.StartsWith("POST /form HTTP/1.0\r\n", post);
                // Content-Type comes before Content-Length, 7 is the byte length of PostData, and
                // the body follows the blank line directly.
                Assert.Contains("\r\nContent-Type: application/x-www-form-urlencoded\r\nContent-Length: 7\r\n\r\na=1&b=2", post);
                Assert.Equal("posted", http.TransferredData);
                // PostData is cleared so the PUT body comes from AttachedFile, whose 11 bytes give
                // the Content-Length.
                http.PostData = "";
                http.AttachedFile = file;
                http.Put(peer.Url + "/up");
                string put = peer.Request(1);
                Assert.StartsWith("PUT /up HTTP/1.0\r\n", put);
                Assert.EndsWith("Content-Length: 11\r\n\r\nfile to put", put);
                Assert.Equal("put", http.TransferredData);
            }
            File.Delete(file);
        }

        [Fact]
        public void SendsRequestHeadersAndBasicAuth()
        {
            using (var peer = new HttpPeer("HTTP/1.0 200 OK\r\n\r\n"))
            {
                Http http = NewHttp();
                http.User = "joe";
                http.Password = "secret";
                http.Accept = "text/html";
                http.Referer = "http://127.0.0.1/from";
                http.UserAgent = "tester";
                http.OtherHeaders = "X-One: 1\r\nX-Two: 2";
                http.Get(peer.Url + "/");
                string request = peer.Request(0);
                // The Basic value is the one built from User and Password above.
                Assert.Contains("\r\nAuthorization: Basic am9lOnNlY3JldA==\r\n", request);
                Assert.Contains("\r\nAccept: text/html\r\n", request);
                Assert.Contains("\r\nUser-Agent: tester\r\n", request);
                Assert.Contains("\r\nReferer: http://127.0.0.1/from\r\n", request);
                // OtherHeaders was set without a final CR LF; the component ends each line itself
                // and puts these headers last, right before the blank line.
                Assert.EndsWith("\r\nX-One: 1\r\nX-Two: 2\r\n\r\n", request);
            }
        }

        [Fact]
        public void SendsAndReceivesCookies()
        {
            using (var peer = new HttpPeer("HTTP/1.0 200 OK\r\nSet-Cookie: sid=42; path=/app; domain=127.0.0.1; secure\r\n\r\n"))
            {
                Http http = NewHttp();
                var cookies = new List<string>();
                http.OnSetCookie += (s, e) => cookies.Add(e.Name + "|" + e.Value + "|" + e.Path + "|" + e.Domain + "|" + e.Secure);
                http.AddCookie("a", "1");
                http.AddCookie("b", "2");
                http.Get(peer.Url + "/");
                // Both cookies go in one Cookie header, joined with "; " in the order they were
                // added.
                Assert.Contains("\r\nCookie: a=1; b=2\r\n", peer.Request(0));
                // Each attribute of the Set-Cookie line lands in its own event field, and the bare
                // secure flag becomes True.
                Assert.Equal(new[] { "sid|42|/app|127.0.0.1|True" }, cookies);
            }
        }

        [Fact]
        public void FollowsARedirect()
        {
            using (var peer = new HttpPeer("HTTP/1.0 302 Found\r\nLocation: /moved\r\n\r\ngone", "HTTP/1.0 200 OK\r\n\r\nhere"))
            {
                Http http = NewHttp();
                http.FollowRedirects = HttpFollowRedirects.frAlways;
                http.Get(peer.Url + "/old");
                // The relative Location is resolved against the same host, so the follow-up is the
                // peer's second connection.
                Assert.StartsWith("GET /moved HTTP/1.0\r\n", peer.Request(1));
                Assert.Equal("here", http.TransferredData);
            }
            // A redirect loop is followed 20 times; the 21st redirect is the error.
            string[] loop = new string[22];
            // 22 replies are queued, one more than are used, so a 22nd request would show up in
            // the count below.
            for (int i = 0; i < loop.Length; i++) loop[i] = "HTTP/1.0 302 Found\r\nLocation: /again\r\n\r\n";
            using (var peer = new HttpPeer(loop))
            {
                Http http = NewHttp();
                http.FollowRedirects = HttpFollowRedirects.frAlways;
                Assert.Equal(151, Assert.Throws<IPWorksException>(() => http.Get(peer.Url + "/again")).Code);
                // One first request plus 20 followed redirects; the error comes instead of a 22nd
                // request.
                Assert.Equal(21, peer.Requests.Count);
            }
        }

        [Fact]
        public void GoesThroughAProxy()
        {
            using (var peer = new HttpPeer("HTTP/1.0 200 OK\r\n\r\nvia proxy"))
            {
                Http http = NewHttp();
                http.ProxyServer = "127.0.0.1";
                // The peer stands in for the proxy, so the origin host in the URL is only written
                // into the request and is never connected to.
                http.ProxyPort = peer.Port;
                http.ProxyUser = "p";
                http.ProxyPassword = "q";
                http.Get("http://origin.test:8080/page");
                string request = peer.Request(0);
                // Through a proxy, the request line carries the absolute URL, and Host comes from
                // that URL.
                Assert.StartsWith("GET http://origin.test:8080/page HTTP/1.0\r\nHost: origin.test:8080\r\n", request);
                Assert.Contains("\r\nProxy-Authorization: Basic cDpx\r\n", request);
                Assert.Equal("via proxy", http.TransferredData);
            }
        }

        [Fact]
        public void ReportsHttpAndConnectionErrors()
        {
            using (var peer = new HttpPeer("HTTP/1.0 404 Not Found\r\n\r\nnope"))
            {
                var e = Assert.Throws<IPWorksException>(() => NewHttp().Get(peer.Url + "/missing"));
                // An HTTP error status raises the same code 151 as the redirect limit, and the
                // message starts with the status code and reason.
                Assert.Equal(151, e.Code);
                Assert.StartsWith("404 Not Found", e.Message);
            }
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            // The listener is stopped right after the system assigns its port, which leaves a port
            // where nothing listens, so the connect below fails.
            listener.Stop();
            Assert.Equal(10061, Assert.Throws<IPWorksException>(() => NewHttp().Get("http://127.0.0.1:" + port + "/")).Code);
        }
    }
}
