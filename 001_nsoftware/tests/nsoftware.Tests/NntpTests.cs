/*
 * Drives the Nntp client against a scripted news peer on loopback. News builds a DirPeer whose
 * handler sends a greeting, then reads command lines, switches on the first word and sends canned
 * replies until QUIT or the connection ends. Client points an Nntp at that peer with a 5-second
 * timeout. Each test hooks events and runs commands. It then checks both what the events reported
 * and peer.Received, the command lines the peer got, in order.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class NntpTests : ComponentTest
    {
        // A news peer with two groups (misc.test holds articles 1-3); every multi-line reply goes
        // out in one write. POST bodies are kept in Posted.
        static DirPeer News(List<string> posted = null)
        {
            return new DirPeer(s =>
            {
                s.Send("200 news.test ready");
                // ReadLine returning null means the client closed the connection, which ends the
                // handler.
                for (string line; (line = s.ReadLine()) != null;)
                {
                    string[] w = line.Split(' ');
                    switch (w[0])
                    {
                        // USER always gets 381; PASS succeeds only when its argument is "secret",
                        // so the "wrong" password in ErrorRepliesThrow gets 481.
                        case "AUTHINFO": s.Send(w[1] == "USER" ? "381 more" : w[2] == "secret" ? "281 ok" : "481 rejected"); break;
                        // Each LIST line is group, last, first, posting flag; "alt.quiet 0 1 n"
                        // therefore reports articles 1-0 and CanPost False.
                        case "LIST": s.Send("215 groups\r\nmisc.test 3 1 y\r\nalt.quiet 0 1 n\r\n."); break;
                        case "NEWGROUPS": s.Send("231 new\r\nalt.quiet 0 1 n\r\n."); break;
                        case "GROUP": s.Send(w[1] == "misc.test" ? "211 3 1 3 misc.test" : "411 no such group"); break;
                        // XOVER fields are tab-separated: number, subject, from, date, message id,
                        // references, size, lines; article 1 has an empty references field.
                        case "XOVER": s.Send("224 overview\r\n1\tHello\tann@x.test\t1 Jan 2024\t<1@x>\t\t120\t4\r\n2\tRe: Hello\tbob@x.test\t2 Jan 2024\t<2@x>\t<1@x>\t90\t2\r\n."); break;
                        case "XPAT": s.Send("221 matches\r\n1 Hello\r\n2 Re: Hello\r\n."); break;
                        // "..dot line" is dot-stuffed on the wire, and the client is expected to
                        // hand it back as ".dot line".
                        case "ARTICLE": s.Send("220 1 <1@x>\r\nFrom: ann@x.test\r\nSubject: Hello\r\n\r\nline one\r\n..dot line\r\n."); break;
                        case "HEAD": s.Send("221 1 <1@x>\r\nFrom: ann@x.test\r\nSubject: \u001b$BF|K\\8l\r\n."); break;
                        case "BODY": s.Send("222 1 <1@x>\r\nline one\r\n."); break;
                        case "MODE": s.Send("200 reader"); break;
                        // POST needs a non-null posted list; News() without one would throw here.
                        case "POST":
                            s.Send("340 send it");
                            while ((line = s.ReadLine()) != "." && line != null) posted.Add(line);
                            s.Send("240 posted");
                            break;
                        // Returning after the 205 reply ends the handler, so QUIT is the last
                        // command the peer records.
                        case "QUIT": s.Send("205 bye"); return;
                        default: s.Send("500 what?"); break;
                    }
                }
            });
        }

        static Nntp Client(DirPeer peer)
        {
            return new Nntp { NewsServer = "127.0.0.1", NewsPort = peer.Port, Timeout = 5 };
        }

        [Fact]
        public void LogsInAndOut()
        {
            using (var peer = News())
            {
                var news = Client(peer);
                var trail = new List<string>();
                // The trail entry "0 AUTHINFO PASS ********" shows the logged password masked,
                // while peer.Received gets the real one.
                news.OnPITrail += (s, e) => trail.Add(e.Direction + " " + e.Message);
                news.User = "ann";
                news.Password = "secret";
                // With User and Password set, Connect sends AUTHINFO USER and then AUTHINFO PASS,
                // so LastReply afterwards is the 281 from PASS.
                news.Connect();
                Assert.True(news.Connected);
                Assert.Equal("281 ok", news.LastReply);
                Assert.Contains("0 AUTHINFO PASS ********", trail);
                // Setting Command sends the text as one raw line, and the reply lands in
                // LastReply.
                news.Command = "MODE READER";
                Assert.Equal("200 reader", news.LastReply);
                news.Disconnect();
                peer.Finish();
                Assert.Equal(new[] { "AUTHINFO USER ann", "AUTHINFO PASS secret", "MODE READER", "QUIT" }, peer.Received);
            }
        }

        [Fact]
        public void ListsGroupsAndNewGroups()
        {
            using (var peer = News())
            {
                var news = Client(peer);
                var groups = new List<string>();
                news.OnGroupList += (s, e) => groups.Add(e.Group + " " + e.FirstArticle + "-" + e.LastArticle + " " + e.CanPost);
                news.ListGroups();
                Assert.Equal(new[] { "misc.test 1-3 True", "alt.quiet 1-0 False" }, groups);
                groups.Clear();
                // CheckDate is passed unchanged as the NEWGROUPS arguments.
                news.CheckDate = "240101 000000";
                news.ListNewGroups();
                Assert.Equal(new[] { "alt.quiet 1-0 False" }, groups);
                Assert.Contains("NEWGROUPS 240101 000000", peer.Received);
            }
        }

        [Fact]
        public void SelectsAGroupOverviewsAndSearches()
        {
            using (var peer = News())
            {
                var news = Client(peer);
                // Setting CurrentGroup sends GROUP; the reply "211 3 1 3" fills count 3, first 1
                // and last 3.
                news.CurrentGroup = "misc.test";
                Assert.Equal(new[] { 3, 1, 3 }, new[] { news.ArticleCount, news.FirstArticle, news.LastArticle });
                var overview = new List<string>();
                news.OnGroupOverview += (s, e) => overview.Add(e.ArticleNumber + "|" + e.Subject + "|" + e.From + "|" + e.References + "|" + e.ArticleSize + "|" + e.ArticleLines);
                news.OverviewRange = "1-2";
                news.GroupOverview();
                Assert.Equal(new[] { "1|Hello|ann@x.test||120|4", "2|Re: Hello|bob@x.test|<1@x>|90|2" }, overview);
                var found = new List<string>();
                news.OnGroupSearch += (s, e) => found.Add(e.ArticleNumber + " " + e.Header);
                news.SearchHeader = "Subject";
                news.SearchRange = "1-3";
                news.SearchPattern = "*Hello*";
                // The arguments go out as XPAT header, range, pattern, in that order.
                news.GroupSearch();
                Assert.Equal(new[] { "1 Hello", "2 Re: Hello" }, found);
                Assert.Equal(new[] { "GROUP misc.test", "XOVER 1-2", "XPAT Subject 1-3 *Hello*" }, peer.Received);
            }
        }

        [Fact]
        public void FetchesAnArticleItsHeadersAndBody()
        {
            using (var peer = News())
            {
                var news = Client(peer);
                var headers = new List<string>();
                var text = new StringBuilder();
                int starts = 0, ends = 0;
                news.OnHeader += (s, e) => headers.Add(e.Field + ": " + e.Value);
                news.OnStartTransfer += (s, e) => starts++;
                news.OnTransfer += (s, e) => text.Append(e.Text + (e.EOL ? "\n" : ""));
                news.OnEndTransfer += (s, e) => ends++;
                news.CurrentArticle = "1";
                news.FetchArticle();
                Assert.Equal(new[] { "From: ann@x.test", "Subject: Hello" }, headers);
                // Transfer events carry only body lines, with headers going to OnHeader, while
                // ArticleText keeps the body with CRLF endings and the dot-stuffing removed.
                Assert.Equal("line one\n.dot line\n", text.ToString());
                Assert.Equal("line one\r\n.dot line\r\n", news.ArticleText);
                Assert.Equal(new[] { 1, 1 }, new[] { starts, ends });
                headers.Clear();
                // The subject is ISO-2022-JP text with no return to ASCII at its end.
                news.CharsetMode = 1;
                news.FetchArticleHeaders();
                Assert.Equal(2, headers.Count);
                Assert.Equal("Subject: 日本語", headers[1]);
                news.FetchArticleBody();
                Assert.Equal("line one\r\n", news.ArticleText);
                // Only one start/end pair is added across the HEAD and BODY fetches together.
                Assert.Equal(new[] { 2, 2 }, new[] { starts, ends });
                Assert.Equal(new[] { "ARTICLE 1", "HEAD 1", "BODY 1" }, peer.Received);
            }
        }

        [Fact]
        public void PostsAnArticleWithAnAttachedFile()
        {
            var posted = new List<string>();
            string file = Path.GetTempFileName();
            File.WriteAllText(file, "from the file\r\n.hidden\r\n");
            try
            {
                using (var peer = News(posted))
                {
                    var news = Client(peer);
                    news.From = "ann@x.test";
                    news.Subject = "Hi all";
                    news.Newsgroups = "misc.test";
                    // Both ".second" in ArticleText and ".hidden" in the attached file must reach
                    // the peer as "..second" and "..hidden". The headers go out as From, Subject,
                    // Newsgroups, followed by a blank line.
                    news.ArticleText = "first\r\n.second\r\n";
                    news.AttachedFile = file;
                    news.PostArticle();
                    Assert.Equal("240 posted", news.LastReply);
                    Assert.Equal(new[] { "From: ann@x.test", "Subject: Hi all", "Newsgroups: misc.test", "",
                        "first", "..second", "from the file", "..hidden", "" }, posted);
                }
            }
            finally { File.Delete(file); }
        }

        [Theory]
        [InlineData("group")]
        [InlineData("login")]
        public void ErrorRepliesThrow(string where)
        {
            using (var peer = News())
            {
                var news = Client(peer);
                var ex = Assert.Throws<IPWorksException>(() =>
                {
                    if (where == "group") news.CurrentGroup = "no.such";
                    else { news.User = "ann"; news.Password = "wrong"; news.Connect(); }
                });
                // A 411 reply to GROUP and a 481 reply at login both surface as code 181 with the
                // server's reply text in Message.
                Assert.Equal(181, ex.Code);
                Assert.Contains(where == "group" ? "411 no such group" : "481 rejected", ex.Message);
            }
        }
    }
}
