/*
 * Implements an NNTP client on top of the inherited connection. Public methods and property
 * setters funnel into PerformOperation. That method serializes work under LockObject, logs in when
 * not connected, sends a command through ReadLines and, for listings and articles, blocks in
 * ReceiveUntilDone. Incoming lines arrive separately in NotifyData, which routes them by
 * receiveState to header, body or per-line parsers, raises events and sets receiveState back to
 * idle to end the wait. An operation's CoreException is kept in PendingError, which silences all
 * events but errors, and is rethrown when the operation finishes. Posting builds a header block
 * from the article properties, then sends the dot-stuffed body and an optional file.
 */
using System;
using System.Threading;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.core {
/// <summary>
///  NNTP client engine: connects to a news server, reads groups, overviews and articles, and posts articles.
/// </summary>
class NntpClient : ConnectionBase {

    // Operations

    internal const int CancelOperation2 = 0;
    /// <summary>
    /// Operation codes passed to Perform. Zero doubles as the idle value of currentOperation;
    /// Cancel never occupies it because PerformOperation handles code 0 before the busy check.
    /// </summary>
    internal const int ConnectOperation = 1;
    internal const int DisconnectOperation = 2;
    internal const int ListOperation = 3;
    internal const int NewGroupsOperation = 4;
    internal const int OverviewOperation = 5;
    internal const int ArticleOperation = 6;
    internal const int HeadOperation = 7;
    internal const int BodyOperation = 8;
    internal const int PostOperation = 9;
    internal const int ResetOperation = 10;
    internal const int XPatOperation = 11;
    internal const int SendCommandOperation = 12;
    internal const int GroupOperation = 13;

    // Receive states

    private const int StateIdle = 0;
    /// <summary>
    /// Values of receiveState. ReceiveUntilDone waits while it is not StateIdle, and NotifyData
    /// switches on it to decide how each incoming line is handled.
    /// </summary>
    private const int StateHeaders = 1;
    private const int StateBody = 2;
    private const int StateList = 3;
    private const int StateOverview = 4;
    private const int StateXPat = 5;

    /// <summary>
    /// Port chosen by the constructor: 563 when the sink is a MessageSource, 119 otherwise.
    /// </summary>
    internal const int DefaultPort = 119;
    internal const int DefaultSecurePort = 563;

    /// <summary>
    /// Running count of body bytes reported to OnArticleData, with 2 added for each line end;
    /// ReceiveUntilDone zeroes it.
    /// </summary>
    private int transferredBytes;

    private StringValue fromAddress;
    private StringValue replyTo;
    private StringValue subject;
    private StringValue newsgroups;
    private StringValue references;
    private StringValue organization;
    private StringValue headers;
    private StringValue command;
    /// <summary>
    /// Receives "Name: value" lines while an article or head is read, and also holds content set
    /// through SetPostContent; null when PrepareArticle ran with Ticks at zero.
    /// </summary>
    private ByteBuilder articleHeaders;
    /// <summary>
    /// Raw body bytes of the received article, or the text to post; DoPost sends it only when
    /// non-null.
    /// </summary>
    private ByteBuffer articleText;
    /// <summary>
    /// True when the next body chunk begins a new line, so a leading '.' is treated as dot-stuffing
    /// only at a line start.
    /// </summary>
    private bool atLineStart;

    /// <summary>
    /// Code of the running operation, or 0 when idle; read and written under LockObject to reject
    /// overlapping calls.
    /// </summary>
    private int currentOperation = 0;
    private int receiveState = StateIdle;
    private int offset = 0;
    /// <summary>
    /// Line length handed to the header encoders in DoPost; SetLineLength keeps it at 0 or above.
    /// </summary>
    private int lineLength = 80;
    /// <summary>
    /// Filled from the GROUP reply by SelectGroup.
    /// </summary>
    private int firstArticle = 0;
    private int lastArticle = 0;
    private int articleCount = 0;

    private StringValue userName = StringValue.FromText("");
    private StringValue password = StringValue.FromText("");
    private StringValue groupName = StringValue.FromText("");
    private StringValue articleId = StringValue.FromText("");
    /// <summary>
    /// Name of the most recent named header, so continuation lines with no name of their own are
    /// classified under it.
    /// </summary>
    private StringValue lastHeader = StringValue.FromText("");
    /// <summary>
    /// Sent verbatim after NEWGROUPS.
    /// </summary>
    private StringValue newGroupsSince = StringValue.FromText("000101 000000");
    /// <summary>
    /// Sent verbatim after XOVER.
    /// </summary>
    private StringValue overviewRange = StringValue.FromText("-");
    private StringValue xpatHeader = StringValue.FromText("");
    private StringValue xpatPattern = StringValue.FromText("");
    private StringValue xpatRange = StringValue.FromText("");

    /// <summary>
    /// Collects chunks of one LIST, XOVER or XPAT line until a line end arrives, then is parsed and
    /// reset.
    /// </summary>
    private ByteBuffer lineBuffer = new ByteBuffer();

    /// <summary>
    /// Receives events only when the sink implements INntpEvents; otherwise every event method does
    /// nothing.
    /// </summary>
    private INntpEvents events = null;

    public NntpClient(Object sink, Object aebundle) : base(sink, aebundle)
    {
        if (sink is INntpEvents)
        {
            events = (INntpEvents) sink;
        }

        // Buffer and line limits of 5000; a CoreException from these setters is ignored so
        // construction still completes.
        try
        {
            SetInBufferSize(5000);
            SetMaxLineLength(5000);
            SetDestinationPort(sink is MessageSource ? DefaultSecurePort : DefaultPort);
        }
        catch (CoreException)
        { }

        // Incoming data is split on CRLF. ResetFields then gives every posting field an empty
        // value.
        base.SetEol(ComponentBase.CrLfPattern);
        ResetFields();
    }

    /*
     * Methods
     */

    /// <summary>
    ///  Connects and logs in to the news server.
    /// </summary>
    public void Connect()
    {
        Perform(ConnectOperation);
    }

    /// <summary>
    ///  Disconnects from the news server.
    /// </summary>
    public void Disconnect()
    {
        Perform(DisconnectOperation);
    }

    /// <summary>
    ///  Receives the whole article given by the article id.
    /// </summary>
    public void GetArticle()
    {
        Perform(ArticleOperation);
    }

    /// <summary>
    ///  Receives the body of the article given by the article id.
    /// </summary>
    public void GetBody()
    {
        Perform(BodyOperation);
    }

    /// <summary>
    ///  Receives the headers of the article given by the article id.
    /// </summary>
    public void GetHead()
    {
        Perform(HeadOperation);
    }

    /// <summary>
    ///  Receives the overview lines for the overview range.
    /// </summary>
    public void GetOverview()
    {
        Perform(OverviewOperation);
    }

    /// <summary>
    ///  Receives the articles whose header matches the search pattern.
    /// </summary>
    public void GetXPat()
    {
        Perform(XPatOperation);
    }

    /// <summary>
    ///  Cancels the current operation.
    /// </summary>
    public void Cancel()
    {
        Perform(CancelOperation2);
    }

    /// <summary>
    ///  Receives the list of news groups carried by the server.
    /// </summary>
    public void ListGroups()
    {
        Perform(ListOperation);
    }

    /// <summary>
    ///  Receives the list of news groups created since the given date.
    /// </summary>
    public void NewGroups()
    {
        Perform(NewGroupsOperation);
    }

    /// <summary>
    ///  Posts the current article.
    /// </summary>
    public void Post()
    {
        Perform(PostOperation);
    }

    /// <summary>
    ///  Clears the article properties.
    /// </summary>
    public void ResetHeaders()
    {
        Perform(ResetOperation);
    }

    /*
     * NNTP internal implementation
     */

    internal void ReadLines(StringValue aLine)
    {
        // A null line means no command is sent and only the pending reply is read, as Login does
        // for the server greeting. The password is masked before it reaches OnStatus.
        if (aLine != null)
        {
            OnStatus(0, aLine.StartsWithText("AUTHINFO PASS ") ? StringValue.FromText("AUTHINFO PASS ********") : aLine);
        }

        SendPrefixed(aLine, ComponentBase.NewLine);
        bool lb = false;
        // Loops over reply lines. A line whose fourth character is '-' is a continuation and is
        // skipped. A final line starting with '2' or '3' ends the call, '1' waits for more, and
        // any other or empty line throws with receivedData as the message. For example "200 ready"
        // returns, while "480 ..." throws.
        while (true)
        {
            OnStatus(1, receivedData);
            int li = receivedData.Length();
            if (li <= 3 || receivedData.CharAt(3) != '-')
            {
                if (li > 0)
                {
                    char lc = receivedData.CharAt(0);
                    if (lc == '2' || lc == '3')
                    {
                        return;
                    }
                    else if (lc != '1')
                    {
                        lb = true;
                    }
                }
                else
                {
                    lb = true;
                }
            }

            if (lb)
            {
                throw new CoreException(181, receivedData);
            }

            // Waits for the next reply line before checking again.
            WaitForResponse();
        }
    }

    /// <summary>
    /// Blocks the calling thread until NotifyData sets receiveState back to StateIdle on the
    /// terminating line. It fails if the connection drops first. Counters and the line buffer are
    /// cleared beforehand so nothing from a previous listing carries over.
    /// </summary>
    private void ReceiveUntilDone(int aState)
    {
        receiveState = aState;
        transferredBytes = 0;
        lineBuffer.Reset();
        SetAcceptData(true);
        ThreadLockHelper.AcquireLock(LockObject);
        try
        {
            SetWorker(Thread.CurrentThread);
            // The loop holds LockObject and reports elapsed time on each pass; NotifyData calls
            // ThreadLockHelper.Pause on the same object after setting the idle state.
            while (receiveState != StateIdle)
            {
                if (!IsConnected())
                {
                    throw new CoreException(32000);
                }

                ReportElapsedTime(Ticks);
            }
        }
        finally
        {
            ThreadLockHelper.ReleaseLock(LockObject);
        }

        SetAcceptData(false);
    }

    /// <summary>
    /// Clears the posting fields, secondaryFilePath and the XPAT settings, and drops both article
    /// buffers. The user, password, group, article id and ranges are left as they are.
    /// </summary>
    private void ResetFields()
    {
        fromAddress = replyTo = subject = newsgroups = references = organization = headers = secondaryFilePath = command = xpatHeader = xpatPattern = xpatRange = lastHeader = StringValue.FromText("");
        articleHeaders = null;
        articleText = null;
    }

    private void Login()
    {
        // Runs only when disconnected. It reads the greeting, then sends AUTHINFO USER and
        // AUTHINFO PASS only for non-empty values; each must get a 1xx–3xx reply.
        if (!IsConnected())
        {
            OnStatus(2, StringValue.FromText("Connecting to news server."));
            RunReceiveLoop();
            try
            {
                ReadLines((StringValue) null);
                if (userName.Length() > 0)
                {
                    ReadLines(StringValue.Concat(StringValue.FromText("AUTHINFO USER "), userName));
                }

                if (password.Length() > 0)
                {
                    ReadLines(StringValue.Concat(StringValue.FromText("AUTHINFO PASS "), password));
                }
            }
            catch (CoreException e)
            {
                // On any login failure the connection is torn down and the original error is
                // rethrown, not one raised while logging out.
                try
                {
                    Logout();
                }
                catch (CoreException)
                { }

                throw e;
            }
        }
    }

    private void Logout()
    {
        if (IsConnected())
        {
            // The finally closes the connection even when QUIT fails or gets a bad reply.
            try
            {
                OnStatus(2, StringValue.FromText("Forcing disconnection from NNTP server."));
                ReadLines(StringValue.FromText("QUIT"));
            }
            finally
            {
                OpenOrClose(false);
            }
        }
    }

    private void DoPost()
    {
        // Requires From, Subject and at least one of newsgroups or groupName; when both are set,
        // newsgroups wins.
        if (fromAddress.Length() == 0)
        {
            throw new CoreException(184);
        }

        if (subject.Length() == 0)
        {
            throw new CoreException(185);
        }

        if (newsgroups.Length() == 0 && groupName.Length() == 0)
        {
            throw new CoreException(186);
        }

        StringValue lsTemp = newsgroups.Length() > 0 ? newsgroups : groupName;

        // POST must get a 2xx or 3xx reply, or ReadLines throws before any header is sent.
        ReadLines(StringValue.FromText("POST"));

        ByteBuilder mls = new ByteBuilder();

        // From, Subject, Reply-To and Organization use EncodeHeaderWithSettings, while Newsgroups,
        // References and Content-Type use EncodeHeaderStandard; all are wrapped at lineLength.
        mls.Append(StringValue.ToNativeString(StringValue.Concat(HeaderCodec.EncodeHeaderWithSettings(StringValue.Concat(StringValue.FromText("From: "), fromAddress), lineLength), ComponentBase.NewLine)));
        mls.Append(StringValue.ToNativeString(StringValue.Concat(HeaderCodec.EncodeHeaderWithSettings(StringValue.Concat(StringValue.FromText("Subject: "), subject), lineLength), ComponentBase.NewLine)));
        mls.Append(StringValue.ToNativeString(StringValue.Concat(HeaderCodec.EncodeHeaderStandard(StringValue.Concat(StringValue.FromText("Newsgroups: "), lsTemp), lineLength), ComponentBase.NewLine)));

        // A charset Content-Type is added only when a decoding charset is set and the first
        // "content-type:" in the extra headers does not begin a line. For "X-A: 1\r\nContent-Type:
        // x" the match is at 8 and the CRLF at 6, so 6+2 equals 8 and nothing is added. The +2
        // steps over a two-character newline, and a match at 0 also counts as starting a line.
        if (HeaderCodec.GetDecodingCharset().Length() > 0)
        {
            int lxs = headers.ToLowerCase().IndexOf("content-type:");
            if (lxs == -1 || (lxs > 0 && (headers.LastIndexOfTextFrom(StringValue.ToNativeString(ComponentBase.NewLine), lxs) + 2) != lxs))
            {
                mls.Append(StringValue.ToNativeString(StringValue.Concat(HeaderCodec.EncodeHeaderStandard(StringValue.Concat(StringValue.FromText("Content-Type: text/plain; charset="), HeaderCodec.GetDecodingCharset()), lineLength), ComponentBase.NewLine)));
            }
        }

        if (replyTo.Length() > 0)
        {
            mls.Append(StringValue.ToNativeString(StringValue.Concat(HeaderCodec.EncodeHeaderWithSettings(StringValue.Concat(StringValue.FromText("Reply-To: "), replyTo), lineLength), ComponentBase.NewLine)));
        }

        if (references.Length() > 0)
        {
            mls.Append(StringValue.ToNativeString(StringValue.Concat(HeaderCodec.EncodeHeaderStandard(StringValue.Concat(StringValue.FromText("References: "), references), lineLength), ComponentBase.NewLine)));
        }

        if (organization.Length() > 0)
        {
            mls.Append(StringValue.ToNativeString(StringValue.Concat(HeaderCodec.EncodeHeaderWithSettings(StringValue.Concat(StringValue.FromText("Organization: "), organization), lineLength), ComponentBase.NewLine)));
        }

        // Extra headers are appended verbatim with no separator, so they must already end with a
        // line break.
        if (headers.Length() > 0)
        {
            mls.Append(StringValue.ToNativeString(headers));
        }

        // The empty line ends the header block.
        mls.Append(StringValue.ToNativeString(ComponentBase.NewLine));

        SendLine(mls.ToByteString());

        if (articleText != null)
        {
            // The body is dot-stuffed before sending, so lines starting with '.' cannot end the
            // article early.
            fileOffset = 0;
            OnBegin();
            SendChunk(MimeHeaderCodec.DotStuff(articleText).ToArray(), 2);
            OnEnd();
        }

        // The secondary file is streamed after any articleText, so both can appear in one post.
        if (secondaryFilePath.Length() > 0)
        {
            fileOffset = 0;
            OnBegin();
            ReadSecondary(ConnectionBase.DebugMode, 2);
            OnEnd();
        }

        // Adds a line break before the terminating "." line. The dot must get a 2xx or 3xx reply,
        // or the post fails.
        SendLine(ComponentBase.NewLine);
        ReadLines(StringValue.FromText("."));
    }

    private void SendXPat()
    {
        // Builds "header range pattern"; for example "Subject", "1-100" and "*foo*" give "XPAT
        // Subject 1-100 *foo*".
        StringValue loRange = StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(xpatHeader, StringValue.FromText(" ")), xpatRange), StringValue.FromText(" ")), xpatPattern);
        ReadLines(StringValue.Concat(StringValue.FromText("XPAT "), loRange));
    }

    private void SelectGroup()
    {
        try
        {
            // The reply is split on spaces: code, count, first, last. For example "211 1234 3000
            // 4233 misc.test" sets articleCount 1234, firstArticle 3000 and lastArticle 4233.
            ReadLines(StringValue.Concat(StringValue.FromText("GROUP "), groupName));
            SplitEnumerator sp = new SplitEnumerator(receivedData, StringValue.FromText(" "));
            sp.NextToken();
            articleCount = int.Parse(StringValue.ToNativeString(sp.NextToken()));
            firstArticle = int.Parse(StringValue.ToNativeString(sp.NextToken()));
            lastArticle = int.Parse(StringValue.ToNativeString(sp.NextToken()));
        }
        catch (System.FormatException)
        {
            groupName = StringValue.FromText("");
            throw new CoreException(181);
        }
        catch (CoreException e)
        {
            groupName = StringValue.FromText("");
            throw e;
        }
    }

    private void PrepareArticle()
    {
        // Clearing lastHeader keeps a leading continuation line from being attributed to a header
        // of the previous article.
        lastHeader = StringValue.FromText("");
        // Article buffers are created only when Ticks is nonzero. Otherwise the data goes only to
        // the file and the events, and GetArticleHeaders and GetArticleText return empty.
        if (Ticks == 0L)
        {
            articleHeaders = null;
            articleText = null;
        }
        else
        {
            articleHeaders = new ByteBuilder();
            articleText = new ByteBuffer();
        }
    }

    /// <summary>
    /// Parses a LIST or NEWGROUPS line of "group high low flag"; the high mark comes before the low
    /// one. For example "comp.lang.c 12345 1000 y" gives low 1000, high 12345 and posting allowed,
    /// since "y" matches "Y" ignoring case. If the low mark fails to parse, the high mark stays 0
    /// too.
    /// </summary>
    private void ParseGroupLine(StringValue pOutMsg)
    {
        SplitEnumerator osp = new SplitEnumerator(pOutMsg, StringValue.FromText(" "));
        StringValue laGroup = osp.NextToken();
        StringValue lbHigh = osp.NextToken();
        StringValue lcLow = osp.NextToken();
        bool ldPostingAllowed = osp.NextToken().EqualsIgnoreCase("Y");
        int liLowWaterMark = 0;
        int liHighWaterMark = 0;

        try
        {
            liLowWaterMark = int.Parse(StringValue.ToNativeString(lcLow));
            liHighWaterMark = int.Parse(StringValue.ToNativeString(lbHigh));
        }
        catch (System.FormatException)
        { }

        OnGroup(laGroup, liLowWaterMark, liHighWaterMark, ldPostingAllowed);
    }

    /// <summary>
    /// Overview fields are tab-separated in this order: number, subject, author, date, message id,
    /// references, bytes and lines. Subject and author are decoded. Whatever follows is passed
    /// unsplit as the last event argument.
    /// </summary>
    private void ParseOverviewLine(StringValue pOutMsg)
    {
        SplitEnumerator osp = new SplitEnumerator(pOutMsg, StringValue.FromText("\t"));
        int liArticleNumber = 0;
        int liBytes = 0;
        int liLines = 0;

        StringValue lnArticleNumber = osp.NextToken();
        StringValue laSubject = HeaderCodec.DecodeHeader(osp.NextToken());
        StringValue lbAuthor = HeaderCodec.DecodeHeader(osp.NextToken());
        StringValue lfDate = osp.NextToken();
        StringValue lgMessageId = osp.NextToken();
        StringValue lhReferences = osp.NextToken();
        StringValue lpBytes = osp.NextToken();
        StringValue lqLines = osp.NextToken();

        // A parse failure leaves that number and every number after it at 0; the entry is still
        // reported.
        try
        {
            liArticleNumber = int.Parse(StringValue.ToNativeString(lnArticleNumber));
            liBytes = int.Parse(StringValue.ToNativeString(lpBytes));
            liLines = int.Parse(StringValue.ToNativeString(lqLines));
        }
        catch (System.FormatException)
        { }

        OnOverviewEntry(liArticleNumber, laSubject, lbAuthor, lfDate, lgMessageId, lhReferences, liBytes, liLines, osp.PeekToken());
    }

    private void ParseXPatLine(StringValue aStr)
    {
        try
        {
            // An XPAT line is an article number followed by the matched value (the rest of the
            // line, spaces included). Any parse failure becomes a CoreException, which the data
            // handler reports before going on.
            StringTokenizer sp = new StringTokenizer(aStr);
            int index = int.Parse(StringValue.ToNativeString(sp.NextToken()));
            OnResponse(index, sp.NextTokenWithDelims(ComponentBase.NewLine).Trimmed());
        }
        catch (System.Exception e)
        {
            throw new CoreException(e);
        }
    }

    /// <summary>
    /// Each operation starts here, so the header codec mode is reset along with the base tick
    /// state.
    /// </summary>
    internal void ResetTicks()
    {
        base.ResetTicks();
        HeaderCodec.ResetMode();
    }

    public void Perform(int aIndex)
    {
        PerformOperation(aIndex);
    }

    private void PerformOperation(int aIndex)
    {
        // Cancel runs at once, with no lock and no busy check, so it can interrupt an operation in
        // progress on another thread.
        if (aIndex == CancelOperation2)
        {
            CancelOperation();
            return;
        }

        ThreadLockHelper.AcquireLock(LockObject);
        try
        {
            // Only one operation may run at a time. Any operation other than Connect or Disconnect
            // logs in first when disconnected. A login failure propagates straight from here,
            // before currentOperation is set.
            if (currentOperation != 0)
            {
                throw new CoreException(187);
            }

            ResetTicks();
            if (!IsConnected() && aIndex != ConnectOperation && aIndex != DisconnectOperation)
            {
                Login();
            }

            currentOperation = aIndex;
        }
        finally
        {
            ThreadLockHelper.ReleaseLock(LockObject);
        }

        try
        {
            // Errors from the switch are not thrown at once; the first one is kept in PendingError
            // and thrown from the finally, after currentOperation is cleared.
            try
            {
                switch (aIndex)
                {
                    case ConnectOperation:
                        Login();
                        break;
                    case DisconnectOperation:
                        Logout();
                        break;
                    case ListOperation:
                        ReadLines(StringValue.FromText("LIST"));
                        ReceiveUntilDone(StateList);
                        break;
                    case NewGroupsOperation:
                        ReadLines(StringValue.Concat(StringValue.FromText("NEWGROUPS "), newGroupsSince));
                        ReceiveUntilDone(StateList);
                        break;
                    case OverviewOperation:
                        // In encoded-word mode, overview and body reception use the ISO-2022-JP
                        // encoding charset.
                        if (HeaderCodec.GetMode() == MimeHeaderCodec.ModeEncodedWords)
                        {
                            HeaderCodec.SetEncodingCharset(MimeHeaderCodec.Iso2022JpCharset);
                        }

                        ReadLines(StringValue.Concat(StringValue.FromText("XOVER "), overviewRange));
                        ReceiveUntilDone(StateOverview);
                        break;
                    // ARTICLE and HEAD start in the header state. A blank line moves an ARTICLE to
                    // the body state, and the "." after a HEAD reply ends it while still in the
                    // header state.
                    case ArticleOperation:
                        PrepareArticle();
                        ReadLines(StringValue.Concat(StringValue.FromText("ARTICLE "), articleId));
                        ReceiveUntilDone(StateHeaders);
                        break;
                    case HeadOperation:
                        PrepareArticle();
                        ReadLines(StringValue.Concat(StringValue.FromText("HEAD "), articleId));
                        ReceiveUntilDone(StateHeaders);
                        break;
                    // BODY has no header phase, so the output file, line-start flag and OnBegin
                    // are set up here before entering the body state directly.
                    case BodyOperation:
                        PrepareArticle();
                        if (HeaderCodec.GetMode() == MimeHeaderCodec.ModeEncodedWords)
                        {
                            HeaderCodec.SetEncodingCharset(MimeHeaderCodec.Iso2022JpCharset);
                        }

                        ReadLines(StringValue.Concat(StringValue.FromText("BODY "), articleId));
                        if (filePath.Length() > 0)
                        {
                            // Failure to open the output file is reported as an error but does not
                            // stop reception; body data still reaches articleText and the events.
                            try
                            {
                                OpenFile();
                            }
                            catch (CoreException ex)
                            {
                                NotifyError(ex);
                            }
                        }

                        atLineStart = true;
                        OnBegin();
                        ReceiveUntilDone(StateBody);
                        break;
                    case ResetOperation:
                        ResetFields();
                        break;
                    case PostOperation:
                        DoPost();
                        break;
                    case XPatOperation:
                        SendXPat();
                        ReceiveUntilDone(StateXPat);
                        break;
                    case GroupOperation:
                        SelectGroup();
                        break;
                    // An empty command sends nothing; the reply to a non-empty one must start with
                    // '1', '2' or '3'.
                    case SendCommandOperation:
                        if (command.Length() > 0)
                        {
                            ReadLines(command);
                        }
                        break;
                }
            }
            catch (CoreException e)
            {
                if (PendingError == null)
                {
                    PendingError = e;
                }
            }
        }
        finally
        {
            ThreadLockHelper.AcquireLock(LockObject);
            try
            {
                // Reset before any rethrow so the component is free for the next call even after a
                // failure.
                currentOperation = 0;
                if (PendingError != null)
                {
                    // For error code 201 the connection is passed to StartConnection(false, 0L)
                    // before rethrowing, and any failure there is ignored.
                    if (PendingError.GetCode() == 201)
                    {
                        try
                        {
                            StartConnection(false, 0L);
                        }
                        catch (CoreException)
                        { }
                    }

                    throw PendingError;
                }
            }
            finally
            {
                ThreadLockHelper.ReleaseLock(LockObject);
            }
        }
    }

    /*
     * Properties
     */

    public int GetCurrentOperation()
    {
        return currentOperation;
    }

    public StringValue GetNewsServer()
    {
        return GetDestinationHost();
    }

    public void SetNewsServer(StringValue value)
    {
        try
        {
            SetDestinationHost(value);
        }
        catch (CoreException e)
        {
            throw e;
        }
    }

    public int GetNewsPort()
    {
        return GetDestinationPort();
    }

    /// <summary>
    /// Sets the destination port; the constructor's default applies until this is called.
    /// </summary>
    public void SetPort(int value)
    {
        try
        {
            SetDestinationPort(value);
        }
        catch (CoreException e)
        {
            throw e;
        }
    }

    public StringValue GetUser()
    {
        return userName;
    }

    /// <summary>
    /// Each setter below maps null to the empty value, so later Length checks never see null.
    /// </summary>
    public void SetUser(StringValue value)
    {
        userName = value != null ? value : ComponentBase.EmptyBuffer;
    }

    public StringValue GetPassword()
    {
        return password;
    }

    public void SetPassword(StringValue value)
    {
        password = value != null ? value : ComponentBase.EmptyBuffer;
    }

    public StringValue GetFromAddress()
    {
        return fromAddress;
    }

    public void SetFromAddress(StringValue value)
    {
        fromAddress = value != null ? value : ComponentBase.EmptyBuffer;
    }

    public StringValue GetReplyTo()
    {
        return replyTo;
    }

    public void SetReplyTo(StringValue value)
    {
        replyTo = value != null ? value : ComponentBase.EmptyBuffer;
    }

    public StringValue GetSubject()
    {
        return subject;
    }

    public void SetSubject(StringValue value)
    {
        subject = value != null ? value : ComponentBase.EmptyBuffer;
    }

    public StringValue GetNewsgroups()
    {
        return newsgroups;
    }

    public void SetNewsgroups(StringValue value)
    {
        newsgroups = value != null ? value : ComponentBase.EmptyBuffer;
    }

    public StringValue GetReferences()
    {
        return references;
    }

    public void SetReferences(StringValue value)
    {
        references = value != null ? value : ComponentBase.EmptyBuffer;
    }

    public StringValue GetOrganization()
    {
        return organization;
    }

    public void SetOrganization(StringValue value)
    {
        organization = value != null ? value : ComponentBase.EmptyBuffer;
    }

    public StringValue GetOtherHeaders()
    {
        return headers;
    }

    /// <summary>
    /// The value passes through ConnectionBase.ExtractBody before it is stored.
    /// </summary>
    public void SetOtherHeaders(StringValue value)
    {
        headers = ConnectionBase.ExtractBody(value);
    }

    /// <summary>
    /// Returns an empty value when PrepareArticle skipped buffering because Ticks was zero.
    /// </summary>
    public StringValue GetArticleHeaders()
    {
        return articleHeaders == null ? ComponentBase.EmptyBuffer : articleHeaders.ToByteString();
    }

    /// <summary>
    /// Decodes with the charset taken from Content-Type or SetArticleText; if decoding throws, the
    /// raw bytes are returned as a string instead.
    /// </summary>
    public StringValue GetArticleText()
    {
        ThreadLockHelper.AcquireLock(LockObject);
        try
        {
            if (articleText == null)
            {
                return ComponentBase.EmptyBuffer;
            }

            try
            {
                return articleText.DecodeString();
            }
            catch (CoreException)
            {
                return articleText.ToStringValue();
            }
        }
        finally
        {
            ThreadLockHelper.ReleaseLock(LockObject);
        }
    }

    /// <summary>
    /// Posting content and received headers share articleHeaders, so GetPostBody returns the same
    /// data as GetArticleHeaders.
    /// </summary>
    internal void SetPostContent(StringValue value)
    {
        articleHeaders = new ByteBuilder(StringValue.ToNativeString(value));
    }

    internal StringValue GetPostBody()
    {
        return GetArticleHeaders();
    }

    internal void SetArticleBytes(byte[] value)
    {
        articleText = new ByteBuffer().SetBuffer(value);
    }

    internal byte[] GetArticleBytes()
    {
        return articleText == null ? ComponentBase.EmptyBytes : articleText.ToArray();
    }

    /// <summary>
    /// Null clears the body so DoPost sends none. Otherwise the bytes are stored with the current
    /// decoding charset, which GetArticleText then uses.
    /// </summary>
    public void SetArticleText(StringValue value)
    {
        if (value == null)
        {
            articleText = null;
        }
        else
        {
            articleText = new ByteBuffer().Append(value.GetBytes());
            articleText.SetEncoding(HeaderCodec.GetDecodingCharset());
        }
    }

    public StringValue GetNewGroupsSince()
    {
        return newGroupsSince;
    }

    public void SetNewGroupsSince(StringValue value)
    {
        newGroupsSince = value != null ? value : ComponentBase.EmptyBuffer;
    }

    public StringValue GetGroupName()
    {
        return groupName;
    }

    /// <summary>
    /// A non-empty name immediately runs GROUP, which logs in if needed and refreshes the article
    /// counts. If GROUP fails, the name is cleared again and the error is thrown. An empty name
    /// just clears the selection.
    /// </summary>
    public void SetGroupName(StringValue value)
    {
        groupName = value != null ? value : ComponentBase.EmptyBuffer;
        if (groupName.Length() > 0)
        {
            PerformOperation(GroupOperation);
        }
    }

    public int GetFirstArticle()
    {
        return firstArticle;
    }

    public int GetLastArticle()
    {
        return lastArticle;
    }

    public int GetArticleCount()
    {
        return articleCount;
    }

    public StringValue GetArticleId()
    {
        return articleId;
    }

    public void SetArticleId(StringValue value)
    {
        articleId = value != null ? value : ComponentBase.EmptyBuffer;
    }

    public StringValue GetOverviewRange()
    {
        return overviewRange;
    }

    public void SetOverviewRange(StringValue value)
    {
        overviewRange = value != null ? value : ComponentBase.EmptyBuffer;
    }

    public int GetLineLength()
    {
        return lineLength;
    }

    /// <summary>
    /// Values at or below zero become 0.
    /// </summary>
    public void SetLineLength(int value)
    {
        lineLength = value > 0 ? value : 0;
    }

    /// <summary>
    ///  Sends an unformatted command to the server.
    /// </summary>
    ///<param name="pCmd"> The unformatted command to send.</param>
    public void SendCommand(StringValue pCmd)
    {
        // Null becomes the empty value, and the empty value is run as an operation that sends
        // nothing.
        command = pCmd != null ? pCmd : ComponentBase.EmptyBuffer;
        PerformOperation(SendCommandOperation);
    }

    public int GetMaxLines()
    {
        return offset;
    }

    public void SetMaxLines(int value)
    {
        offset = value;
    }

    public StringValue GetXPatHeader()
    {
        return xpatHeader;
    }

    public void SetXPatHeader(StringValue value)
    {
        xpatHeader = value == null ? ComponentBase.EmptyBuffer : value;
    }

    public StringValue GetXPatPattern()
    {
        return xpatPattern;
    }

    public void SetXPatPattern(StringValue value)
    {
        xpatPattern = value != null ? value : ComponentBase.EmptyBuffer;
    }

    public StringValue GetXPatRange()
    {
        return xpatRange;
    }

    public void SetXPatRange(StringValue value)
    {
        xpatRange = value != null ? value : ComponentBase.EmptyBuffer;
    }

    /*
     * Connection events
     */

    public override void NotifyConnectResult(CoreException e)
    {
        // Any connection error is reported as code 182 rather than the original exception, which
        // only reaches the base class.
        base.NotifyConnectResult(e);
        if (e == null)
        {
            OnStatus(2, StringValue.FromText("Connected."));
        }
        else
        {
            NotifyError(new CoreException(182));
        }
    }

    public override void NotifyDisconnect(CoreException e)
    {
        // A disconnect error is likewise reported as code 182.
        base.NotifyDisconnect(e);
        if (e == null)
        {
            OnStatus(2, StringValue.FromText("Disonnected."));
        }
        else
        {
            NotifyError(new CoreException(182));
        }
    }

    public override void NotifyData(byte[] aBytes, bool aEol)
    {
        StringValue lsTemp;
        StringValue lsTemp2;
        StringValue lsTemp3;
        int liDataLength;
        byte[] loBytes;
        // Routes each incoming chunk by receiveState. Idle data goes to the base class, where
        // ReadLines reads replies. The other states handle article headers, body lines, or listing
        // lines.
        int lState = receiveState;
        switch (lState)
        {
            case StateIdle:
                base.NotifyData(aBytes, aEol);
                break;
            case StateHeaders:
                // Only complete lines are handled while reading headers.
                if (aEol)
                {
                    // An empty line ends the headers. The output file is opened, and the body
                    // state begins at a line start.
                    if (aBytes.Length == 0)
                    {
                        if (filePath.Length() > 0)
                        {
                            try
                            {
                                OpenFile();
                            }
                            catch (CoreException e)
                            {
                                NotifyError(e);
                            }
                        }

                        atLineStart = true;
                        receiveState = StateBody;
                        OnBegin();
                    }
                    else if (aBytes.Length == 1 && aBytes[0] == 46)
                    {
                        receiveState = StateIdle;
                        ThreadLockHelper.Pause(LockObject);
                    }
                    else
                    {
                        lsTemp = MimeHeaderCodec.ToAsciiString(aBytes);
                        lsTemp2 = HeaderParser.ExtractHeaderName(lsTemp);
                        lsTemp3 = HeaderParser.ExtractHeaderValue(lsTemp);

                        // Continuation lines have no header name, so they keep the previous
                        // lastHeader. A folded Subject or Content-Type continuation is therefore
                        // decoded or parsed like the header it belongs to.
                        if (lsTemp2.Length() > 0)
                        {
                            lastHeader = lsTemp2;
                        }

                        if (lastHeader.EqualsIgnoreCase("Content-Type"))
                        {
                            HeaderCodec.ExtractCharset(lsTemp3);
                            if (articleText != null)
                            {
                                // Content-Type sets the charset later used to decode body bytes
                                // and GetArticleText text.
                                articleText.SetEncoding(HeaderCodec.GetEncodingCharset());
                            }
                        }
                        else if (lastHeader.EqualsIgnoreCase("Subject") || lastHeader.EqualsIgnoreCase("From") ||
                                 lastHeader.EqualsIgnoreCase("Reply-To"))
                        {
                            lsTemp3 = HeaderCodec.DecodeHeader(lsTemp3);
                        }

                        // Named lines are stored as "Name: value", and continuation lines as "
                        // value", each followed by a newline.
                        if (articleHeaders != null)
                        {
                            if (lsTemp2.Length() > 0)
                            {
                                articleHeaders.Append(StringValue.ToNativeString(lsTemp2)).Append(":");
                            }

                            articleHeaders.Append(" ").Append(StringValue.ToNativeString(lsTemp3)).Append(StringValue.ToNativeString(ComponentBase.NewLine));
                        }

                        OnHeader(lsTemp2, lsTemp3);
                    }
                }
                break;
            case StateBody:
                liDataLength = aBytes.Length;

                // Check if this is the last line
                if (atLineStart && liDataLength > 0 && aBytes[0] == 46)
                {
                    liDataLength--;
                    if (liDataLength == 0)
                    {
                        CloseFile();
                        OnEnd();
                        receiveState = StateIdle;
                        ThreadLockHelper.Pause(LockObject);
                        break;
                    }

                    loBytes = aBytes;
                    aBytes = new byte[liDataLength];
                    SystemHelper.CopyArray(loBytes, 1, aBytes, 0, liDataLength);
                }

                // A chunk without a line end leaves the next chunk mid-line, so its first '.' is
                // kept as data.
                atLineStart = aEol;
                // The running total counts the bytes after unstuffing plus 2 per line end; for
                // example "Hello" with a line end adds 7.
                transferredBytes += liDataLength;
                if (aEol)
                {
                    transferredBytes += 2;
                }

                // The file and articleText get the raw bytes with CRLF restored. A write failure
                // is reported and reception continues.
                try
                {
                    base.WriteToFile(aBytes, aEol ? ComponentBase.CrLfPattern : ComponentBase.EmptyBytes);
                }
                catch (CoreException e)
                {
                    NotifyError(e);
                }

                if (articleText != null)
                {
                    articleText.Append(aBytes).Append(aEol ? ComponentBase.CrLfPattern : ComponentBase.EmptyBytes);
                }

                // Only the event data is converted from the encoding charset; the file and buffer
                // keep the bytes as received.
                if (HeaderCodec.GetEncodingCharset().Length() > 0)
                {
                    aBytes = MimeHeaderCodec.ToDefaultBytes(HeaderCodec.DecodeBytes(aBytes));
                }

                OnArticleData(transferredBytes, aBytes, aEol);
                break;
            default:
                // Listing chunks accumulate until a line end. A buffer that is empty or holds just
                // "." ends the listing.
                lineBuffer.Append(aBytes);
                if (lineBuffer.Length() == 0 ||
                    (lineBuffer.Length() == 1 && lineBuffer.GetData()[0] == 46))
                {
                    receiveState = StateIdle;
                    ThreadLockHelper.Pause(LockObject);
                }
                else if (aEol)
                {
                    // A line that fails to parse is reported through NotifyError, and the listing
                    // goes on with the next line.
                    try
                    {
                        lState = receiveState;
                        switch (lState)
                        {
                            case StateList:
                                ParseGroupLine(lineBuffer.ToStringValue());
                                break;
                            case StateOverview:
                                ParseOverviewLine(lineBuffer.ToStringValue());
                                break;
                            case StateXPat:
                                ParseXPatLine(lineBuffer.ToStringValue());
                                break;
                        }
                    }
                    catch (CoreException e)
                    {
                        NotifyError(e);
                    }

                    lineBuffer.Reset();
                }
                break;
        }
    }

    /*
     * Events
     */

    /// <summary>
    ///  Reports a protocol or status message.
    /// </summary>
    public virtual void OnStatus(int aMessageType, StringValue aMessage)
    {
        // OnStatus, OnBegin and OnEnd raise their events under LockObject; the other events do not
        // take the lock. All of them stay silent once PendingError is set.
        ThreadLockHelper.AcquireLock(LockObject);
        try
        {
            if (PendingError == null && events != null)
            {
                events.OnStatus(aMessageType, aMessage);
            }
        }
        finally
        {
            ThreadLockHelper.ReleaseLock(LockObject);
        }
    }

    /// <summary>
    ///  Signals the start of a data transfer.
    /// </summary>
    public virtual void OnBegin()
    {
        ThreadLockHelper.AcquireLock(LockObject);
        try
        {
            if (PendingError == null && events != null)
            {
                events.OnBegin();
            }
        }
        finally
        {
            ThreadLockHelper.ReleaseLock(LockObject);
        }
    }

    /// <summary>
    ///  Passes a piece of article data.
    /// </summary>
    /// <param name="aTotalBytes">The total number of bytes received so far.</param>
    /// <param name="aData">The data received.</param>
    /// <param name="aEol">Whether the data ends a line.</param>
    public virtual void OnArticleData(int aTotalBytes, byte[] aData, bool aEol)
    {
        // Raised from NotifyData for every body chunk, with the running total in aTotalBytes.
        if (PendingError == null && events != null)
        {
            events.OnArticleData(aTotalBytes, aData, aEol);
        }
    }

    /// <summary>
    ///  Signals the end of a data transfer.
    /// </summary>
    public virtual void OnEnd()
    {
        ThreadLockHelper.AcquireLock(LockObject);
        try
        {
            if (PendingError == null && events != null)
            {
                events.OnEnd();
            }
        }
        finally
        {
            ThreadLockHelper.ReleaseLock(LockObject);
        }
    }

    /// <summary>
    /// Unlike the other events, errors are raised even when PendingError is already set.
    /// </summary>
    public override void NotifyError(CoreException ex)
    {
        if (events != null)
        {
            events.OnError(ex.GetCode(), ex.GetDescription());
        }
    }

    public virtual void OnHeader(StringValue aHeaderName, StringValue aHeaderValue)
    {
        // The name is empty for a continuation line.
        if (PendingError == null && events != null)
        {
            events.OnHeader(aHeaderName, aHeaderValue);
        }
    }

    /// <summary>
    ///  Reports a news group from a group listing.
    /// </summary>
    public virtual void OnGroup(StringValue aGroupName, int aLowWaterMark, int aHighWaterMark, bool aFlag)
    {
        // The flag is true when the listing's fourth field is "Y", ignoring case.
        if (PendingError == null && events != null)
        {
            events.OnGroup(aGroupName, aLowWaterMark, aHighWaterMark, aFlag);
        }
    }

    /// <summary>
    ///  Reports a line of an overview listing.
    /// </summary>
    public virtual void OnOverviewEntry(int aMessageNumber,
                                        StringValue aSubject,
                                        StringValue aAuthor,
                                        StringValue aDate,
                                        StringValue aMessageID,
                                        StringValue aReferences,
                                        int aNumBytes,
                                        int aNumLines,
                                        StringValue aOther)
    {
        // Numbers that could not be parsed arrive as 0.
        if (PendingError == null && events != null)
        {
            events.OnOverviewEntry(aMessageNumber, aSubject, aAuthor, aDate, aMessageID, aReferences, aNumBytes, aNumLines, aOther);
        }
    }

    /// <summary>
    ///  Reports an article number and its header value from a pattern search.
    /// </summary>
    public virtual void OnResponse(int aArticleNumber, StringValue aHeader)
    {
        // aHeader is the rest of the XPAT line after the article number, trimmed.
        if (PendingError == null && events != null)
        {
            events.OnResponse(aArticleNumber, aHeader);
        }
    }
}
}
