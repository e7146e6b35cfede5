/*
 * Drives an IMAP session over the inherited connection. Each public operation maps to an action
 * number, and PerformAction turns it into one or more tagged commands that ExecuteCommand builds
 * and sends. ExecuteCommand then reads lines until the matching tagged reply. It routes each
 * untagged "*" line, according to the current action, to a parser that fills the shared mailbox or
 * message fields and raises listener events. ReadResponse joins "{n}" literals into one logical
 * line before any parser sees it. Inputs such as mailbox, message set, flags and search criteria
 * must be set before the action runs, and only one action can run at a time.
 */
using System;

using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.core {
  internal class ImapClient : ConnectionBase {
    /// <summary>
    /// Default plain port. The constructor picks between this and ImapsPort once, and SetMailPort
    /// can override it later.
    /// </summary>
    internal const int ImapPort = 143;
    internal const int ImapsPort = 993;

    /// <summary>
    /// Holds the untagged line received during a SEARCH. PerformAction clears it before the command
    /// and then splits it into message ids to fetch, so with no such line it stays empty and
    /// nothing is fetched.
    /// </summary>
    private StringValue searchResponse;
    /// <summary>
    /// 1-based start of the byte range for RetrieveMessagePart. A value of 0 together with rangeEnd
    /// 0 means the whole part.
    /// </summary>
    private int rangeStart;
    /// <summary>
    /// Inclusive end of that range. It must not be below rangeStart, or the part action is rejected
    /// before anything is sent.
    /// </summary>
    private int rangeEnd;
    /// <summary>
    /// Number of the action now running, or 0 when idle. ExecuteCommand reads it to choose the
    /// parser for untagged lines, and PerformAction refuses a new action while it is nonzero.
    /// </summary>
    private int currentAction = 0;
    /// <summary>
    /// Sub-phase inside an action. SEARCH sets it to 27 once the id list is in hand, so the
    /// following FETCH replies are parsed as message info without the BODY structure.
    /// </summary>
    private int actionState = 0;
    /// <summary>
    /// Raw command text sent by SetCommand. The tag is prefixed, but nothing else is added.
    /// </summary>
    private StringValue customCommand = StringValue.FromText("");
    private StringValue mailbox = StringValue.FromText("Inbox");
    private StringValue mailboxFlags = StringValue.FromText("");
    /// <summary>
    /// To, Cc and Bcc keep one formatted address per entry so callers can index them. They are
    /// replaced, not appended to, on each FETCH line.
    /// </summary>
    private ObjectList messageTo = new ObjectList();
    private ObjectList messageCc = new ObjectList();
    private ObjectList messageBcc = new ObjectList();
    private StringValue messageContentParameters = StringValue.FromText("");
    private StringValue messageContentType = StringValue.FromText("");
    private StringValue messageContentEncoding = StringValue.FromText("");
    private int messageCount = 0;
    private StringValue messageDate = StringValue.FromText("");
    private StringValue messageInternalDate = StringValue.FromText("");
    private StringValue messageFlags = StringValue.FromText("");
    private StringValue messageFrom = StringValue.FromText("");
    private StringValue messageHeaders = StringValue.FromText("");
    private StringValue messageId = StringValue.FromText("");
    private StringValue messageInReplyTo = StringValue.FromText("");
    private StringValue messageNetId = StringValue.FromText("");
    private StringValue messageReplyTo = StringValue.FromText("");
    private StringValue messageSender = StringValue.FromText("");
    /// <summary>
    /// Sent verbatim as the sequence set, or UID set in uid mode, of COPY, FETCH and STORE. An
    /// empty value makes those actions throw before anything is sent.
    /// </summary>
    private StringValue messageSet = StringValue.FromText("");
    private int messageSize = 0;
    private StringValue messageSubject = StringValue.FromText("");
    private StringValue messageText = StringValue.FromText("");
    private StringValue newName = StringValue.FromText("");
    private StringValue partId = StringValue.FromText("");
    private StringValue password = StringValue.FromText("");
    private int recentMessageCount = 0;
    private StringValue searchCriteria = StringValue.FromText("");
    /// <summary>
    /// Switches SEARCH, FETCH, COPY and STORE to their UID forms, and makes a returned UID item
    /// replace the sequence number as messageId.
    /// </summary>
    private bool uidMode = false;
    /// <summary>
    /// Picks BODY.PEEK sections instead of RFC822 items or plain BODY sections when retrieving
    /// headers, text or parts.
    /// </summary>
    private bool peekMode = false;
    private StringValue user = StringValue.FromText("");
    /// <summary>
    /// Set only after SELECT or EXAMINE returns OK, because ExecuteCommand throws on any other
    /// tagged reply. Actions that need a mailbox check it first.
    /// </summary>
    private bool mailboxSelected = false;
    /// <summary>
    /// Incremented for every command sent and written in hexadecimal as the tag, so the tenth
    /// command carries tag "a" and the sixteenth carries "10".
    /// </summary>
    private int commandTag = 1;
    /// <summary>
    /// Receives every event. The constructor takes it from the owner when the owner implements
    /// IImapEvents; otherwise it is null and events are dropped.
    /// </summary>
    internal IImapEvents Listener = null;

    /// <summary>
    /// Sets CRLF line endings and a 20000-byte input buffer and maximum line length. It then
    /// chooses port 993 when the owner is a MessageSource and 143 otherwise. A CoreException from
    /// any of these setters is swallowed, so construction does not fail on them.
    /// </summary>
    public ImapClient(object owner, object settings) : base(owner, settings) {
      this.Listener = (owner is IImapEvents)?(IImapEvents)owner:null;
      base.SetEol(ComponentBase.CrLfPattern);
      try {
        this.SetInBufferSize(20000);
        this.SetMaxLineLength(20000);
        this.SetDestinationPort((owner is MessageSource)?ImapsPort:ImapPort);
      }
      catch (CoreException) {
      }
    }
    #region codec ...
    /// <summary>
    /// Mode 0 clears the header encoding charset, and mode 1 selects ISO-2022-JP for encoding
    /// headers. Any other value reaches only the base class and leaves the header codec charset as
    /// it was.
    /// </summary>
    public override void SetCharsetMode(int value) {
      base.SetCharsetMode(value);
      if (value == 0) {
        base.HeaderCodec.SetEncodingCharset(null);
      }
      else if (value == 1) {
        base.HeaderCodec.SetEncodingCharset(MimeHeaderCodec.Iso2022JpCharset);
      }
    }
    #endregion codec ...
    
    #region SimpleActions ...
    // Append the message text to the mailbox.

    ///<summary>
    ///  Append the message text to the mailbox.
    ///</summary>
    public void AppendToMailbox() {
      // Requires a selected mailbox. messageText goes as a literal and messageFlags, when set, as
      // a parenthesized list.
      this.DoAction(10);
    }

    // Request a checkpoint of the selected mailbox.

    ///<summary>
    ///  Request a checkpoint of the selected mailbox.
    ///</summary>
    public void CheckMailbox() {
      this.DoAction(12);
    }

    // Close the selected mailbox.

    ///<summary>
    ///  Close the selected mailbox.
    ///</summary>
    public void CloseMailbox() {
      this.DoAction(14);
    }

    // Connect to the server and log in.

    ///<summary>
    ///  Connect to the server and log in.
    ///</summary>
    public void Connect() {
      // Opens the connection and reads the greeting only when not yet connected; otherwise it just
      // sends LOGIN again with user and password.
      this.DoAction(2);
    }

    // Copy the messages in the message set to the mailbox.

    ///<summary>
    ///  Copy the messages in the message set to the mailbox.
    ///</summary>
    public void CopyToMailbox() {
      this.DoAction(11);
    }

    // Create a new mailbox.

    ///<summary>
    ///  Create a new mailbox.
    ///</summary>
    public void CreateMailbox() {
      this.DoAction(6);
    }

    // Delete a mailbox.

    ///<summary>
    ///  Delete a mailbox.
    ///</summary>
    public void DeleteMailbox() {
      this.DoAction(7);
    }

    // Log out and disconnect from the server.

    ///<summary>
    ///  Log out and disconnect from the server.
    ///</summary>
    public void Disconnect() {
      // Sends LOGOUT and then closes the connection. It does nothing when not connected, and it is
      // one of the two actions that never trigger an automatic connect.
      this.DoAction(3);
    }

    // Select the mailbox in read-only mode.

    ///<summary>
    ///  Select the mailbox in read-only mode.
    ///</summary>
    public void ExamineMailbox() {
      this.DoAction(5);
    }

    // Remove the messages marked as deleted from the selected mailbox.

    ///<summary>
    ///  Remove the messages marked as deleted from the selected mailbox.
    ///</summary>
    public void ExpungeMailbox() {
      this.DoAction(13);
    }

    // Retrieve the headers of the messages in the message set.

    ///<summary>
    ///  Retrieve the headers of the messages in the message set.
    ///</summary>
    public void RetrieveMessageHeaders() {
      this.DoAction(20);
    }

    // Retrieve the envelope and structure of the messages in the message set.

    ///<summary>
    ///  Retrieve the envelope and structure of the messages in the message set.
    ///</summary>
    public void RetrieveMessageInfo() {
      this.DoAction(19);
    }

    // Retrieve a part of the messages in the message set.

    ///<summary>
    ///  Retrieve a part of the messages in the message set.
    ///</summary>
    public void RetrieveMessagePart() {
      // Needs partId set and a valid range; the range arithmetic is in PerformAction.
      this.DoAction(22);
    }

    // Retrieve the text of the messages in the message set.

    ///<summary>
    ///  Retrieve the text of the messages in the message set.
    ///</summary>
    public void RetrieveMessageText() {
      this.DoAction(21);
    }

    // Interrupt the current action.

    ///<summary>
    ///  Interrupt the current action.
    ///</summary>
    public void Interrupt() {
      // Action 0 skips the lock and the busy check, so it can run while another action is in
      // progress.
      this.DoAction(0);
    }

    // List the mailboxes matching the mailbox name.

    ///<summary>
    ///  List the mailboxes matching the mailbox name.
    ///</summary>
    public void ListMailboxes() {
      this.DoAction(15);
    }

    // List the subscribed mailboxes matching the mailbox name.

    ///<summary>
    ///  List the subscribed mailboxes matching the mailbox name.
    ///</summary>
    public void ListSubscribedMailboxes() {
      this.DoAction(16);
    }

    // Send a NOOP command to the server.

    ///<summary>
    ///  Send a NOOP command to the server.
    ///</summary>
    public void Noop() {
      this.DoAction(1);
    }

    // Rename the mailbox to the new name.

    ///<summary>
    ///  Rename the mailbox to the new name.
    ///</summary>
    public void RenameMailbox() {
      this.DoAction(8);
    }

    // Replace the flags of the messages in the message set.

    ///<summary>
    ///  Replace the flags of the messages in the message set.
    ///</summary>
    public void StoreMessageFlags() {
      // Replaces all flags with messageFlags, wrapped in parentheses if they are not already.
      this.DoAction(23);
    }

    // Search the selected mailbox and fetch the matching messages.

    ///<summary>
    ///  Search the selected mailbox and fetch the matching messages.
    ///</summary>
    public void SearchMailbox() {
      // Runs one SEARCH and then one FETCH FULL per returned id, raising a MessageInfo event for
      // each.
      this.DoAction(9);
    }

    // Select a mailbox.

    ///<summary>
    ///  Select a mailbox.
    ///</summary>
    public void SelectMailbox() {
      this.DoAction(4);
    }

    // Add the given flags to the messages in the message set.

    ///<summary>
    ///  Add the given flags to the messages in the message set.
    ///</summary>
    public void AddMessageFlags(StringValue flags) {
      // Overwrites the stored messageFlags, so these flags stay in place for later store or append
      // calls.
      messageFlags = flags;
      this.DoAction(24);
    }

    // Subscribe to the mailbox.

    ///<summary>
    ///  Subscribe to the mailbox.
    ///</summary>
    public void SubscribeMailbox() {
      this.DoAction(17);
    }

    // Remove the flags from the messages in the message set.

    ///<summary>
    ///  Remove the flags from the messages in the message set.
    ///</summary>
    public void RemoveMessageFlags() {
      // Uses the current messageFlags as the flags to remove.
      this.DoAction(25);
    }

    // Unsubscribe from the mailbox.

    ///<summary>
    ///  Unsubscribe from the mailbox.
    ///</summary>
    public void UnsubscribeMailbox() {
      this.DoAction(18);
    }
    #endregion SimpleActions ...
    
    #region PROPERTY PeekMode ...
    public bool GetPeekMode() {
      return peekMode;
    }

    public void SetPeekMode(bool value) {
      peekMode = value;
    }
    #endregion PROPERTY PeekMode ...
    
    #region PROPERTY CurrentAction ...
    /// <summary>
    /// Returns 0 whenever no action is in progress.
    /// </summary>
    public int GetCurrentAction() {
      return currentAction;
    }
    #endregion PROPERTY CurrentAction ...
    
    #region PROPERTY RangeStart ...
    public void SetRangeStart(int value) {
      rangeStart = value;
    }

    public int GetRangeStart() {
      return rangeStart;
    }
    #endregion PROPERTY RangeStart ...
    #region PROPERTY RangeEnd ...
    public void SetRangeEnd(int value) {
      rangeEnd = value;
    }

    public int GetRangeEnd() {
      return rangeEnd;
    }
    #endregion PROPERTY RangeEnd ...
    
    #region PROPERTY Command ...
    public void SetCommand(StringValue value) {
      // Setting the command also runs it at once as action 26. Its untagged replies go only to the
      // PITrail event, because no parser handles that action.
      customCommand = (value==null)?ComponentBase.EmptyBuffer:value;
      this.DoAction(26);
    }
    #endregion PROPERTY Command ...
    #region PROPERTY Mailbox ...
    public StringValue GetMailbox() {
      return mailbox;
    }

    public void SetMailbox(StringValue value) {
      // Null becomes the empty buffer. ExecuteCommand then sends an empty argument as "", so the
      // name is still present on the command line.
      mailbox = (value==null)?ComponentBase.EmptyBuffer:value;
    }
    #endregion PROPERTY Mailbox ...
    #region PROPERTY MailboxFlags ...
    public StringValue GetMailboxFlags() {
      return mailboxFlags;
    }
    #endregion PROPERTY MailboxFlags ...
    #region PROPERTY MailPort ...
    public int GetMailPort() {
      return this.GetDestinationPort();
    }

    public void SetMailPort(int value) {
      this.SetDestinationPort(value);
    }
    #endregion PROPERTY MailPort ...
    #region PROPERTY MailServer ...
    public StringValue GetMailServer() {
      return this.GetDestinationHost();
    }

    public void SetMailServer(StringValue value) {
      this.SetDestinationHost(value);
    }
    #endregion PROPERTY MailServer ...
    #region PROPERTY MessageBcc ...
    public StringValue GetMessageBcc(int index) {
      try {
        // An out-of-range index or a failed cast returns an empty string instead of throwing; Cc
        // and To behave the same way.
        return (StringValue)messageBcc.GetAt(index);
      }
      catch (Exception) {
        return StringValue.FromText("");
      }
    }
    #endregion PROPERTY MessageBcc ...
    #region PROPERTY MessageCc ...
    public StringValue GetMessageCc(int index) {
      try {
        return (StringValue)messageCc.GetAt(index);
      }
      catch (Exception) {
        return StringValue.FromText("");
      }
    }
    #endregion PROPERTY MessageCc ...
    #region PROPERTY MessageContentParameters ...
    public StringValue GetMessageContentParameters() {
      return messageContentParameters;
    }
    #endregion PROPERTY MessageContentParameters ...
    #region PROPERTY MessageContentType ...
    public StringValue GetMessageContentType() {
      return messageContentType;
    }
    #endregion PROPERTY MessageContentType ...
    #region PROPERTY MessageContentEncoding ...
    public StringValue GetMessageContentEncoding() {
      return messageContentEncoding;
    }
    #endregion PROPERTY MessageContentEncoding ...
    #region PROPERTY MessageCount ...
    public int GetMessageCount() {
      // Filled from the untagged EXISTS line during SELECT, EXAMINE or NOOP.
      return messageCount;
    }
    #endregion PROPERTY MessageCount ...
    #region PROPERTY MessageDate ...
    public StringValue GetMessageDate() {
      return messageDate;
    }
    #endregion PROPERTY MessageDate ...
    #region PROPERTY MessageInternalDate ...
    public StringValue GetMessageInternalDate() {
      return messageInternalDate;
    }
    #endregion PROPERTY MessageInternalDate ...
    #region PROPERTY MessageFlags ...
    public StringValue GetMessageFlags() {
      return messageFlags;
    }

    public void SetMessageFlags(StringValue value) {
      messageFlags = (value==null)?ComponentBase.EmptyBuffer:value;
    }
    #endregion PROPERTY MessageFlags ...
    #region PROPERTY MessageFrom ...
    public StringValue GetMessageFrom() {
      // Holds all From addresses formatted and joined with ", " in one string, unlike To, Cc and
      // Bcc.
      return this.messageFrom;
    }
    #endregion PROPERTY MessageFrom ...
    #region PROPERTY MessageHeaders ...
    public StringValue GetMessageHeaders() {
      return this.messageHeaders;
    }

    public void SetMessageHeaders(StringValue value) {
      this.messageHeaders = (value==null)?ComponentBase.EmptyBuffer:value;
    }
    #endregion PROPERTY MessageHeaders ...
    #region PROPERTY MessageId ...
    public StringValue GetMessageId() {
      return this.messageId;
    }
    #endregion PROPERTY MessageId ...
    #region PROPERTY MessageInReplyTo ...
    public StringValue GetMessageInReplyTo() {
      return messageInReplyTo;
    }
    #endregion PROPERTY MessageInReplyTo ...
    #region PROPERTY MessageNetId ...
    public StringValue GetMessageNetId() {
      // Holds the message-id field of the envelope, while messageId holds the sequence number or
      // UID.
      return messageNetId;
    }
    #endregion PROPERTY MessageNetId ...
    #region PROPERTY MessageReplyTo ...
    public StringValue GetMessageReplyTo() {
      return messageReplyTo;
    }
    #endregion PROPERTY MessageReplyTo ...
    #region PROPERTY MessageSender ...
    public StringValue GetMessageSender() {
      return messageSender;
    }
    #endregion PROPERTY MessageSender ...
    #region PROPERTY MessageSet ...
    public StringValue GetMessageSet() {
      return messageSet;
    }

    public void SetMessageSet(StringValue value) {
      messageSet = (value==null)?ComponentBase.EmptyBuffer:value;
    }
    #endregion PROPERTY MessageSet ...
    #region PROPERTY MessageSize ...
    public int GetMessageSize() {
      return messageSize;
    }
    #endregion PROPERTY MessageSize ...
    #region PROPERTY MessageSubject ...
    public StringValue GetMessageSubject() {
      return messageSubject;
    }
    #endregion PROPERTY MessageSubject ...
    #region PROPERTY MessageText ...
    public StringValue GetMessageText() {
      return messageText;
    }

    public void SetMessageText(StringValue value) {
      messageText = (value==null)?ComponentBase.EmptyBuffer:value;
    }
    #endregion PROPERTY MessageText ...
    #region PROPERTY MessageTo ...
    public StringValue GetMessageTo(int index) {
      try {
        return (StringValue)messageTo.GetAt(index);
      }
      catch (Exception) {
        return StringValue.FromText("");
      }
    }
    #endregion PROPERTY MessageTo ...
    #region PROPERTY NewName ...
    public StringValue GetNewName() {
      return newName;
    }

    public void SetNewName(StringValue value) {
      newName = (value==null)?ComponentBase.EmptyBuffer:value;
    }
    #endregion PROPERTY NewName ...
    #region PROPERTY PartId ...
    public StringValue GetPartId() {
      return partId;
    }

    public void SetPartId(StringValue value) {
      partId = (value==null)?ComponentBase.EmptyBuffer:value;
    }
    #endregion PROPERTY PartId ...
    #region PROPERTY Password ...
    public StringValue GetLoginPassword() {
      // Sent as the second LOGIN argument; the PITrail copy of that line has it masked.
      return password;
    }

    public void SetLoginPassword(StringValue value) {
      password = (value==null)?ComponentBase.EmptyBuffer:value;
    }
    #endregion PROPERTY Password ...
    #region PROPERTY RecentMessageCount ...
    public int GetRecentMessageCount() {
      return recentMessageCount;
    }
    #endregion PROPERTY RecentMessageCount ...
    #region PROPERTY SearchCriteria ...
    public StringValue GetSearchCriteria() {
      return searchCriteria;
    }

    public void SetSearchCriteria(StringValue value) {
      searchCriteria = (value==null)?ComponentBase.EmptyBuffer:value;
    }
    #endregion PROPERTY SearchCriteria ...
    #region PROPERTY UidMode ...
    public bool IsUidMode() {
      return uidMode;
    }

    public void SetUidMode(bool value) {
      uidMode = value;
    }
    #endregion PROPERTY UidMode ...
    #region PROPERTY User ...
    public StringValue GetUser() {
      return user;
    }

    public void SetUser(StringValue value) {
      user = (value==null)?ComponentBase.EmptyBuffer:value;
    }
    #endregion PROPERTY User ...

    /// <summary>
    /// Encodes line plus terminator with the default encoding, writes it, then always reads one
    /// response. A null line skips the write and leaves only the read.
    /// </summary>
    private void SendRawLine(StringValue line, StringValue terminator) {
      if (line != null) {
        this.WriteAt(MimeHeaderCodec.ToDefaultBytes(StringValue.Concat(line, terminator)), base.Ticks, 1);
      }
      this.ReadResponse();
    }

    /// <summary>
    /// Reads one line into receivedData. When it ends with "}", the line announces a literal of the
    /// given size, e.g. "* 3 FETCH (RFC822.HEADER {120}". The loop reads that literal with no
    /// end-of-line pattern and the line limit set to its size, restores CRLF and the old limit,
    /// reads the rest of the line, and repeats while that rest ends with "}" again. Pieces are
    /// joined with a newline before each literal, and the joined text replaces receivedData so
    /// parsers see one logical line.
    /// </summary>
    private void ReadResponse() {
      this.WaitForResponse();
      if (receivedData.EndsWithText("}")) {
        ByteBuilder builder = new ByteBuilder(StringValue.ToNativeString(receivedData));
        while (receivedData.EndsWithText("}")) {
          builder.Append(StringValue.ToNativeString(ComponentBase.NewLine));
          // Takes the text between the last "{" and the closing "}". Non-numeric text parses as 0
          // through ParseInt, while a negative size aborts with the whole line in the exception.
          int length = ParseInt(StringValue.FromText(receivedData.SubstringRange(receivedData.LastIndexOfChar('{') + 1, receivedData.Length() - 1)));
          if (length < 0) {
            throw new CoreException(311, receivedData);
          }
          // Saves the limit, because the literal read changes it and the following CRLF-terminated
          // read needs the normal limit back.
          int bufferSize = this.GetMaxLineLength();
          this.SetMaxLineLength(length);
          base.SetEol(ComponentBase.EmptyBytes);
          this.WaitForResponse();
          builder.Append(StringValue.ToNativeString(receivedData));
          base.SetEol(ComponentBase.CrLfPattern);
          this.SetMaxLineLength(bufferSize);
          this.WaitForResponse();
          builder.Append(StringValue.ToNativeString(receivedData));
        }
        receivedData = builder.ToByteString();
      }
    }

    /// <summary>
    /// Returns 0 for text that is not a number. Only FormatException is caught, so a value outside
    /// the int range still throws OverflowException.
    /// </summary>
    internal static int ParseInt(StringValue text) {
      try {
        return int.Parse(StringValue.ToNativeString(text));
      }
      catch (FormatException) {
        return 0;
      }
    }

    /// <summary>
    /// Treats the tokens as alternating name and value pairs, so tokens CHARSET, us-ascii, NAME,
    /// a.txt yield the token after NAME. Name matching ignores case, and a missing NAME gives an
    /// empty string.
    /// </summary>
    private StringValue FindNameParameter(StringValue parameters) {
      TokenReader reader = new TokenReader(parameters);
      while (reader.HasMore()) {
        StringValue name = reader.ReadToken();
        StringValue value = reader.ReadToken();
        if (name.EqualsIgnoreCase("NAME")) {
          return value;
        }
      }
      return StringValue.FromText("");
    }

    /// <summary>
    /// Handles one untagged line of SELECT, EXAMINE or NOOP after the leading "*". "FLAGS (…)"
    /// stores the list token, "172 EXISTS" sets messageCount to 172, and "3 RECENT" sets
    /// recentMessageCount to 3; any other line is ignored.
    /// </summary>
    private void ParseSelectResponse() {
      TokenReader reader = new TokenReader(receivedData);
      reader.ReadToken();
      StringValue first = reader.ReadToken();
      StringValue second = reader.ReadToken();
      if (first.EqualsIgnoreCase("FLAGS")) {
        mailboxFlags = second;
      }
      else if (second.EqualsIgnoreCase("EXISTS")) {
        messageCount = ParseInt(first);
      }
      else if (second.EqualsIgnoreCase("RECENT")) {
        recentMessageCount = ParseInt(first);
      }
    }

    /// <summary>
    /// Reads "* LIST (flags) delimiter name" in fixed order, skipping the asterisk and the command
    /// word, and raises one MailboxList event per line. LSUB lines have the same layout.
    /// </summary>
    private void ParseListResponse() {
      TokenReader reader = new TokenReader(receivedData);
      reader.ReadToken();
      reader.ReadToken();
      StringValue flags = reader.ReadToken();
      StringValue delimiter = reader.ReadToken();
      StringValue name = reader.ReadToken();
      this.OnMailboxList(name, delimiter, flags);
    }

    private StringValue FormatAddress(StringValue address) {
      TokenReader reader = new TokenReader(address, true);
      ByteBuilder builder = new ByteBuilder();
      StringValue name = reader.ReadToken();
      if (!name.EqualsIgnoreCase("NIL")) {
        builder.Append(StringValue.ToNativeString(StringValue.Concat(base.HeaderCodec.DecodeHeader(name), StringValue.FromText(" "))));
      }
      reader.ReadToken();
      builder.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.FromText("<"), reader.ReadToken()), StringValue.FromText("@")), reader.ReadToken()), StringValue.FromText(">"))));
      return builder.ToByteString();
    }

    /// <summary>
    /// A NIL list gives an empty string. Otherwise every address is formatted and joined with ", ",
    /// and the walk stops at the first empty token.
    /// </summary>
    private StringValue FormatAddressList(StringValue list) {
      if (list.EqualsIgnoreCase("NIL")) {
        return StringValue.FromText("");
      }
      TokenReader reader = new TokenReader(list, true);
      StringValue address = reader.ReadToken();
      ByteBuilder builder = new ByteBuilder(StringValue.ToNativeString(this.FormatAddress(address)));
      while ((address = reader.ReadToken()).Length() > 0) {
        builder.Append(", ").Append(StringValue.ToNativeString(this.FormatAddress(address)));
      }
      return builder.ToByteString();
    }

    /// <summary>
    /// Walks the list the same way as FormatAddressList but keeps each formatted address as its own
    /// entry; NIL gives an empty list.
    /// </summary>
    private ObjectList ParseAddressList(StringValue list) {
      ObjectList addresses = new ObjectList();
      if (list.EqualsIgnoreCase("NIL")) {
        return addresses;
      }
      TokenReader reader = new TokenReader(list, true);
      StringValue address = reader.ReadToken();
      addresses.Add(this.FormatAddress(address));
      while ((address = reader.ReadToken()).Length() > 0) {
        addresses.Add(this.FormatAddress(address));
      }
      return addresses;
    }

    /// <summary>
    /// Reads the envelope fields in protocol order: date, subject, from, sender, reply-to, to, cc,
    /// bcc, in-reply-to and message-id. The subject is header-decoded before its NIL check, and NIL
    /// text fields become empty strings.
    /// </summary>
    private void ParseEnvelope(StringValue envelope) {
      TokenReader reader = new TokenReader(envelope, true);
      messageDate = reader.ReadToken();
      if (messageDate.Equals("NIL")) {
        messageDate = StringValue.FromText("");
      }
      messageSubject = base.HeaderCodec.DecodeHeader(reader.ReadToken());
      if (messageSubject.Equals("NIL")) {
        messageSubject = StringValue.FromText("");
      }
      // Roles usually holding one address are flattened to strings, while the recipient roles
      // below keep a list entry per address.
      this.messageFrom = this.FormatAddressList(reader.ReadToken());
      messageSender = this.FormatAddressList(reader.ReadToken());
      messageReplyTo = this.FormatAddressList(reader.ReadToken());
      messageTo = this.ParseAddressList(reader.ReadToken());
      messageCc = this.ParseAddressList(reader.ReadToken());
      messageBcc = this.ParseAddressList(reader.ReadToken());
      messageInReplyTo = reader.ReadToken();
      if (messageInReplyTo.Equals("NIL")) {
        messageInReplyTo = StringValue.FromText("");
      }
      messageNetId = reader.ReadToken();
      if (messageNetId.Equals("NIL")) {
        messageNetId = StringValue.FromText("");
      }
    }

    /// <summary>
    /// A first token in parentheses marks a multipart body. The content type then becomes
    /// "multipart/" plus the subtype from ReadQuotedString, and each parenthesized child goes to
    /// ParseBodyPart with part numbers "1", "2" and so on, up to the first token that is not
    /// parenthesized. Otherwise the fields are read in order: type, subtype, parameters, id and
    /// description (both skipped), encoding and size.
    /// </summary>
    private void ParseBodyStructure(StringValue body) {
      TokenReader reader = new TokenReader(body, true);
      StringValue first = reader.ReadToken();
      if (first.StartsWithText(StringValue.ToNativeString(OpenParenthesis))) {
        StringValue subtype = reader.ReadQuotedString();
        messageContentType = StringValue.Concat(StringValue.FromText("multipart/"), subtype);
        int index = 1;
        while (first.StartsWithText(StringValue.ToNativeString(OpenParenthesis))) {
          this.ParseBodyPart(first, StringValue.FromText(string.Concat("", index++)), subtype);
          first = reader.ReadToken();
        }
      }
      else {
        messageContentType = StringValue.Concat(StringValue.Concat(first, StringValue.FromText("/")), reader.ReadToken());
        messageContentParameters = reader.ReadToken();
        reader.ReadToken();
        reader.ReadToken();
        messageContentEncoding = reader.ReadToken();
        messageSize = ParseInt(reader.ReadToken());
      }
    }

    /// <summary>
    /// Recursively numbers and reports one body part. A nested multipart numbers its children as
    /// partNumber plus ".1", ".2", so child 2 of part 1 becomes "1.2"; with an empty partNumber no
    /// dot is added. Leaf parts raise one MessagePart event with the lowercase type/subtype, size,
    /// encoding, raw parameters and the enclosing multipart subtype.
    /// </summary>
    private void ParseBodyPart(StringValue part, StringValue partNumber, StringValue multipartType) {
      TokenReader reader = new TokenReader(part, true);
      StringValue first = reader.ReadToken();
      StringValue prefix;
      if (first.StartsWithText(StringValue.ToNativeString(OpenParenthesis))) {
        StringValue subtype = reader.ReadQuotedString();
        int index = 1;
        while (first.StartsWithText(StringValue.ToNativeString(OpenParenthesis))) {
          prefix = (partNumber.Length() != 0)?StringValue.Concat(partNumber, StringValue.FromText(".")):partNumber;
          this.ParseBodyPart(first, StringValue.FromText(string.Concat(StringValue.ToNativeString(prefix), index++)), subtype);
          first = reader.ReadToken();
        }
        return;
      }
      StringValue contentType = StringValue.FromText(string.Concat(first.ToLowerCase(), '/', reader.ReadToken().ToLowerCase()));
      StringValue parameters = reader.ReadToken();
      reader.ReadToken();
      reader.ReadToken();
      StringValue encoding = reader.ReadToken();
      int size = ParseInt(reader.ReadToken());
      // An embedded message is reported itself, then its envelope token is skipped and its own
      // body is parsed. An empty body token ends the walk.
      if (contentType.EqualsIgnoreCase("message/rfc822")) {
        this.OnMessagePart(partNumber, size, contentType, StringValue.FromText(""), encoding, parameters, multipartType);
        reader.ReadToken();
        StringValue inner = reader.ReadToken();
        if (inner.Length() == 0) {
          return;
        }
        // An inner body whose second character is not "(" is a single part, numbered partNumber.1
        // (part 2 gives "2.1"). A multipart inner body keeps partNumber, so its children become
        // "2.1", "2.2".
        if (inner.Length() > 1 && inner.CharAt(1) != OpenParenthesis.CharAt(0)) {
          prefix = StringValue.Concat(partNumber, StringValue.FromText(".1"));
        }
        else {
          prefix = partNumber;
        }
        this.ParseBodyPart(inner, prefix, StringValue.FromText(""));
      }
      else {
        StringValue parameterList = StringValue.FromText("");
        // Strips the outer parentheses of the parameter list before looking for NAME. If the
        // substring fails, the list stays empty and the file name is empty.
        try {
          parameterList = StringValue.FromText(parameters.SubstringRange(1, parameters.Length() - 1));
        }
        catch (Exception) {
        }
        StringValue fileName = this.FindNameParameter(parameterList);
        this.OnMessagePart(partNumber, size, contentType, fileName, encoding, parameters, multipartType);
      }
    }

    /// <summary>
    /// Clears every per-message field first, so values from the previous FETCH line do not carry
    /// over to a message that lacks them. For "* 12 FETCH (…)", 12 becomes messageId. The
    /// parenthesized list is then read as name/value pairs until an empty token, and one
    /// MessageInfo event is raised at the end.
    /// </summary>
    private void ParseFetchResponse() {
      messageSubject = StringValue.FromText("");
      messageContentType = StringValue.FromText("");
      messageContentParameters = StringValue.FromText("");
      messageContentEncoding = StringValue.FromText("");
      this.messageId = messageInReplyTo = StringValue.FromText("");
      messageNetId = StringValue.FromText("");
      messageFlags = StringValue.FromText("");
      this.messageFrom = StringValue.FromText("");
      messageSender = StringValue.FromText("");
      messageReplyTo = StringValue.FromText("");
      messageDate = StringValue.FromText("");
      messageInternalDate = StringValue.FromText("");
      messageText = StringValue.FromText("");
      this.messageHeaders = StringValue.FromText("");
      messageSize = 0;
      messageCc = new ObjectList();
      messageBcc = new ObjectList();
      messageTo = new ObjectList();
      TokenReader reader = new TokenReader(receivedData);
      reader.ReadToken();
      this.messageId = reader.ReadToken();
      reader.ReadToken();
      reader = new TokenReader(reader.ReadToken(), true);
      StringValue name, value;
      while ((name = reader.ReadToken()).Length() > 0) {
        value = reader.ReadToken();
        // In uid mode the UID item replaces the sequence number, so events carry UIDs.
        if (uidMode && name.EqualsIgnoreCase("UID")) {
          this.messageId = value;
        }
        else if (name.EqualsIgnoreCase("FLAGS")) {
          messageFlags = value.Equals("NIL")?ComponentBase.EmptyBuffer:value;
        }
        else if (name.EqualsIgnoreCase("INTERNALDATE")) {
          messageInternalDate = value.Equals("NIL")?ComponentBase.EmptyBuffer:value;
        }
        else if (name.EqualsIgnoreCase("RFC822.SIZE")) {
          messageSize = ParseInt(value);
        }
        else if (name.EqualsIgnoreCase("ENVELOPE")) {
          this.ParseEnvelope(value);
        }
        else if (name.EqualsIgnoreCase("BODY") && actionState != 27) {
          this.ParseBodyStructure(value);
        }
      }
      this.OnMessageInfo(this.messageId, messageSubject, messageDate, this.messageFrom, messageFlags, messageSize);
    }

    /// <summary>
    /// Skips "*", the message number and "FETCH", then takes the value after the first item name as
    /// the headers. This relies on ReadResponse having merged the literal into receivedData.
    /// </summary>
    private void ParseHeaderResponse() {
      TokenReader reader = new TokenReader(receivedData);
      reader.ReadToken();
      reader.ReadToken();
      reader.ReadToken();
      TokenReader items = new TokenReader(reader.ReadToken(), true);
      items.ReadToken();
      this.messageHeaders = items.ReadToken();
    }

    /// <summary>
    /// Finds the first item whose name starts with RFC822 or BODY and takes the next token as the
    /// text. If no such item exists, an error goes to NotifyError and the method returns without
    /// throwing or raising transfer events.
    /// </summary>
    private void ParseTextResponse() {
      TokenReader reader = new TokenReader(receivedData);
      reader.ReadToken();
      reader.ReadToken();
      reader.ReadToken();
      TokenReader items = new TokenReader(reader.ReadToken(), true);
      StringValue item;
      for (;;) {
        if (!items.HasMore()) {
          ((SocksClient)this).NotifyError(new CoreException(311));
          return;
        }
        item = items.ReadToken();
        if (item.StartsWithText("RFC822") || item.StartsWithText("BODY")) {
          break;
        }
      }
      StringValue text = items.ReadToken();
      // Emptied before StartTransfer so a handler reading it then sees no stale text; it is set to
      // the text plus a newline just after.
      messageText = StringValue.FromText("");
      this.OnStartTransfer();
      messageText = StringValue.Concat(text, ComponentBase.NewLine);
      // When a file path is set, the raw text without the added newline is written to the file. A
      // file error is reported as an error event, and the transfer events still follow.
      if (base.filePath.Length() > 0) {
        try {
          this.OpenFile();
          base.WriteToFile(MimeHeaderCodec.ToDefaultBytes(text), ComponentBase.EmptyBytes);
        }
        catch (CoreException ex) {
          ((SocksClient)this).NotifyError(ex);
        }
      }
      this.OnTransfer(messageText.Length(), messageText);
      this.OnEndTransfer();
      // Closes the file after EndTransfer, whether or not writing succeeded.
      this.CloseFile();
    }

    /// <summary>
    /// Builds "tag command [arg1] [arg2] [{n}]", leaving out a null argument and sending an empty
    /// one as "". With a literal, the "{n}" size goes on the line, SendRawLine reads the
    /// continuation reply, and then the literal bytes and a CRLF are sent. The loop then sends
    /// untagged "*" lines to the parser chosen by currentAction and only traces other untagged
    /// lines. "tag OK " ends the command, and any other reply with this tag throws with that line.
    /// </summary>
    private void ExecuteCommand(StringValue command, StringValue argument1, StringValue argument2, StringValue literal) {
      ByteBuilder line = new ByteBuilder();
      string tag = string.Format("{0:x}", this.commandTag++);
      line.Append(tag).Append(' ');
      line.Append(StringValue.ToNativeString(command));
      if (argument1 != null) {
        line.Append(" ").Append(StringValue.ToNativeString((argument1.Length() > 0)?argument1:StringValue.FromText("\"\"")));
      }
      if (argument2 != null) {
        line.Append(" ").Append(StringValue.ToNativeString((argument2.Length() > 0)?argument2:StringValue.FromText("\"\"")));
      }
      if (literal != null) {
        line.Append(" {").Append(literal.Length()).Append("}");
      }
      StringValue trail = line.ToByteString();
      // Masks only the trace copy by replacing the last argument2-length characters, so "5 LOGIN
      // bob secret" appears as "5 LOGIN bob ********" while the line actually sent still carries
      // the password.
      if (command.EqualsIgnoreCase("LOGIN") && argument2 != null && argument2.Length() > 0) {
        trail = StringValue.FromText(trail.SubstringRange(0, trail.Length() - argument2.Length()) + "********");
      }
      this.OnPITrail(0, trail);
      this.SendRawLine(line.ToByteString(), ComponentBase.NewLine);
      if (literal != null) {
        this.OnPITrail(1, receivedData);
        this.OnPITrail(0, literal);
        this.SendLine(literal);
        base.SendBytes2(ComponentBase.CrLfPattern);
      }
      for (;;) {
        this.OnPITrail(1, receivedData);
        if (receivedData.StartsWithText("*")) {
          // Actions without a case here, such as CREATE or a raw command, only have their untagged
          // lines traced.
          switch (currentAction) {
            case 1:
            case 4:
            case 5:
              this.ParseSelectResponse();
              break;
            case 9:
              // Before actionState becomes 27, the untagged line is the SEARCH result, kept whole
              // for PerformAction to split.
              if (actionState == 27) {
                this.ParseFetchResponse();
              }
              else {
                searchResponse = receivedData;
              }
              break;
            case 15:
            case 16:
              this.ParseListResponse();
              break;
            case 19:
              this.ParseFetchResponse();
              break;
            case 20:
              this.ParseHeaderResponse();
              break;
            case 21:
            case 22:
              this.ParseTextResponse();
              break;
          }
        }
        else if (receivedData.StartsWithText(tag)) {
          if (receivedData.StartsWithText(string.Concat(tag, " OK "))) {
            break;
          }
          throw new CoreException(311, receivedData);
        }
        // Reads the next line after every line that did not end the command, including untagged
        // lines just parsed.
        this.ReadResponse();
      }
    }

    private void ExecuteCommand(StringValue command) {
      this.ExecuteCommand(command, null, null, null);
    }

    private void ExecuteCommand(StringValue command, StringValue argument1) {
      this.ExecuteCommand(command, argument1, null, null);
    }

    private void ExecuteCommand(StringValue command, StringValue argument1, StringValue argument2) {
      this.ExecuteCommand(command, argument1, argument2, null);
    }

    /// <summary>
    /// Throws unless a SELECT or EXAMINE has succeeded on this instance.
    /// </summary>
    internal void CheckMailboxSelected() {
      if (!mailboxSelected) {
        throw new CoreException(314);
      }
    }

    /// <summary>
    /// Throws when no message set is given, before any command is sent.
    /// </summary>
    private void CheckMessageSet() {
      if (messageSet.Length() == 0) {
        throw new CoreException(316);
      }
    }

    /// <summary>
    /// Leaves a list that already starts with "(" as it is and wraps anything else, so "\Seen
    /// \Flagged" becomes "(\Seen \Flagged)" and an empty value becomes "()".
    /// </summary>
    private StringValue WrapInParentheses(StringValue flags) {
      if (flags.StartsWithText(StringValue.ToNativeString(OpenParenthesis))) {
        return flags;
      }
      return StringValue.Concat(StringValue.Concat(OpenParenthesis, flags), CloseParenthesis);
    }

    /// <summary>
    /// Entry point for every action number; PerformAction turns an unknown number into a
    /// CoreException with code 304.
    /// </summary>
    public void DoAction(int action) {
      this.PerformAction(action);
    }

    /// <summary>
    /// Runs one action from start to end. Action 0 cancels the running operation without taking the
    /// lock. For other actions the lock is held only while checking that nothing is running,
    /// calling ResetTicks, connecting first if needed and recording the action; the command
    /// exchange runs outside the lock so Interrupt can reach it. A CoreException is kept in
    /// PendingError unless one is already there, and the finally block marks the instance idle and
    /// rethrows it.
    /// </summary>
    private void PerformAction(int action) {
      if (action == 0) {
        this.CancelOperation();
        return;
      }
      ThreadLockHelper.AcquireLock(LockObject);
      try {
        if (currentAction != 0) {
          throw new CoreException(312);
        }
        this.ResetTicks();
        // Every action except connect and disconnect logs in on demand, so calling SelectMailbox
        // on a fresh instance first connects and sends LOGIN.
        if (!this.IsConnected() && action != 2 && action != 3) {
          this.PerformAction(2);
        }
        currentAction = action;
        actionState = 0;
      }
      finally {
        ThreadLockHelper.ReleaseLock(LockObject);
      }
      StringValue flags = null;
      try {
        try {
          StringValue fetch;
          TokenReader reader;
          StringValue id, section, range;
          switch (action) {
            case 1:
              this.ExecuteCommand(StringValue.FromText("NOOP"));
              break;
            case 2:
              if (!this.IsConnected()) {
                this.OnPITrail(2, StringValue.FromText("Connecting to IMAP server."));
                // Starts receiving, then reads and traces the server greeting before LOGIN is
                // sent.
                this.RunReceiveLoop();
                this.ReadResponse();
                this.OnPITrail(1, receivedData);
              }
              this.ExecuteCommand(StringValue.FromText("LOGIN"), user, password);
              break;
            case 3:
              if (this.IsConnected()) {
                this.ExecuteCommand(StringValue.FromText("LOGOUT"));
                this.OnPITrail(2, StringValue.FromText("Forcing disconnection from IMAP server."));
                ((SocksClient)this).OpenOrClose(false);
              }
              break;
            case 4:
              // Counts and flags are cleared before SELECT so the untagged FLAGS, EXISTS and
              // RECENT lines can refill them; a mailbox that sends none leaves zeros.
              mailboxFlags = StringValue.FromText("");
              recentMessageCount = 0;
              messageCount = 0;
              this.ExecuteCommand(StringValue.FromText("SELECT"), mailbox);
              mailboxSelected = true;
              break;
            case 5:
              mailboxFlags = StringValue.FromText("");
              recentMessageCount = 0;
              messageCount = 0;
              this.ExecuteCommand(StringValue.FromText("EXAMINE"), mailbox);
              mailboxSelected = true;
              break;
            case 6:
              this.ExecuteCommand(StringValue.FromText("CREATE"), mailbox);
              break;
            case 7:
              this.ExecuteCommand(StringValue.FromText("DELETE"), mailbox);
              break;
            case 8:
              // Sends mailbox as the old name and newName as the new one.
              this.ExecuteCommand(StringValue.FromText("RENAME"), mailbox, newName);
              break;
            case 9:
              this.CheckMailboxSelected();
              searchResponse = StringValue.FromText("");
              this.ExecuteCommand(StringValue.FromText(uidMode ? "UID SEARCH" : "SEARCH"), searchCriteria);
              reader = new TokenReader(searchResponse);
              // Skips "*" and "SEARCH"; each remaining token is a message number, or a UID in uid
              // mode. For example, "* SEARCH 4 9" leads to FETCH 4 FULL and FETCH 9 FULL.
              reader.ReadToken();
              reader.ReadToken();
              // From here on, ExecuteCommand sends untagged FETCH lines to ParseFetchResponse.
              actionState = 27;
              fetch = StringValue.FromText(uidMode ? "UID FETCH" : "FETCH");
              while ((id = reader.ReadToken()).Length() > 0) {
                this.ExecuteCommand(fetch, id, StringValue.FromText("FULL"));
              }
              break;
            case 10:
              this.CheckMailboxSelected();
              // ExecuteCommand omits a null flags argument, so APPEND without flags sends only the
              // mailbox and the literal size.
              if (messageFlags.Length() > 0) {
                flags = this.WrapInParentheses(messageFlags);
              }
              this.ExecuteCommand(StringValue.FromText("APPEND"), mailbox, flags, messageText);
              break;
            case 11:
              this.CheckMailboxSelected();
              this.CheckMessageSet();
              this.ExecuteCommand(StringValue.FromText(uidMode ? "UID COPY" : "COPY"), messageSet, mailbox);
              break;
            case 12:
              this.CheckMailboxSelected();
              this.ExecuteCommand(StringValue.FromText("CHECK"));
              break;
            case 13:
              this.CheckMailboxSelected();
              this.ExecuteCommand(StringValue.FromText("EXPUNGE"));
              break;
            case 14:
              this.CheckMailboxSelected();
              this.ExecuteCommand(StringValue.FromText("CLOSE"));
              break;
            case 15:
              // The empty reference name is part of the command text, so the mailbox value serves
              // as the list pattern.
              this.ExecuteCommand(StringValue.FromText("LIST \"\""), mailbox);
              break;
            case 16:
              this.ExecuteCommand(StringValue.FromText("LSUB \"\""), mailbox);
              break;
            case 17:
              this.ExecuteCommand(StringValue.FromText("SUBSCRIBE"), mailbox);
              break;
            case 18:
              this.ExecuteCommand(StringValue.FromText("UNSUBSCRIBE"), mailbox);
              break;
            case 19:
              this.CheckMailboxSelected();
              this.CheckMessageSet();
              fetch = StringValue.FromText(uidMode ? "UID FETCH" : "FETCH");
              this.ExecuteCommand(fetch, messageSet, StringValue.FromText("FULL"));
              break;
            case 20:
              this.CheckMailboxSelected();
              this.CheckMessageSet();
              fetch = StringValue.FromText(uidMode ? "UID FETCH" : "FETCH");
              this.ExecuteCommand(fetch, messageSet, StringValue.FromText(peekMode ? "BODY.PEEK[HEADER]" : "RFC822.HEADER"));
              break;
            case 21:
              this.CheckMailboxSelected();
              this.CheckMessageSet();
              fetch = StringValue.FromText(uidMode ? "UID FETCH" : "FETCH");
              this.ExecuteCommand(fetch, messageSet, StringValue.FromText(peekMode ? "BODY.PEEK[TEXT]" : "RFC822.TEXT"));
              break;
            case 22:
              this.CheckMailboxSelected();
              // Rejects a missing part id or a range that ends before it starts; with rangeStart
              // above 0, this also rejects rangeEnd 0.
              if (partId.Length() == 0 || rangeEnd < rangeStart) {
                throw new CoreException(315);
              }
              fetch = StringValue.FromText(uidMode ? "UID FETCH" : "FETCH");
              section = StringValue.Concat(StringValue.Concat(StringValue.FromText(string.Concat("BODY", peekMode ? ".PEEK" : "", "[")), partId), StringValue.FromText("]"));
              range = StringValue.FromText("");
              // Converts the 1-based inclusive range into a zero-based "<offset.length>". Start 11
              // and end 20 give "<10.10>". Start 0 and end 50 give "<0.50>", because Math.Max
              // treats start 0 as 1. When both are 0, no range is added and the whole part is
              // fetched.
              if (rangeStart > 0 || rangeEnd > 0) {
                range = StringValue.FromText(string.Concat("<", (rangeStart == 0) ? 0 : rangeStart - 1, ".", (rangeEnd > 0) ? rangeEnd - Math.Max(rangeStart, 1) + 1 : 0, ">"));
              }
              this.ExecuteCommand(fetch, messageSet, StringValue.Concat(section, range));
              break;
            case 23:
              this.CheckMailboxSelected();
              this.CheckMessageSet();
              // FLAGS replaces, +FLAGS adds and -FLAGS removes; the wrapped flags are joined to
              // the keyword and sent as one argument.
              flags = StringValue.Concat(StringValue.FromText("FLAGS "), this.WrapInParentheses(messageFlags));
              this.ExecuteCommand(StringValue.FromText(uidMode ? "UID STORE" : "STORE"), messageSet, flags);
              break;
            case 24:
              this.CheckMailboxSelected();
              this.CheckMessageSet();
              flags = StringValue.Concat(StringValue.FromText("+FLAGS "), this.WrapInParentheses(messageFlags));
              this.ExecuteCommand(StringValue.FromText(uidMode ? "UID STORE" : "STORE"), messageSet, flags);
              break;
            case 25:
              this.CheckMailboxSelected();
              this.CheckMessageSet();
              flags = StringValue.Concat(StringValue.FromText("-FLAGS "), this.WrapInParentheses(messageFlags));
              this.ExecuteCommand(StringValue.FromText(uidMode ? "UID STORE" : "STORE"), messageSet, flags);
              break;
            case 26:
              // Sends the raw command after the tag as it stands, with no arguments.
              this.ExecuteCommand(customCommand);
              break;
            default:
              throw new CoreException(304);
          }
        }
        catch (CoreException ex) {
          // Keeps an earlier pending error rather than overwriting it with this one.
          if (PendingError == null) {
            PendingError = ex;
          }
        }
      }
      finally {
        ThreadLockHelper.AcquireLock(LockObject);
        try {
          // Marks the instance idle on every path, including exceptions other than CoreException,
          // so a later action is not refused as busy.
          currentAction = 0;
          actionState = 0;
          if (PendingError != null) {
            // For error code 201, StartConnection(false, 0) is called first, and any CoreException
            // it raises is ignored so the pending error is the one thrown.
            if (PendingError.GetCode() == 201) {
              try {
                ((SocksClient)this).StartConnection(false, 0L);
              }
              catch (CoreException) {
              }
            }
            throw PendingError;
          }
        }
        finally {
          ThreadLockHelper.ReleaseLock(LockObject);
        }
      }
    }

    internal void AssignMessageHeaders(StringValue value) {
      // Sets the headers without the null-to-empty conversion that SetMessageHeaders applies.
      this.messageHeaders = value;
    }

    internal StringValue ReadMessageHeaders() {
      return this.GetMessageHeaders();
    }

    internal void SetMessageTextBytes(byte[] value) {
      // Converts through the ASCII helpers of MimeHeaderCodec, the reverse of GetMessageTextBytes.
      messageText = MimeHeaderCodec.ToAsciiString(value);
    }

    internal byte[] GetMessageTextBytes() {
      return MimeHeaderCodec.ToAsciiBytes(messageText);
    }

    #region EventHandler Hooks ...
    /// <summary>
    /// Direction 0 marks lines sent, 1 marks lines received and 2 marks informational notes, as the
    /// calls in this class use them.
    /// </summary>
    public virtual void OnPITrail(int direction, StringValue message) {
      if (this.Listener!=null) this.Listener.FirePITrail(direction, message);
    }
    
    /// <summary>
    /// Each hook is virtual and forwards to Listener only when one is set, so a subclass can
    /// intercept an event by overriding it.
    /// </summary>
    public virtual void OnMailboxList(StringValue name, StringValue delimiter, StringValue flags) {
      if (this.Listener!=null) this.Listener.FireMailboxList(name, delimiter, flags);
    }
    
    public virtual void OnMessageInfo(StringValue id, StringValue subject, StringValue date, StringValue from, StringValue flags, int size) {
      if (this.Listener!=null) this.Listener.FireMessageInfo(id, subject, date, from, flags, size);
    }
    
    public virtual void OnMessagePart(StringValue partNumber, int size, StringValue contentType, StringValue fileName, StringValue encoding, StringValue parameters, StringValue multipartType) {
      if (this.Listener!=null) this.Listener.FireMessagePart(partNumber, size, contentType, fileName, encoding, parameters, multipartType);
    }
    
    public virtual void OnStartTransfer() {
      if (this.Listener!=null) this.Listener.FireStartTransfer();
    }
    
    public virtual void OnTransfer(int length, StringValue text) {
      if (this.Listener!=null) this.Listener.FireTransfer(length, text);
    }
    
    public virtual void OnEndTransfer() {
      if (this.Listener!=null) this.Listener.FireEndTransfer();
    }

    /// <summary>
    /// Forwards the error's code and description; the text parser uses it to report problems
    /// without aborting the fetch.
    /// </summary>
    public override void NotifyError(CoreException error) {
      if (this.Listener!=null) this.Listener.FireError(error.GetCode(), error.GetDescription());
    }
    #endregion EventHandler Hooks ...
    

    /// <summary>
    /// Used both to build parenthesized flag lists and to recognise parenthesized parts while
    /// parsing body structures.
    /// </summary>
    internal static StringValue OpenParenthesis = StringValue.FromText("(");
    internal static StringValue CloseParenthesis = StringValue.FromText(")");
  }
}
