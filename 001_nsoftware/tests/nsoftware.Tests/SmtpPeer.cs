/*
 * Runs a scripted SMTP server on one background thread, serving one client at a time. Each session
 * greets, records every line in Commands and every DATA body in Messages, and answers by verb
 * unless a Reject prefix matches first. Tests read Commands and Messages after the client call
 * returns, and Split takes a stored message apart for header checks.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace nsoftware.Tests
{
    /// <summary>
    /// A small SMTP server on loopback. It records every command line and every message that
    /// arrives after DATA; Reject maps a command prefix to the reply that refuses it.
    /// </summary>
    public sealed class SmtpPeer : IDisposable
    {
        /// <summary>
        /// Port 0 makes the OS pick a free port, read through Port.
        /// </summary>
        private readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        public readonly List<string> Commands = new List<string>();
        public readonly List<string> Messages = new List<string>();
        /// <summary>
        /// Keys are matched case-sensitively as prefixes of the raw command line, before any verb
        /// handling.
        /// </summary>
        public readonly Dictionary<string, string> Reject = new Dictionary<string, string>();
        public int Port => ((IPEndPoint)listener.LocalEndpoint).Port;

        public SmtpPeer()
        {
            // Starting in the constructor makes Port valid as soon as the object exists.
            listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        private void Serve()
        {
            // Dispose stops the listener, which makes AcceptTcpClient throw; the outer catch then
            // ends the thread quietly.
            try
            {
                for (;;)
                {
                    // Sessions run one after another, so a second client waits until the first
                    // ends.
                    using (TcpClient client = listener.AcceptTcpClient())
                    {
                        client.ReceiveTimeout = 10000;
                        // An IOException from the 10-second read timeout or a dropped client ends
                        // only this session, and the loop accepts the next client.
                        try { Session(client.GetStream()); } catch (IOException) { }
                    }
                }
            }
            catch (Exception) { }
        }

        private void Session(NetworkStream stream)
        {
            var reader = new StreamReader(stream, Encoding.ASCII);
            // CRLF line ends and AutoFlush send each reply at once; a WriteLine with an embedded
            // CRLF sends a multi-line reply.
            var writer = new StreamWriter(stream, Encoding.ASCII) { NewLine = "\r\n", AutoFlush = true };
            writer.WriteLine("220 peer ready");
            string line;
            while ((line = reader.ReadLine()) != null)
            {
                // Every line is recorded, refused or not, under the Commands lock, which also
                // guards Messages.
                lock (Commands) Commands.Add(line);
                string verb = line.Split(' ')[0].ToUpperInvariant();
                string refusal = null;
                // When several prefixes match, the one enumerated last wins.
                foreach (var r in Reject) if (line.StartsWith(r.Key)) refusal = r.Value;
                // A refusal keeps the session open for the client's next command.
                if (refusal != null) { writer.WriteLine(refusal); continue; }
                switch (verb)
                {
                    case "EHLO": writer.WriteLine("250-peer\r\n250 AUTH LOGIN"); break;
                    case "AUTH":
                        writer.WriteLine("334 VXNlcm5hbWU6");
                        // The client's two answer lines are recorded as well, so Commands holds
                        // AUTH LOGIN followed by them.
                        lock (Commands) Commands.Add(reader.ReadLine());
                        writer.WriteLine("334 UGFzc3dvcmQ6");
                        lock (Commands) Commands.Add(reader.ReadLine());
                        writer.WriteLine("235 authenticated");
                        break;
                    case "DATA":
                        writer.WriteLine("354 go on");
                        // Lines up to a lone "." are kept with CRLF and still dot-stuffed, so a
                        // line sent as "..x" is stored as "..x".
                        var data = new StringBuilder();
                        while ((line = reader.ReadLine()) != null && line != ".") data.Append(line).Append("\r\n");
                        lock (Commands) Messages.Add(data.ToString());
                        writer.WriteLine("250 queued");
                        break;
                    // Substring(5) drops "VRFY " and echoes the address in angle brackets.
                    case "VRFY": writer.WriteLine("250 Jo <" + line.Substring(5) + ">"); break;
                    case "EXPN": writer.WriteLine("250-One <one@x.test>\r\n250 Two <two@x.test>"); break;
                    // return ends this session, and Serve then accepts the next client.
                    case "QUIT": writer.WriteLine("221 bye"); return;
                    default: writer.WriteLine("250 ok"); break;
                }
            }
        }

        /// <summary>The header block of a received message, unfolded, and its body.</summary>
        public static (Dictionary<string, string> headers, string body) Split(string message)
        {
            // The first blank line splits the header block from the body, so the message must
            // contain one.
            int end = message.IndexOf("\r\n\r\n", StringComparison.Ordinal);
            var headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            // Continuation lines are joined with a space: "To: a\r\n b" becomes "To: a b".
            foreach (string h in message.Substring(0, end).Replace("\r\n ", " ").Replace("\r\n\t", " ").Split(new[] { "\r\n" }, StringSplitOptions.None))
            {
                int colon = h.IndexOf(':');
                // The key is the text before the first colon and the value is the trimmed rest; a
                // repeated header keeps its last value, and lookups ignore case.
                headers[h.Substring(0, colon)] = h.Substring(colon + 1).Trim();
            }
            // +4 skips the blank line itself.
            return (headers, message.Substring(end + 4));
        }

        public void Dispose() => listener.Stop();
    }
}
