/*
 * Uploads a form field and a file to a local HTTP peer and checks the raw multipart request, the
 * progress and transfer events, and the response properties. It also checks that Reset clears the
 * queued fields and files.
 */
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class WebuploadTests : ComponentTest
    {
        [Fact]
        public void UploadsFilesAndFormFieldsAsMultipart()
        {
            string file = Path.GetTempFileName();
            // The 20,000 bytes leave room for progress values between 0 and 100, and the embedded
            // CRLF shows that file content goes through unchanged.
            string content = new string('x', 20000) + "\r\nend";
            File.WriteAllText(file, content);
            using (var peer = new HttpPeer("HTTP/1.0 200 OK\r\n\r\nstored"))
            {
                var upload = new Webupload { Timeout = 5 };
                var progress = new List<int>();
                var events = new List<string>();
                upload.OnUploadProgress += (s, e) => progress.Add(e.PercentDone);
                upload.OnStartTransfer += (s, e) => events.Add("start");
                upload.OnTransfer += (s, e) => events.Add(e.Text);
                upload.OnEndTransfer += (s, e) => events.Add("end");
                upload.AddFormVar("name", "Joe");
                upload.AddFileVar("doc", file);
                upload.UploadTo(peer.Url + "/upload");
                string request = peer.Request(0);
                Assert.StartsWith("POST /upload HTTP/1.0\r\n", request);
                // The boundary is read from the quoted Content-Type parameter and reused to build
                // the expected body.
                string boundary = Regex.Match(request, "\r\nContent-Type: multipart/form-data; boundary=\"([^\"]+)\"\r\n").Groups[1].Value;
                Assert.NotEqual("", boundary);
                string body = request.Substring(request.IndexOf("\r\n\r\n") + 4);
                // Content-Length must equal the exact body length after the blank line.
                Assert.Contains("\r\nContent-Length: " + body.Length + "\r\n", request);
                // Parts follow the order they were added, form field first, and the body closes
                // with the boundary followed by two dashes.
                Assert.EndsWith("--" + boundary + "\r\nContent-Disposition: form-data; name=\"name\"\r\n\r\nJoe\r\n"
                    + "--" + boundary + "\r\nContent-Disposition: form-data; name=\"doc\"; filename=\"" + file + "\"\r\n"
                    + "Content-Type: application/octet-stream\r\n\r\n" + content + "\r\n--" + boundary + "--\r\n", body);
                Assert.Equal(0, progress[0]);
                Assert.Contains(progress, p => p > 0 && p < 100);
                Assert.Equal(100, progress[progress.Count - 1]);
                // OnTransfer receives the response body, between the start and end events.
                Assert.Equal(new[] { "start", "stored", "end" }, events);
                Assert.Equal("HTTP/1.0 200 OK", upload.StatusLine);
                Assert.Equal("stored", upload.TransferredData);
                upload.Reset();
                Assert.Equal(0, upload.FormVarCount);
                Assert.Equal(0, upload.FileCount);
            }
            File.Delete(file);
        }
    }
}
