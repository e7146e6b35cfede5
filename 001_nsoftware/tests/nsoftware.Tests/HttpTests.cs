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
        private readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        private readonly Task task;
        public readonly List<string> Requests = new List<string>();

        public HttpPeer(params string[] replies)
        {
            listener.Start();
            task = Task.Run(() =>
            {
                foreach (string reply in replies)
                {
                    using (TcpClient client = listener.AcceptTcpClient())
                    {
                        client.ReceiveTimeout = 5000;
                        NetworkStream stream = client.GetStream();
                        string request = ReadRequest(stream);
                        lock (Requests) Requests.Add(request);
                        byte[] bytes = Encoding.UTF8.GetBytes(reply);
                        stream.Write(bytes, 0, bytes.Length);
                    }
                }
            });
        }

        public int Port => ((IPEndPoint)listener.LocalEndpoint).Port;
        public string Url => "http://127.0.0.1:" + Port;

        public string Request(int i)
        {
            task.Wait(5000);
            lock (Requests) return Requests[i];
        }

        private static string ReadRequest(NetworkStream stream)
        {
            var data = new MemoryStream();
            int headerEnd = -1, length = 0;
            var buffer = new byte[4096];
            while (headerEnd < 0 || data.Length < headerEnd + length)
            {
                int n = stream.Read(buffer, 0, buffer.Length);
                if (n <= 0) break;
                data.Write(buffer, 0, n);
                string text = Encoding.UTF8.GetString(data.ToArray());
                if (headerEnd < 0 && (headerEnd = text.IndexOf("\r\n\r\n")) >= 0)
                {
                    headerEnd += 4;
                    foreach (string line in text.Substring(0, headerEnd).Split('\n'))
                        if (line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase))
                            length = int.Parse(line.Substring(15).Trim());
                }
            }
            return Encoding.UTF8.GetString(data.ToArray());
        }

        public void Dispose()
        {
            listener.Stop();
        }
    }

    public class HttpTests : ComponentTest
    {
        private static Http NewHttp()
        {
            return new Http { Timeout = 5 };
        }

        [Fact]
        public void GetsAUrlIntoMemoryWithEvents()
        {
            using (var peer = new HttpPeer("HTTP/1.0 200 OK\r\nContent-Type: text/plain\r\nConnection: close\r\n\r\nhello world"))
            {
                Http http = NewHttp();
                var events = new List<string>();
                http.OnHeader += (s, e) => events.Add(e.Field + "=" + e.Value);
                http.OnStartTransfer += (s, e) => events.Add("start" + e.Direction);
                http.OnTransfer += (s, e) => events.Add("data:" + e.Text);
                http.OnEndTransfer += (s, e) => events.Add("end" + e.Direction);
                http.Get(peer.Url + "/a/b?x=1");
                Assert.StartsWith("GET /a/b?x=1 HTTP/1.0\r\nHost: 127.0.0.1:" + peer.Port + "\r\n", peer.Request(0));
                Assert.Equal("HTTP/1.0 200 OK", http.StatusLine);
                Assert.Equal("hello world", http.TransferredData);
                Assert.Equal("Content-Type: text/plain\r\nConnection: close\r\n", http.TransferredHeaders);
                Assert.Equal(new[] { "Content-Type=text/plain", "Connection=close", "start1", "data:hello world", "end1" }, events);
            }
        }
    }
}
