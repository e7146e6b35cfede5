/*
 * Builds and sends an email whose body holds a plain-text part, an HTML part and inline image
 * files. The message is nested MIME: a multipart/alternative tree holds the text and HTML parts,
 * and a multipart/related tree holds that result followed by one base64 part per image. SendMail
 * builds both trees in memory and sets the outer headers and body on the base mailer. It then runs
 * the base Mail and Quit commands. When ParseHtml is on, SetHtml feeds the markup to a parser, and
 * the internal Write and Append methods rebuild the HTML and derive the plain text. Those methods
 * also rewrite relative IMG sources as cid: references and register the files as images. ParseHtml
 * must be set before SetHtml, and SetText must come after SetHtml, because SetHtml clears the text
 * buffer.
 */
using System;
using System.IO;

namespace nsoftware.core {
internal class HtmlMailMessage : SmtpMailer {

    /// <summary>
    /// Values of mp_updati: StateReset means idle, and StateBuild means a send is in progress;
    /// ExecuteCommand uses the same values as commands.
    /// </summary>
    internal const int StateReset = 0;
    internal const int StateBuild = 1;

    private MimeMessage m_tree_attachment;
    private MimeMessage m_tree_html;
    /// <summary>
    /// m_textbuf holds the plain-text alternative and m_htmlbuf the HTML alternative; both are read
    /// only when SendMail builds the message.
    /// </summary>
    private Interop.ByteBuilder m_textbuf;
    private Interop.ByteBuilder m_htmlbuf;
    private MarkupParser m_tagAttrs;
    private ClientContext m_h;
    /// <summary>
    /// Chooses whether SetHtml stores the HTML verbatim (false) or runs it through the parser so
    /// that text and cid: references are derived (true).
    /// </summary>
    private bool mp_inlineHTML = false;
    /// <summary>
    /// Read and written under LockObject during the send, so that a second SendMail can see that
    /// one is already running.
    /// </summary>
    private int mp_updati = StateReset;
    /// <summary>
    /// Parallel lists: entry i of mp_inlineNames is the Content-ID of the file at entry i of
    /// mp_inlineFiles, and a null entry means no ID has been made yet. SetImageCount and
    /// GetOrCreateContentId keep both lists the same length.
    /// </summary>
    private Interop.ObjectList mp_inlineFiles = new Interop.ObjectList();
    private Interop.ObjectList mp_inlineNames = new Interop.ObjectList();

    public HtmlMailMessage(Object handle, Object m_p) : base(handle, m_p) {
    if (handle is ClientContext) {
    m_h = (ClientContext) handle;
    }
    m_textbuf = new Interop.ByteBuilder();
    m_htmlbuf = new Interop.ByteBuilder();
    m_tree_attachment = new MimeMessage(null, m_p);
    m_tree_html = new MimeMessage(null, m_p);
    // The parser is given this instance, which is the object whose Write and Append methods
    // rebuild the markup.
    m_tagAttrs = new EventForwarder(null, m_p, this);
    }

    /// <summary>
    /// Builds and sends the whole message synchronously, and throws if a send is already running.
    /// </summary>
    public void SendMail() {
    ExecuteCommand(StateBuild);
    }

    public void Interrupt() {
    ExecuteCommand(StateReset);
    }

    public int CurrentState() {
    return mp_updati;
    }

    public void ExecuteCommand(int p) {
    RunCommand(p);
    }

    /// <summary>
    /// Any value other than StateReset or StateBuild does nothing.
    /// </summary>
    private void RunCommand(int p) {
    if (p == StateReset) {
    CancelOperation(); }
    else if (p == StateBuild) {
    // The busy check and the state change happen under one lock, so of two concurrent sends only
    // one proceeds and the other gets error 166.
    Interop.ThreadLockHelper.AcquireLock(LockObject);
    try {
    if (mp_updati != StateReset) {
    throw new CoreException(166); }
    ResetTicks();
    mp_updati = p; }
    finally { Interop.ThreadLockHelper.ReleaseLock(LockObject); }
    try{
    m_tree_html.SetPartCount(2);
    m_tree_html.SetCharsetMode(GetCharsetMode());
    m_tree_html.SetContentType(nsoftware.core.Interop.StringValue.FromText("multipart/alternative"));
    
    // Part 0 is the plain text and part 1 the HTML, both quoted-printable; in parse mode the text
    // comes from the parsed markup.
    m_tree_html.SetPartBytes(0, HeaderCodec.GetBytes2(m_textbuf.ToByteString()));
    m_tree_html.SetPartContentType(0, nsoftware.core.Interop.StringValue.FromText("text/plain"));
    m_tree_html.SetPartEncodingIndex(0, MimeMessage.EncodingQuotedPrintable);
    
    m_tree_html.SetPartBytes(1, HeaderCodec.GetBytes2(m_htmlbuf.ToByteString()));
    m_tree_html.SetPartContentType(1, nsoftware.core.Interop.StringValue.FromText("text/html"));
    m_tree_html.SetPartEncodingIndex(1, MimeMessage.EncodingQuotedPrintable);
    
    // Both parts get the same charset parameter, for example charset "X" gives charset="X"; if the
    // charset is empty, neither part gets the parameter.
    nsoftware.core.Interop.StringValue charset = HeaderCodec.GetDecodingCharset();
    if (charset.Length() > 0) {
    m_tree_html.SetPartContentTypeParams(0, nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.FromText("charset=\""), charset), nsoftware.core.Interop.StringValue.FromText("\"")));
    m_tree_html.SetPartContentTypeParams(1, nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.FromText("charset=\""), charset), nsoftware.core.Interop.StringValue.FromText("\"")));
    }
    // Saving to memory makes GetData and GetHeader below return the encoded alternative body and
    // its headers.
    m_tree_html.Run(MimeMessage.ActionSaveMemory);
    
    // Part 0 is the alternative body and parts 1 to N are the images, so three images give four
    // parts.
    m_tree_attachment.SetPartCount(1 + GetImageCount());
    m_tree_attachment.SetContentType(nsoftware.core.Interop.StringValue.FromText("multipart/related"));
    
    m_tree_attachment.SetPartBytes(0, m_tree_html.GetData());
    // Binary encoding keeps the already-encoded alternative data from being encoded a second time.
    m_tree_attachment.SetPartEncodingIndex(0, MimeMessage.EncodingBinary);
    m_tree_attachment.SetPartHeader(0, m_tree_html.GetHeader());
    
    Interop.ByteBuilder buf = new Interop.ByteBuilder();
    // Null image entries are skipped, so their parts get no file or header.
    for (int i = 0; i < GetImageCount(); i++) {
    nsoftware.core.Interop.StringValue cur = GetImage(i);
    if (cur == null) {
    continue;
    }
    m_tree_attachment.SetPartFilePath(i + 1, cur);
    m_tree_attachment.SetPartEncodingIndex(i + 1, MimeMessage.EncodingBase64);
    buf.Resize(0);
    // The image subtype is the text after the last dot, so "logo.png" gives "Content-Type:
    // image/png".
    buf.Append(string.Concat("Content-Type: image/", cur.SubstringFrom(cur.LastIndexOfText(".") + 1)));
    // FileInfo.Name drops the directory, so a path "dir/logo.png" yields name="logo.png".
    buf.Append(nsoftware.core.Interop.StringValue.ToNativeString(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.FromText(string.Concat("; name=\"", new System.IO.FileInfo(nsoftware.core.Interop.StringValue.ToNativeString(cur)).Name, "\"")), nsoftware.core.ComponentBase.NewLine)));
    buf.Append(nsoftware.core.Interop.StringValue.ToNativeString(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.FromText("Content-Transfer-Encoding: base64"), nsoftware.core.ComponentBase.NewLine)));
    // The ID comes from the same lookup that WriteOpenTag uses for cid: references, so a rewritten
    // src and its attached part carry the same ID.
    buf.Append(nsoftware.core.Interop.StringValue.ToNativeString(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.FromText("Content-ID: <"), this.GetOrCreateContentId(i, cur)), nsoftware.core.Interop.StringValue.FromText(">")), nsoftware.core.ComponentBase.NewLine)));
    m_tree_attachment.SetPartHeader(i + 1, buf.ToByteString());
    }
    m_tree_attachment.Run(MimeMessage.ActionSaveMemory);
    // The MIME headers follow the user's own headers.
    CustomHeaders(nsoftware.core.Interop.StringValue.Concat(CustomHeaders(), m_tree_attachment.GetHeader()));
    // The preamble comes before the first MIME boundary of the body.
    nsoftware.core.Interop.StringValue boundary = nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.ComponentBase.NewLine, nsoftware.core.Interop.StringValue.FromText("This is a message encoded in MIME format.")), nsoftware.core.ComponentBase.NewLine);
    base.SetText(nsoftware.core.Interop.StringValue.Concat(boundary, nsoftware.core.MimeHeaderCodec.ToAsciiString(m_tree_attachment.GetData())));
    base.ExecuteCommand(CommandMail);
    base.ExecuteCommand(CommandQuit); }
    catch (CoreException ae) {
    // Only the first error is kept; an error already pending from the base mailer takes precedence
    // over the one caught here.
    if (PendingError == null) { PendingError = ae; }
    }
    finally { CoreException p1 = PendingError;
    m_tree_html.Run(MimeMessage.ActionReset);
    m_tree_attachment.Run(MimeMessage.ActionReset);
    base.ExecuteCommand(CommandReset);
    Interop.ThreadLockHelper.AcquireLock(LockObject);
    try { mp_updati = StateReset;
    if ((object) p1 != null) { throw new CoreException(p1); } }
    finally { Interop.ThreadLockHelper.ReleaseLock(LockObject); }
    }
    }
    }

    public int GetImageCount() {
    return mp_inlineFiles.Count();
    }

    /// <summary>
    /// Resizes both lists together so that file and Content-ID indexes stay aligned.
    /// </summary>
    public void SetImageCount(int i) {
    mp_inlineFiles.SetCount(i);
    mp_inlineNames.SetCount(i);
    }

    /// <summary>
    /// Any failure reading the list, such as an index outside the count, is reported as error 301;
    /// the same applies to the other indexed accessors.
    /// </summary>
    public nsoftware.core.Interop.StringValue GetContentId(int i) {
    nsoftware.core.Interop.StringValue ret_val;
    try {
    ret_val = (nsoftware.core.Interop.StringValue) (mp_inlineNames.ItemAt(i));
    } catch (System.Exception) { throw new CoreException(301); }
    return ret_val;
    }

    public void SetContentId(int i, nsoftware.core.Interop.StringValue s) {
    try {
    mp_inlineNames.SetAt(i, s);
    } catch (System.Exception) { throw new CoreException(301); }
    }

    public nsoftware.core.Interop.StringValue GetImage(int i) {
    nsoftware.core.Interop.StringValue ret_val;
    try {
    ret_val = (nsoftware.core.Interop.StringValue) (mp_inlineFiles.ItemAt(i));
    } catch (System.Exception) { throw new CoreException(301); }
    return ret_val;
    }

    public void SetImage(int i, nsoftware.core.Interop.StringValue s) {
    try {
    mp_inlineFiles.SetAt(i, s);
    } catch (System.Exception) { throw new CoreException(301); }
    }

    public nsoftware.core.Interop.StringValue GetHtml() {
    return m_htmlbuf.ToByteString();
    }

    /// <summary>
    /// Clears both buffers and resets the parser before loading, so a text set earlier is lost. In
    /// parse mode, VerifyNoOpenElements runs even when html is null.
    /// </summary>
    public void SetHtml(nsoftware.core.Interop.StringValue html) {
    m_tagAttrs.ResetParser();
    m_textbuf.Resize(0);
    m_htmlbuf.Resize(0);
    if (!mp_inlineHTML) {
    if (html != null) {
    m_htmlbuf.Append(nsoftware.core.Interop.StringValue.ToNativeString(html)); }
    }
    else {
    if (html != null) {
    m_tagAttrs.FeedText(html); }
    m_tagAttrs.VerifyNoOpenElements();
    }
    }

    public nsoftware.core.Interop.StringValue BodyText() {
    return m_textbuf.ToByteString();
    }

    /// <summary>
    /// A null text leaves the plain-text alternative empty.
    /// </summary>
    public void SetText(nsoftware.core.Interop.StringValue text) {
    m_textbuf.Resize(0);
    if (text != null) {
    m_textbuf.Append(nsoftware.core.Interop.StringValue.ToNativeString(text)); }
    }

    public bool GetParseHtml() {
    return mp_inlineHTML;
    }

    public void SetParseHtml(bool inlineHTML) {
    mp_inlineHTML = inlineHTML;
    }

    public override void NotifyError(CoreException e) {
    if (m_h != null) {
    m_h.FireError(e.GetCode(), e.GetDescription()); }
    }

    public override void OnProgress(int direction, nsoftware.core.Interop.StringValue s) {
    if (m_h != null) {
    m_h.FireProgress(direction, s); }
    }

    public override void OnDataStart() {
    if (m_h != null) {
    m_h.FireDataStart(); }
    }

    /// <summary>
    /// Packet events are suppressed once an error is pending, and the packet data itself is not
    /// passed on.
    /// </summary>
    public override void OnPacket(int direction, byte[] data) {
    if (m_h != null) {
    if (PendingError == null)
    m_h.FirePacket(direction); }
    }

    public override void OnDataEnd() {
    if (m_h != null) {
    m_h.FireDataEnd(); }
    }

    /// <summary>
    /// Collapses each whitespace run to one space in the plain text, also across calls when the
    /// buffer already ends in a space or newline. For example, "a \t\nb" adds "a b". The HTML
    /// buffer receives s unchanged.
    /// </summary>
    internal void AppendCollapsedText(nsoftware.core.Interop.StringValue s) {
    bool lastWS = false;
    if (m_textbuf.Length() > 0) {
    char ch = m_textbuf.CharAt(m_textbuf.Length() - 1);
    if (ch == ' ' || ch == '\n') { lastWS = true; }
    }

    for (int i = 0; i < s.Length(); i++) {
    switch (s.CharAt(i)) {
    case '\n':
    case '\t':
    case '\r':
    case ' ' :
    if (lastWS)
    continue;
    m_textbuf.Append(' ');
    lastWS = true;
    break;
    default:
    m_textbuf.Append(s.CharAt(i));
    lastWS = false;
    break;
    }
    }
    m_htmlbuf.Append(nsoftware.core.Interop.StringValue.ToNativeString(s));
    }

    internal void OnAttribute(nsoftware.core.Interop.StringValue name, nsoftware.core.Interop.StringValue value) {
    }

    internal void OnTextNode(nsoftware.core.Interop.StringValue text) {
    }

    /// <summary>
    /// Adds only a separating space to the plain text, and only when the text doesn't already end
    /// in a space or newline; s itself goes to the HTML buffer alone.
    /// </summary>
    internal void AppendTextSegment(nsoftware.core.Interop.StringValue s) {
    if (m_textbuf.Length() > 0) {
    char ch = m_textbuf.CharAt(m_textbuf.Length() - 1);
    if (ch != ' ' && ch != '\n') { m_textbuf.Append(' '); }
    }
    m_htmlbuf.Append(nsoftware.core.Interop.StringValue.ToNativeString(s));
    }

    /// <summary>
    /// For one of the five known names, writes the replacement character at index 0 and cuts output
    /// to one character; nbsp becomes an ordinary space. An unknown name leaves output untouched.
    /// </summary>
    internal void DecodeEntity(nsoftware.core.Interop.StringValue entity, nsoftware.core.Interop.ByteBuilder output) {
    if (entity.EqualsIgnoreCase("lt")) output.SetCharAt(0, '<');
    else if (entity.EqualsIgnoreCase("gt")) output.SetCharAt(0, '>');
    else if (entity.EqualsIgnoreCase("amp")) output.SetCharAt(0, '&');
    else if (entity.EqualsIgnoreCase("nbsp")) output.SetCharAt(0, ' ');
    else if (entity.EqualsIgnoreCase("quot")) output.SetCharAt(0, '"');
    else
    return;
    output.Resize(1);
    }

    /// <summary>
    /// An index of -1 means look the file up by name; a name not found is appended to both lists. A
    /// cached ID is reused, and otherwise one is built from fname by keeping letters and digits and
    /// passing every other character to the int overload of Append, then stored.
    /// </summary>
    private nsoftware.core.Interop.StringValue GetOrCreateContentId(int fidx, nsoftware.core.Interop.StringValue fname) {
    if (fidx == -1) {
    fidx = mp_inlineFiles.IndexOfItem(fname);
    }
    if (fidx == -1) {
    fidx = mp_inlineFiles.Count();
    mp_inlineFiles.Add(fname);
    mp_inlineNames.Add(null);
    }
    nsoftware.core.Interop.StringValue retVal = (nsoftware.core.Interop.StringValue)mp_inlineNames.ItemAt(fidx);
    if (retVal == null) {
    Interop.ByteBuilder bufRetVal = new Interop.ByteBuilder();
    for (int i = 0; i < fname.Length(); i++) {
    char ch = fname.CharAt(i);
    if (char.IsLetterOrDigit(ch)) {
    bufRetVal.Append(ch);
    }
    else { bufRetVal.Append((int)ch); }
    }
    retVal = bufRetVal.ToByteString();
    mp_inlineNames.SetAt(fidx, retVal);
    }
    return retVal;
    }

    /// <summary>
    /// Rebuilds the tag from type and the parser's attributes, which are numbered from 1; an
    /// attribute with an empty value is written without =. An IMG SRC without "://" is treated as a
    /// local file. For example, src="logo.png" becomes src="cid:" plus its ID, and the file is
    /// registered so that SendMail attaches it.
    /// </summary>
    internal void WriteOpenTag(nsoftware.core.Interop.StringValue tag, nsoftware.core.Interop.StringValue tagName, nsoftware.core.Interop.StringValue type, bool is_proc_open) {
    m_htmlbuf.Append(nsoftware.core.Interop.StringValue.ToNativeString(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.FromText("<"), type)));
    for (int i = 1; i <= m_tagAttrs.GetAttributeCount(); i++) {
    nsoftware.core.Interop.StringValue tagAttrName = m_tagAttrs.GetAttributeLocalName(i);
    m_htmlbuf.Append(nsoftware.core.Interop.StringValue.ToNativeString(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.FromText(" "), tagAttrName)));
    nsoftware.core.Interop.StringValue tagAttrValue = m_tagAttrs.GetAttributeValueAt(i);
    if (tagAttrValue.Length() > 0) {
    m_htmlbuf.Append("=\"");
    if (type.EqualsIgnoreCase("IMG") && tagAttrName.EqualsIgnoreCase("SRC") && tagAttrValue.IndexOfText("://") == -1) {
    m_htmlbuf.Append(nsoftware.core.Interop.StringValue.ToNativeString(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.FromText("cid:"), this.GetOrCreateContentId(-1, tagAttrValue))));
    }
    else {
    m_htmlbuf.Append(nsoftware.core.Interop.StringValue.ToNativeString(tagAttrValue));
    }
    m_htmlbuf.Append("\"");
    }
    }
    m_htmlbuf.Append(">");
    // P adds a blank line to the plain text; the listed block tags and H1-H6 add one line break.
    if (type.EqualsIgnoreCase("P")) m_textbuf.Append(nsoftware.core.Interop.StringValue.ToNativeString(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.ComponentBase.NewLine, nsoftware.core.ComponentBase.NewLine)));
    else if (type.EqualsIgnoreCase("BR") || type.EqualsIgnoreCase("LI") || type.EqualsIgnoreCase("DT") || type.EqualsIgnoreCase("DD")
    || type.EqualsIgnoreCase("UL") || (type.Length() == 2 && char.ToUpperInvariant(type.CharAt(0)) == 'H' && char.IsDigit(type.CharAt(1))))
    m_textbuf.Append(nsoftware.core.Interop.StringValue.ToNativeString(nsoftware.core.ComponentBase.NewLine));
    }

    /// <summary>
    /// Closing tags go to the HTML only and add nothing to the plain text.
    /// </summary>
    internal void WriteCloseTag(nsoftware.core.Interop.StringValue tag, nsoftware.core.Interop.StringValue tagName, nsoftware.core.Interop.StringValue type, bool is_proc_open) {
    m_htmlbuf.Append(nsoftware.core.Interop.StringValue.ToNativeString(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.FromText("</"), type), nsoftware.core.Interop.StringValue.FromText(">"))));
    }

    /// <summary>
    /// Processing instructions, comments, CDATA sections and declarations below are rebuilt into
    /// the HTML only.
    /// </summary>
    internal void WriteProcessingInstruction(nsoftware.core.Interop.StringValue tag) {
    m_htmlbuf.Append(nsoftware.core.Interop.StringValue.ToNativeString(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.FromText("<?"), tag), nsoftware.core.Interop.StringValue.FromText(">"))));
    }

    internal void WriteComment(nsoftware.core.Interop.StringValue data) {
    m_htmlbuf.Append(nsoftware.core.Interop.StringValue.ToNativeString(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.FromText("<!--"), data), nsoftware.core.Interop.StringValue.FromText("-->"))));
    }

    internal void WriteCData(nsoftware.core.Interop.StringValue focusType, nsoftware.core.Interop.StringValue data) {
    m_htmlbuf.Append(nsoftware.core.Interop.StringValue.ToNativeString(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.FromText("<![ "), focusType), nsoftware.core.Interop.StringValue.FromText(" [")), data), nsoftware.core.Interop.StringValue.FromText("]]>"))));
    }

    /// <summary>
    /// Writes the tag text between "&lt;!" and "&gt;", as used for declarations such as a doctype.
    /// </summary>
    internal void ExtractBody(nsoftware.core.Interop.StringValue tag) {
    m_htmlbuf.Append(nsoftware.core.Interop.StringValue.ToNativeString(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.Concat(nsoftware.core.Interop.StringValue.FromText("<!"), tag), nsoftware.core.Interop.StringValue.FromText(">"))));
    }
}
}
