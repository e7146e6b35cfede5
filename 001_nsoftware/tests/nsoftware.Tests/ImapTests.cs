/*
 * Drives the Imap client against a scripted local IMAP peer and checks both the client's state and
 * the exact command lines it sends. Peer answers each tagged line from a fixed table keyed on the
 * command text. Any change in how the client spells a command therefore turns into a BAD reply and
 * an exception. Connect logs in as joe, and each test then makes client calls in order. Sent
 * strips the client's tags so the recorded lines can be compared as plain text.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class ImapTests : ComponentTest
    {
        private const string Headers = "From: Ann <ann@example.org>\r\nSubject: first\r\n\r\n";
        private const string Body = "line one\r\nline two\r\n";
        /// <summary>
        /// Fields follow the IMAP envelope order, so the list holding joe sits in the To position
        /// while reply-to is NIL; its NIL display name is why MessageTo[0] comes back as only the
        /// bracketed address.
        /// </summary>
        private const string Envelope = "(\"Mon, 7 Feb 1994 21:52:25 -0800\" \"first\" ((\"Ann\" NIL \"ann\" \"example.org\")) "
            + "((\"Ann\" NIL \"ann\" \"example.org\")) NIL ((NIL NIL \"joe\" \"example.org\")) NIL NIL NIL \"<1@example.org>\")";
        private const string Info1 = "* 1 FETCH (FLAGS (\\Seen) INTERNALDATE \"07-Feb-1994 21:52:25 -0800\" RFC822.SIZE 120 ENVELOPE "
            + Envelope + " BODY (\"TEXT\" \"PLAIN\" (\"CHARSET\" \"US-ASCII\") NIL NIL \"QUOTED-PRINTABLE\" 20 2))\r\n";
        /// <summary>
        /// Message 3 has a multipart body structure, two parts then the subtype, which the client
        /// reports part by part through OnMessagePart with lowercased types and the NAME parameter
        /// as filename.
        /// </summary>
        private static readonly string Info3 = "* 3 FETCH (FLAGS () RFC822.SIZE 300 ENVELOPE " + Envelope.Replace("first", "third")
            + " BODY ((\"TEXT\" \"PLAIN\" (\"CHARSET\" \"US-ASCII\") NIL NIL \"7BIT\" 10 1)"
            + "(\"APPLICATION\" \"OCTET-STREAM\" (\"NAME\" \"a.bin\") NIL NIL \"BASE64\" 40) \"MIXED\"))\r\n";

        /// <summary>
        /// Commands whose first word is listed here get a bare tagged OK with no untagged data, so
        /// only the command text itself is checked.
        /// </summary>
        private static readonly string[] PlainVerbs = { "LOGIN", "CREATE", "RENAME", "DELETE", "SUBSCRIBE", "STORE", "COPY", "EXPUNGE", "CLOSE", "NOOP", "LOGOUT" };

        /// <summary>The untagged lines for each command (the text after the tag); null: answer BAD.</summary>
        private static string Untagged(string command)
        {
            // Matching is on the whole command after the tag, so extra spaces, other quoting or
            // another mailbox name fall through to the PlainVerbs check.
            switch (command)
            {
                case "LIST \"\" *": return "* LIST (\\HasNoChildren) \"/\" \"INBOX\"\r\n* LIST () \"/\" Work\r\n";
                case "SELECT Inbox": return "* FLAGS (\\Seen \\Deleted)\r\n* 3 EXISTS\r\n* 1 RECENT\r\n";
                case "SEARCH FROM ann": return "* SEARCH 1 3\r\n";
                case "FETCH 1 FULL": return Info1;
                case "FETCH 3 FULL": return Info3;
                // The literal length is taken from the constant, so the {n} prefix always matches
                // the bytes that follow it.
                case "FETCH 1 RFC822.HEADER": return "* 1 FETCH (RFC822.HEADER {" + Headers.Length + "}\r\n" + Headers + ")\r\n";
                case "FETCH 1 RFC822.TEXT": return "* 1 FETCH (RFC822.TEXT {" + Body.Length + "}\r\n" + Body + ")\r\n";
                // The partial fetch answers with exactly four bytes, matching the requested <0.4>
                // range.
                case "FETCH 1 BODY[1]<0.4>": return "* 1 FETCH (BODY[1]<0> {4}\r\nline)\r\n";
            }
            // An empty string means success with nothing untagged; null makes Peer answer BAD.
            return PlainVerbs.Contains(command.Split(' ')[0]) ? "" : null;
        }

        /// <summary>An IMAP peer: echoes the client's tag, and takes an APPEND literal after "+ Ready".</summary>
        private static MailboxPeer Peer()
        {
            // literal counts the bytes of an APPEND literal still to come; -1 means ordinary
            // command lines are expected.
            int literal = -1;
            string appendTag = null;
            return new MailboxPeer("* OK IMAP ready\r\n", line =>
            {
                if (literal >= 0)
                {
                    // Each line arrives without its CRLF, so two is added back. For APPEND {21}
                    // the lines "Subject: hi", "" and "body" take 13, 2 and 6 bytes, leaving 0;
                    // the next line, the empty one closing the command, then gets the tagged OK
                    // under the saved tag.
                    if (literal > 0) { literal -= line.Length + 2; return null; }
                    literal = -1;
                    return appendTag + " OK APPEND done\r\n";
                }
                int space = line.IndexOf(' ');
                // Every command line is assumed to hold a tag and a space; the text after the
                // first space is what the tables match.
                string tag = line.Substring(0, space), command = line.Substring(space + 1);
                if (command.StartsWith("APPEND"))
                {
                    // The byte count is read from the trailing {n} of the APPEND line, and the tag
                    // is kept because the final OK must carry it.
                    literal = int.Parse(command.Substring(command.LastIndexOf('{') + 1).TrimEnd('}'));
                    appendTag = tag;
                    return "+ Ready\r\n";
                }
                // These two refusals are checked before the table so their NO texts reach
                // ServerRefusalsRaiseTheServersText.
                if (command == "LOGIN joe wrong") return tag + " NO login failed\r\n";
                if (command == "FETCH 9 FULL") return tag + " NO no such message\r\n";
                string untagged = Untagged(command);
                return untagged == null ? tag + " BAD unknown command\r\n" : untagged + tag + " OK done\r\n";
            });
        }

        private static Imap Connect(MailboxPeer peer, string password = "secret")
        {
            var imap = new Imap { MailServer = "127.0.0.1", MailPort = peer.Port, Timeout = 5, User = "joe", Password = password };
            imap.Connect();
            return imap;
        }

        private static List<string> Sent(MailboxPeer peer)
        {
            // The lock keeps the list from changing while it is copied. Lines starting with a hex
            // token and a space lose that token; literal lines such as "body" or "" don't match
            // and stay as sent.
            lock (peer.Received)
                return peer.Received.Select(l => Regex.IsMatch(l, "^[0-9a-f]+ ") ? l.Substring(l.IndexOf(' ') + 1) : l).ToList();
        }

        [Fact]
        public void ManagesAndListsMailboxes()
        {
            using (var peer = Peer())
            {
                Imap imap = Connect(peer);
                imap.Mailbox = "Work";
                imap.CreateMailbox();
                imap.NewMailbox = "Jobs";
                // RenameMailbox leaves Mailbox as Work, so the SUBSCRIBE and DELETE that follow
                // still name Work, as the expected lines show.
                imap.RenameMailbox();
                imap.SubscribeMailbox();
                imap.DeleteMailbox();
                var boxes = new List<string>();
                imap.OnMailboxList += (s, e) => boxes.Add(e.Mailbox + "|" + e.Separator + "|" + e.Flags);
                // "*" becomes the pattern of LIST "" *, the one listing the peer answers with
                // data.
                imap.Mailbox = "*";
                imap.ListMailboxes();
                imap.Disconnect();
                Assert.Equal(new[] { "INBOX|/|(\\HasNoChildren)", "Work|/|()" }, boxes);
                Assert.Equal(new[] { "LOGIN joe secret", "CREATE Work", "RENAME Work Jobs", "SUBSCRIBE Work", "DELETE Work", "LIST \"\" *", "LOGOUT" }, Sent(peer));
                // The first tag the client sends is 1.
                Assert.Equal("1", peer.Received[0].Split(' ')[0]);
            }
        }

        [Fact]
        public void SelectsAndSearchesTheMailbox()
        {
            using (var peer = Peer())
            {
                Imap imap = Connect(peer);
                // The peer answers SELECT only for Inbox, so this call succeeding relies on
                // Mailbox defaulting to that name.
                imap.SelectMailbox();
                Assert.Equal(3, imap.MessageCount);
                Assert.Equal(1, imap.RecentMessageCount);
                Assert.Equal("(\\Seen \\Deleted)", imap.MailboxFlags);
                var infos = new List<string>();
                imap.OnMessageInfo += (s, e) => infos.Add(e.MessageId + "|" + e.Subject + "|" + e.Size);
                imap.SearchCriteria = "FROM ann";
                // SEARCH returns 1 and 3, and the peer has FETCH FULL answers for exactly those,
                // so one OnMessageInfo per hit shows each hit is fetched in turn.
                imap.SearchMailbox();
                Assert.Equal(new[] { "1|first|120", "3|third|300" }, infos);
            }
        }

        [Fact]
        public void FetchesInfoHeadersTextAndPartRanges()
        {
            string file = Path.GetTempFileName();
            try
            {
                using (var peer = Peer())
                {
                    Imap imap = Connect(peer);
                    imap.SelectMailbox();
                    imap.MessageSet = "1";
                    imap.FetchMessageInfo();
                    Assert.Equal("first", imap.MessageSubject);
                    Assert.Equal("Ann <ann@example.org>", imap.MessageFrom);
                    Assert.Equal("<joe@example.org>", imap.MessageTo[0]);
                    // The single-part message reports its type in the server's uppercase, while
                    // the parts of message 3 below come back lowercased.
                    Assert.Equal("TEXT/PLAIN", imap.MessageContentType);
                    Assert.Equal("QUOTED-PRINTABLE", imap.MessageContentEncoding);
                    Assert.Equal("07-Feb-1994 21:52:25 -0800", imap.MessageDeliveryTime);
                    Assert.Equal("(\\Seen)", imap.MessageFlags);
                    var parts = new List<string>();
                    imap.OnMessagePart += (s, e) => parts.Add(e.PartId + "|" + e.ContentType + "|" + e.Filename + "|" + e.ContentEncoding);
                    imap.MessageSet = "3";
                    imap.FetchMessageInfo();
                    Assert.Equal(new[] { "1|text/plain||7BIT", "2|application/octet-stream|a.bin|BASE64" }, parts);
                    imap.MessageSet = "1";

                    imap.FetchMessageHeaders();
                    Assert.Equal(Headers, imap.MessageHeaders);

                    var transferred = new List<string>();
                    imap.OnTransfer += (s, e) => transferred.Add(e.Text);
                    imap.LocalFile = file;
                    imap.FetchMessageText();
                    // The stored text ends with one CRLF more than the literal held, while the
                    // file in LocalFile receives the literal bytes only.
                    Assert.Equal(Body + "\r\n", imap.MessageText);
                    Assert.Equal(new[] { Body + "\r\n" }, transferred);
                    Assert.Equal(Body, File.ReadAllText(file));

                    // Clearing LocalFile leaves the part's bytes in MessageText only.
                    imap.LocalFile = "";
                    imap.PartId = "1";
                    // StartByte and EndByte become the <0.4> origin and count of the partial
                    // fetch; the four bytes come back as "line" plus a CRLF.
                    imap.StartByte = 0;
                    imap.EndByte = 4;
                    imap.FetchMessagePart();
                    Assert.Equal("line\r\n", imap.MessageText);
                    Assert.Contains("FETCH 1 BODY[1]<0.4>", Sent(peer));
                }
            }
            finally { File.Delete(file); }
        }

        [Fact]
        public void SetsFlagsAppendsCopiesAndSendsRawCommands()
        {
            using (var peer = Peer())
            {
                Imap imap = Connect(peer);
                imap.Mailbox = "Inbox";
                imap.SelectMailbox();
                // All the STORE and COPY commands below act on this set.
                imap.MessageSet = "1:2";
                imap.MessageFlags = "\\Seen";
                imap.ResetMessageFlags();
                imap.AddMessageFlags("\\Deleted");
                // UnsetMessageFlags sends -FLAGS with \Deleted, so the flag given to
                // AddMessageFlags is what it removes; MessageFlags is set back to \Seen before
                // APPEND.
                imap.UnsetMessageFlags();
                imap.MessageText = "Subject: hi\r\n\r\nbody\r\n";
                imap.MessageFlags = "\\Seen";
                // APPEND sends mailbox, flags and the 21-byte count, then the text as separate
                // lines once the peer says "+ Ready".
                imap.AppendToMailbox();
                imap.Mailbox = "Archive";
                imap.CopyToMailbox();
                imap.ExpungeMailbox();
                imap.CloseMailbox();
                // Setting Command sends the text as it is, and LastReply then holds the tagged
                // reply.
                imap.Command = "NOOP";
                Assert.EndsWith(" OK done", imap.LastReply);
                // Skip(2) drops LOGIN and SELECT.
                Assert.Equal(new[] { "STORE 1:2 FLAGS (\\Seen)", "STORE 1:2 +FLAGS (\\Deleted)", "STORE 1:2 -FLAGS (\\Deleted)",
                    "APPEND Inbox (\\Seen) {21}", "Subject: hi", "", "body", "", "COPY 1:2 Archive", "EXPUNGE", "CLOSE", "NOOP" },
                    Sent(peer).Skip(2));
            }
        }

        [Theory]
        [InlineData("wrong", "9", "NO login failed")]
        [InlineData("secret", "9", "NO no such message")]
        [InlineData("secret", "", "BAD unknown command")]
        public void ServerRefusalsRaiseTheServersText(string password, string messageSet, string error)
        {
            using (var peer = Peer())
            {
                // All steps share one lambda because each row fails at a different step: at
                // Connect for the wrong password, at FETCH 9, or at the raw XYZZY the table
                // doesn't know.
                var ex = Assert.Throws<IPWorksException>(() =>
                {
                    Imap imap = Connect(peer, password);
                    imap.SelectMailbox();
                    if (messageSet.Length > 0) { imap.MessageSet = messageSet; imap.FetchMessageInfo(); }
                    else imap.Command = "XYZZY";
                });
                // The exception message ends with the server's text after the tag.
                Assert.EndsWith(error, ex.Message);
            }
        }
    }
}
