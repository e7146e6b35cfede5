/*
 * Tests the Ldap component against a directory peer scripted here in raw BER. T, S and Result
 * build the peer's answers, ReadElement pulls one whole request off the peer's stream, and Render
 * turns it into compact text. Directory ties these together: it records each rendered request and
 * picks an answer by the request's operation tag. Client, Wait and Bind give each test a bound
 * connection whose OnResult and OnSearchComplete events append to a results list. Tests wait on
 * that list's count, then compare results[1] and requests[1], the operation after the bind.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using nsoftware.IPWorks;
using Xunit;

namespace nsoftware.Tests
{
    public class LdapTests : ComponentTest
    {
        // BER for the peer's answers.
        static byte[] T(int tag, params byte[][] parts)
        {
            var c = parts.SelectMany(p => p).ToArray();
            // Uses the short-form length for fewer than 128 content bytes, else 0x81 and one
            // length byte; a length of 200 gives 81 c8.
            var len = c.Length < 128 ? new[] { (byte)c.Length } : new[] { (byte)0x81, (byte)c.Length };
            return new[] { (byte)tag }.Concat(len).Concat(c).ToArray();
        }
        static byte[] S(int tag, string text) { return T(tag, Encoding.UTF8.GetBytes(text)); }
        static byte[] Result(int id, int op, int code, string text = "")
        {
            // An LDAPResult answer: outer SEQUENCE, a one-byte message id, then the operation tag
            // wrapping the ENUMERATED result code, an empty matched DN and the diagnostic text.
            return T(0x30, T(2, new[] { (byte)id }), T(op, T(0x0a, new[] { (byte)code }), S(4, ""), S(4, text)));
        }

        // Reads one BER element; a length running past the data fails the test.
        static byte[] ReadElement(DirPeer peer)
        {
            var head = peer.Read(2);
            // Fewer than two bytes means the connection ended, and the null stops the peer's loop.
            if (head.Length < 2) return null;
            int len = head[1], n = 0;
            var extra = new byte[0];
            // Long form: the low 7 bits count the length bytes that follow, read big-endian; 0x82
            // followed by 01 2c gives 300.
            if ((len & 0x80) != 0) { n = len & 0x7f; extra = peer.Read(n); len = extra.Aggregate(0, (a, b) => a << 8 | b); }
            var body = peer.Read(len);
            Assert.Equal(len, body.Length);
            return head.Concat(extra).Concat(body).ToArray();
        }

        // Renders BER as text: tag{children} for constructed, tag:'text' or tag:hex for primitive.
        static string Render(byte[] d, ref int i)
        {
            int tag = d[i++], len = d[i++];
            // The same length rules as ReadElement, applied inside a buffer so nested elements can
            // be walked.
            if ((len & 0x80) != 0) { int n = len & 0x7f; len = 0; while (n-- > 0) len = len << 8 | d[i++]; }
            int end = i + len;
            Assert.True(end <= d.Length, "length past the data");
            string s = tag.ToString("x2");
            // Bit 0x20 marks a constructed element, whose children are rendered in turn and must
            // end exactly at its length.
            if ((tag & 0x20) != 0)
            {
                var parts = new List<string>();
                while (i < end) parts.Add(Render(d, ref i));
                Assert.Equal(end, i);
                return s + "{" + string.Join(" ", parts) + "}";
            }
            var v = d.Skip(i).Take(len).ToArray();
            i = end;
            // Printable values show as quoted text, except under tags 1, 2, 0x0a and 0x50; those
            // carry numbers and show as hex even when their bytes are printable.
            bool text = v.Length > 0 && v.All(b => b >= 0x20 && b < 0x7f) && new[] { 1, 2, 0x0a, 0x50 }.All(t => t != tag);
            return s + ":" + (text ? "'" + Encoding.ASCII.GetString(v) + "'" : string.Concat(v.Select(b => b.ToString("x2"))));
        }

        // A directory peer: records each request rendered, answers by its operation.
        static DirPeer Directory(List<string> requests, int bindCode = 0)
        {
            return new DirPeer(p =>
            {
                for (byte[] m; (m = ReadElement(p)) != null;)
                {
                    int i = 0;
                    lock (requests) requests.Add(Render(m, ref i));
                    // o skips the outer tag and length, and the message id INTEGER follows, so
                    // m[o+2] is its one-byte value and m[o+3] the operation tag. Example: 30 0c 02
                    // 01 05 60 gives o = 2, id 5, op 0x60.
                    int o = 2 + ((m[1] & 0x80) != 0 ? m[1] & 0x7f : 0), id = m[o + 2], op = m[o + 3];
                    switch (op)
                    {
                        // A bind fails with any non-zero bindCode, and code 49 also brings a
                        // diagnostic text.
                        case 0x60: p.SendBytes(Result(id, 0x61, bindCode, bindCode == 49 ? "bad password" : "")); break;
                        case 0x63:
                            // A search gets two entries and then a done result with code 0.
                            p.SendBytes(T(0x30, T(2, new[] { (byte)id }), T(0x64, S(4, "cn=a,dc=x"), T(0x30,
                                T(0x30, S(4, "cn"), T(0x31, S(4, "a"))),
                                T(0x30, S(4, "mail"), T(0x31, S(4, "a@x"), S(4, "b@x")))))));
                            // A types-only answer: an attribute with an empty value set.
                            p.SendBytes(T(0x30, T(2, new[] { (byte)id }), T(0x64, S(4, "cn=b,dc=x"), T(0x30, T(0x30, S(4, "cn"), T(0x31))))));
                            p.SendBytes(Result(id, 0x65, 0));
                            break;
                        // An unbind ends the peer's loop without an answer.
                        case 0x42: return;
                        // An abandon gets no answer.
                        case 0x50: break;
                        // A compare is always answered with result code 6.
                        case 0x6e: p.SendBytes(Result(id, 0x6f, 6)); break;
                        // Any other request gets a result whose tag is the request tag plus one,
                        // forced constructed: add 0x68 gives 0x69, and the primitive delete 0x4a
                        // gives 0x4b with bit 0x20 set, which is 0x6b.
                        default: p.SendBytes(Result(id, op + 1 & 0xdf | 0x20, 0)); break;
                    }
                }
            });
        }

        static Ldap Client(DirPeer peer, List<string> results)
        {
            var ldap = new Ldap { ServerName = "127.0.0.1", ServerPort = peer.Port, Timeout = 5, LDAPVersion = 3 };
            // Each result reads "id code description"; an empty diagnostic comes out as a
            // bracketed word, such as "[ok]" and "[true]" in the tests below.
            ldap.OnResult += (s, e) => { lock (results) results.Add(e.MessageId + " " + e.ResultCode + " " + e.Description); };
            ldap.OnSearchComplete += (s, e) => { lock (results) results.Add(e.MessageId + " done " + e.ResultCode); };
            return ldap;
        }

        static void Wait(Ldap ldap, Func<bool> done)
        {
            var until = DateTime.Now.AddSeconds(5);
            // Calls DoEvents between checks until done holds or five seconds pass, then fails if
            // done still does not hold.
            while (!done() && DateTime.Now < until) { ldap.DoEvents(); Thread.Sleep(10); }
            Assert.True(done(), "no answer in time");
        }

        static void Bind(Ldap ldap, List<string> results, string password = "secret")
        {
            ldap.DN = "cn=admin,dc=x";
            ldap.Password = password;
            ldap.Bind();
            // Counts results from zero, so Bind must be the first operation on a fresh list.
            Wait(ldap, () => results.Count == 1);
        }

        [Fact]
        public void BindsAbandonsAndUnbinds()
        {
            var requests = new List<string>();
            var results = new List<string>();
            using (var peer = Directory(requests))
            {
                var ldap = Client(peer, results);
                Bind(ldap, results);
                Assert.Equal("1 0 [ok]", results[0]);
                Assert.True(ldap.Connected);
                ldap.AbandonMessageId = 1;
                ldap.Abandon();
                ldap.Unbind();
                peer.Finish();
                Assert.False(ldap.Connected);
                // Message ids go 1, 2, 3; the abandon request carries id 1 from AbandonMessageId,
                // and the unbind is an empty 0x42.
                Assert.Equal(new[] { "30{02:01 60{02:03 04:'cn=admin,dc=x' 80:'secret'}}", "30{02:02 50:01}", "30{02:03 42:}" }, requests);
            }
        }

        [Fact]
        public void SearchesWithFilterScopeAndAttributes()
        {
            var requests = new List<string>();
            var results = new List<string>();
            var entries = new List<string>();
            using (var peer = Directory(requests))
            {
                var ldap = Client(peer, results);
                Bind(ldap, results);
                ldap.OnSearchResult += (s, e) =>
                {
                    // A second value of an attribute shows up as its own row with an empty type,
                    // which gives "=b@x" below; an attribute with no values shows one empty value.
                    var attrs = Enumerable.Range(0, ldap.AttrCount).Select(k => ldap.AttrType[k] + "=" + ldap.AttrValue[k]);
                    entries.Add(e.DN + ": " + string.Join(",", attrs));
                };
                ldap.DN = "dc=x";
                ldap.SearchScope = LdapSearchScopes.ssSingleLevel;
                ldap.SearchFilter = "(&(cn=*a*)(mail=*))";
                // SearchReturnValues set to false is sent as typesOnly true, the 01:ff in the
                // request.
                ldap.SearchReturnValues = false;
                ldap.AttrCount = 2;
                ldap.AttrType[0] = "cn";
                ldap.AttrType[1] = "mail";
                ldap.Search();
                Wait(ldap, () => results.Count == 2);
                Assert.Equal("2 done 0", results[1]);
                Assert.Equal(new[] { "cn=a,dc=x: cn=a,mail=a@x,=b@x", "cn=b,dc=x: cn=" }, entries);
                // After the base DN come scope 1 for single level, aliases 0, size and time limits
                // 0, typesOnly, the filter and the attribute list; (cn=*a*) becomes a substring
                // filter with one any part, 81.
                Assert.Equal("30{02:02 63{04:'dc=x' 0a:01 0a:00 02:00 02:00 01:ff a0{a4{04:'cn' 30{81:'a'}} 87:'mail'} 30{04:'cn' 04:'mail'}}}", requests[1]);
            }
        }

        [Theory]
        [InlineData("(cn=*abc)", "a4{04:'cn' 30{82:'abc'}}")]
        [InlineData("(cn=ab*c*)", "a4{04:'cn' 30{80:'ab' 81:'c'}}")]
        [InlineData("(!(cn>=m))", "a2{a5{04:'cn' 04:'m'}}")]
        public void EncodesFilters(string filter, string expected)
        {
            var requests = new List<string>();
            var results = new List<string>();
            using (var peer = Directory(requests))
            {
                var ldap = Client(peer, results);
                Bind(ldap, results);
                ldap.SearchFilter = filter;
                ldap.Search();
                Wait(ldap, () => results.Count == 2);
                // Only the filter changes, so it sits between typesOnly 01:00 and an empty
                // attribute list 30{}; substring parts are 80 initial, 81 any and 82 final.
                Assert.Contains(" 01:00 " + expected + " 30{}", requests[1]);
            }
        }

        [Theory]
        [InlineData("add", "68{04:'cn=a,dc=x' 30{30{04:'objectClass' 31{04:'person' 04:'top'}} 30{04:'sn' 31{04:'Smith'}}}}", "2 0 [ok]")]
        [InlineData("modify", "66{04:'cn=a,dc=x' 30{30{0a:02 30{04:'objectClass' 31{04:'person' 04:'top'}}} 30{0a:01 30{04:'sn' 31{04:'Smith'}}}}}", "2 0 [ok]")]
        [InlineData("delete", "4a:'cn=a,dc=x'", "2 0 [ok]")]
        [InlineData("rename", "6c{04:'cn=a,dc=x' 04:'cn=b' 01:ff}", "2 0 [ok]")]
        [InlineData("compare", "6e{04:'cn=a,dc=x' 30{04:'objectClass' 04:'person'}}", "2 6 [true]")]
        public void UpdatesEntries(string job, string expected, string result)
        {
            var requests = new List<string>();
            var results = new List<string>();
            using (var peer = Directory(requests))
            {
                var ldap = Client(peer, results);
                Bind(ldap, results);
                ldap.DN = "cn=a,dc=x";
                // Every job gets the same three rows; row 1 has no type, so its value joins
                // objectClass, as the 31{person top} sets show.
                ldap.AttrCount = 3;
                ldap.AttrType[0] = "objectClass";
                ldap.AttrValue[0] = "person";
                ldap.AttrValue[1] = "top";
                ldap.AttrType[2] = "sn";
                ldap.AttrValue[2] = "Smith";
                // In the modify request these come out as operation 2 for replace and 1 for
                // delete.
                ldap.AttrModOp[0] = LdapAttrModOps.amoReplace;
                ldap.AttrModOp[2] = LdapAttrModOps.amoDelete;
                ldap.NewRDN = "cn=b";
                switch (job)
                {
                    case "add": ldap.Add(); break;
                    case "modify": ldap.Modify(); break;
                    case "delete": ldap.Delete(); break;
                    case "rename": ldap.ModifyRDN(); break;
                    // Each call reads only the fields it needs: delete sends just the DN, rename
                    // sends the DN, NewRDN and 01:ff, and compare sends the first type and value.
                    case "compare": ldap.Compare(); break;
                }
                Wait(ldap, () => results.Count == 2);
                Assert.Equal(result, results[1]);
                // requests[0] is the bind, so the job's request comes second, with message id 2.
                Assert.Equal("30{02:02 " + expected + "}", requests[1]);
            }
        }

        [Fact]
        public void ResultCodeOtherThanZeroReachesOnResult()
        {
            var requests = new List<string>();
            var results = new List<string>();
            using (var peer = Directory(requests, 49))
            {
                var ldap = Client(peer, results);
                Bind(ldap, results, "wrong");
                // A non-zero code reaches OnResult with the peer's text and is also left in
                // ResultCode and ResultDescription.
                Assert.Equal("1 49 bad password", results[0]);
                Assert.Equal(49, ldap.ResultCode);
                Assert.Equal("bad password", ldap.ResultDescription);
            }
        }
    }
}
