using System;
using System.ComponentModel;
using nsoftware.core;
using nsoftware.core.Interop;
using System.Runtime.CompilerServices;

namespace nsoftware.IPWorks {
    /// <summary>
    /// This type carries no data; a handler learns only that the event fired.
    /// </summary>
    public class ImapEndTransferEventArgs : EventArgs {
  
    }
#if DUPLICATE_EVENT_ARGS // these classes are built from their own Imap*EventArgs.cs files
    /// <summary>
    /// The fields are internal, so only the component fills them before firing. Handlers get
    /// read-only properties, and because one args object goes to every handler in the chain, no
    /// handler can change what later handlers see.
    /// </summary>
    public class ImapErrorEventArgs{
        public int ErrorCode {
            get {
                int retVal = _ErrorCode;
                return retVal;
            }   
        }
        internal int _ErrorCode;

        public string Description {
            get {
                string retVal = _Description;
                return retVal;
            }   
        }
        internal string _Description;

    }

    /// <summary>
    /// The separator is reported with each mailbox, so hierarchical names should be split using the
    /// separator that came with that entry rather than a fixed character.
    /// </summary>
    public class ImapMailboxListEventArgs{
        public string Mailbox {
            get {
                string retVal = _Mailbox;
                return retVal;
            }   
        }
        internal string _Mailbox;

        public string Separator {
            get {
                string retVal = _Separator;
                return retVal;
            }   
        }
        internal string _Separator;

        public string Flags {
            get {
                string retVal = _Flags;
                return retVal;
            }   
        }
        internal string _Flags;

    }

    /// <summary>
    /// Size is an int, so it cannot represent a message larger than int.MaxValue (2,147,483,647
    /// bytes).
    /// </summary>
    public class ImapMessageInfoEventArgs{
        public string MessageId {
            get {
                string retVal = _MessageId;
                return retVal;
            }   
        }
        internal string _MessageId;

        public string Subject {
            get {
                string retVal = _Subject;
                return retVal;
            }   
        }
        internal string _Subject;

        public string MessageDate {
            get {
                string retVal = _MessageDate;
                return retVal;
            }   
        }
        internal string _MessageDate;

        public string From {
            get {
                string retVal = _From;
                return retVal;
            }   
        }
        internal string _From;

        public string Flags {
            get {
                string retVal = _Flags;
                return retVal;
            }   
        }
        internal string _Flags;

        public int Size {
            get {
                int retVal = _Size;
                return retVal;
            }   
        }
        internal int _Size;

    }

    /// <summary>
    /// Size is an int, with the same int.MaxValue ceiling as in ImapMessageInfoEventArgs.
    /// </summary>
    public class ImapMessagePartEventArgs{
        public string PartId {
            get {
                string retVal = _PartId;
                return retVal;
            }   
        }
        internal string _PartId;

        public int Size {
            get {
                int retVal = _Size;
                return retVal;
            }   
        }
        internal int _Size;

        public string ContentType {
            get {
                string retVal = _ContentType;
                return retVal;
            }   
        }
        internal string _ContentType;

        public string Filename {
            get {
                string retVal = _Filename;
                return retVal;
            }   
        }
        internal string _Filename;

        public string ContentEncoding {
            get {
                string retVal = _ContentEncoding;
                return retVal;
            }   
        }
        internal string _ContentEncoding;

        public string Parameters {
            get {
                string retVal = _Parameters;
                return retVal;
            }   
        }
        internal string _Parameters;

        public string MultipartMode {
            get {
                string retVal = _MultipartMode;
                return retVal;
            }   
        }
        internal string _MultipartMode;

    }

    /// <summary>
    /// Direction is passed through exactly as the client supplies it, as a raw int.
    /// </summary>
    public class ImapPITrailEventArgs{
        public int Direction {
            get {
                int retVal = _Direction;
                return retVal;
            }   
        }
        internal int _Direction;

        public string Message {
            get {
                string retVal = _Message;
                return retVal;
            }   
        }
        internal string _Message;

    }
#endif
    /// <summary>
    /// This type carries no data; a handler learns only that the event fired.
    /// </summary>
    public class ImapStartTransferEventArgs : EventArgs {
  
    }
#if DUPLICATE_EVENT_ARGS
    /// <summary>
    /// BytesTransferred is an int, so a count past 2,147,483,647 bytes cannot be reported.
    /// </summary>
    public class ImapTransferEventArgs{
        public int BytesTransferred {
            get {
                int retVal = _BytesTransferred;
                return retVal;
            }   
        }
        internal int _BytesTransferred;

        public string Text {
            get {
                string retVal = _Text;
                return retVal;
            }   
        }
        internal string _Text;

    }
#endif
  
  /// <summary>
  ///   The Imap component is used to upload and download email messages with an IMAP server.
  /// </summary>
  /// <remarks>
  ///   <para>The <see cref="MailServer"/> property must be set to the hostname or IP address of the IMAP server.
  ///   Specify an alternative server port (if applicable) in the <see cref="MailPort"/> property.</para>
  ///   <para>To authenticate against the server, set the <see cref="User"/> and <see cref="Password"/> properties.</para>
  ///   <para>Use <see cref="FetchMessageText"/> to download the main body of the current message and store it in the <see cref="MessageText"/> property.</para>
  ///   <para>Use <see cref="FetchMessagePart"/> to download the part whose ID is set in the <see cref="PartId"/> property.</para>
  ///   <para>Use <see cref="FetchMessageHeaders"/> to download only message headers. The headers will be available in the <see cref="MessageHeaders"/> property.</para>
  ///   <para>Messages can be located on the server by using the <see cref="SearchMailbox"/> method.</para>
  /// </remarks>
    public sealed partial class Imap : Component, IImapEvents {
        /// <summary>
        /// All protocol state lives in obj, and every property and method forwards to it. The only
        /// state held here is the three recipient indexers and the handler chains, so nothing else
        /// can drift out of step with the client.
        /// </summary>
        internal ImapClient obj;
        private OnEndTransferHandler onEndTransfer;
        private OnErrorHandler onError;
        private OnMailboxListHandler onMailboxList;
        private OnMessageInfoHandler onMessageInfo;
        private OnMessagePartHandler onMessagePart;
        private OnPITrailHandler onPITrail;
        private OnStartTransferHandler onStartTransfer;
        private OnTransferHandler onTransfer;
        private MessageBCcIndexer _MessageBCc;
        private MessageCcIndexer _MessageCc;
        private MessageToIndexer _MessageTo;

        private static readonly object licenseManagerLock = new object();

        /// <summary>
        /// The cast selects the constructor that takes a string for the null argument.
        /// </summary>
        public Imap() : this((string)null) {
        }

        public Imap(string runtimeLicense) {
          obj = new ImapClient(this, new object());
          _MessageBCc = new MessageBCcIndexer(obj);
          _MessageCc = new MessageCcIndexer(obj);
          _MessageTo = new MessageToIndexer(obj);
          lock (licenseManagerLock) {
            nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
          }
        }

        /// <summary>
        /// The client is released before the base component's disposal runs.
        /// </summary>
        protected override void Dispose(bool disposing) {
            obj.Dispose();
            base.Dispose(disposing);
        }

        public string About {
            get {
                return "";
            }
            set {
            }
        }

        public event OnEndTransferHandler OnEndTransfer {
            // The Synchronized attribute on an instance accessor locks the component itself.
            // Concurrent subscribe and unsubscribe calls therefore cannot lose an update to the
            // delegate chain. Firing an event does not take this lock.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add {
                onEndTransfer += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove {
                onEndTransfer -= value;
            }
        }

        public event OnErrorHandler OnError {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add {
                onError += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove {
                onError -= value;
            }
        }

        public event OnMailboxListHandler OnMailboxList {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add {
                onMailboxList += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove {
                onMailboxList -= value;
            }
        }

        public event OnMessageInfoHandler OnMessageInfo {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add {
                onMessageInfo += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove {
                onMessageInfo -= value;
            }
        }

        public event OnMessagePartHandler OnMessagePart {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add {
                onMessagePart += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove {
                onMessagePart -= value;
            }
        }

        public event OnPITrailHandler OnPITrail {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add {
                onPITrail += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove {
                onPITrail -= value;
            }
        }

        public event OnStartTransferHandler OnStartTransfer {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add {
                onStartTransfer += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove {
                onStartTransfer -= value;
            }
        }

        public event OnTransferHandler OnTransfer {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add {
                onTransfer += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove {
                onTransfer -= value;
            }
        }

        /// <summary>
        /// The client calls each Fire method through IImapEvents. The args object is built only
        /// when a handler is attached, so an event nobody listens to costs just a null check.
        /// </summary>
        void IImapEvents.FireEndTransfer() {
            if (onEndTransfer != null) {
                ImapEndTransferEventArgs e = new ImapEndTransferEventArgs();
                onEndTransfer(this, e);
            }
        }

        /// <summary>
        /// StringValue arguments are converted once, here, before the handlers run, so handlers
        /// only ever see native strings.
        /// </summary>
        void IImapEvents.FireError(int errorCode, StringValue description) {
            if (onError != null) {
                ImapErrorEventArgs e = new ImapErrorEventArgs();
                e._ErrorCode = errorCode;
                e._Description = StringValue.ToNativeString(description);
                onError(this, e);
            }
        }

        void IImapEvents.FireMailboxList(StringValue mailbox, StringValue separator, StringValue flags) {
            if (onMailboxList != null) {
                ImapMailboxListEventArgs e = new ImapMailboxListEventArgs();
                e._Mailbox = StringValue.ToNativeString(mailbox);
                e._Separator = StringValue.ToNativeString(separator);
                e._Flags = StringValue.ToNativeString(flags);
                onMailboxList(this, e);
            }
        }

        void IImapEvents.FireMessageInfo(StringValue messageId, StringValue subject, StringValue messageDate, StringValue from, StringValue flags, int size) {
            if (onMessageInfo != null) {
                ImapMessageInfoEventArgs e = new ImapMessageInfoEventArgs();
                e._MessageId = StringValue.ToNativeString(messageId);
                e._Subject = StringValue.ToNativeString(subject);
                e._MessageDate = StringValue.ToNativeString(messageDate);
                e._From = StringValue.ToNativeString(from);
                e._Flags = StringValue.ToNativeString(flags);
                e._Size = size;
                onMessageInfo(this, e);
            }
        }

        void IImapEvents.FireMessagePart(StringValue partId, int size, StringValue contentType, StringValue filename, StringValue contentEncoding, StringValue parameters, StringValue multipartMode) {
            if (onMessagePart != null) {
                ImapMessagePartEventArgs e = new ImapMessagePartEventArgs();
                e._PartId = StringValue.ToNativeString(partId);
                e._Size = size;
                e._ContentType = StringValue.ToNativeString(contentType);
                e._Filename = StringValue.ToNativeString(filename);
                e._ContentEncoding = StringValue.ToNativeString(contentEncoding);
                e._Parameters = StringValue.ToNativeString(parameters);
                e._MultipartMode = StringValue.ToNativeString(multipartMode);
                onMessagePart(this, e);
            }
        }

        void IImapEvents.FirePITrail(int direction, StringValue message) {
            if (onPITrail != null) {
                ImapPITrailEventArgs e = new ImapPITrailEventArgs();
                e._Direction = direction;
                e._Message = StringValue.ToNativeString(message);
                onPITrail(this, e);
            }
        }

        void IImapEvents.FireStartTransfer() {
            if (onStartTransfer != null) {
                ImapStartTransferEventArgs e = new ImapStartTransferEventArgs();
                onStartTransfer(this, e);
            }
        }

        void IImapEvents.FireTransfer(int bytesTransferred, StringValue text) {
            if (onTransfer != null) {
                ImapTransferEventArgs e = new ImapTransferEventArgs();
                e._BytesTransferred = bytesTransferred;
                e._Text = StringValue.ToNativeString(text);
                onTransfer(this, e);
            }
        }

        public int CharsetMode {
            get {
                return obj.GetCharsetMode();
            }
            set {
                obj.SetCharsetMode(value);
            }
        }

        /// <summary>
        /// The enum travels to and from the client as its int value, so ImapActions member numbers
        /// must stay in step with what the client expects. The getter casts back without a range
        /// check, so an int with no named member comes back as an unnamed ImapActions value.
        /// </summary>
        [DefaultValue(0)]
        public ImapActions Action {
            get {
                return (ImapActions)obj.GetCurrentAction();
            }
            set {
                // Setters and methods translate CoreException into IPWorksException, so callers of
                // these members handle one exception type.
                try {
                    obj.DoAction((int)value);
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        [DefaultValue("")]
        public string Command {
            get {
                return "";
            }
            set {
                try {
                    obj.SetCommand(StringValue.FromText(value));
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        /// <summary>
        /// This is read live from the client on every access. There is no setter; connecting goes
        /// through Connect.
        /// </summary>
        [DefaultValue(false)]
        public bool Connected {
            get {
                return obj.IsConnected();
            }
        }

        [DefaultValue(0)]
        public int EndByte {
            get {
                return obj.GetRangeEnd();
            }
            set {
                try {
                    obj.SetRangeEnd(value);
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        /// <summary>
        /// This property and FirewallData read and write the same stored bytes. The string form
        /// passes through TextCodec in both directions, so use this byte form when the exact bytes
        /// matter.
        /// </summary>
        public byte[] FirewallDataB {
            get {
                return obj.GetFirewallData();
            }
            set {
                try {
                    ((SocksClient)obj).SetFirewallData(value);
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        public string FirewallData {
            get {
                return TextCodec.DecodeText(obj.GetFirewallData());
            }
            set {
                try {
                    ((SocksClient)obj).SetFirewallData(TextCodec.EncodeText(value));
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        /// <summary>
        /// This writes length bytes starting at offset, which lets a caller pass a slice of a
        /// larger buffer without copying it first.
        /// </summary>
        public void SetFirewallData(byte[] value, int offset, int length) {
            try {
                obj.SetFirewallDataRange(value, offset, length);
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        /// <summary>
        /// DefaultValue only tells the designer which value counts as unchanged, so that value is
        /// left out of generated code. It does not set anything at runtime, so each attribute must
        /// match the client's starting value.
        /// </summary>
        [DefaultValue("")]
        public string FirewallHost {
            get {
                return StringValue.ToNativeString(obj.GetFirewallHost());
            }
            set {
                try {
                    obj.SetFirewallHost(StringValue.FromText(value));
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        [DefaultValue("")]
        public string FirewallPassword {
            get {
                return StringValue.ToNativeString(obj.GetFirewallPassword());
            }
            set {
                try {
                    obj.SetFirewallPassword(StringValue.FromText(value));
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        [DefaultValue(0)]
        public int FirewallPort {
            get {
                return obj.GetFirewallPort();
            }
            set {
                try {
                    obj.SetFirewallPort(value);
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        /// <summary>
        /// The same int round trip as Action applies: ImapFirewallTypes numbers must match the
        /// client's proxy type codes.
        /// </summary>
        [DefaultValue(0)]
        public ImapFirewallTypes FirewallType {
            get {
                return (ImapFirewallTypes)obj.GetFirewallType();
            }
            set {
                try {
                    obj.SetFirewallType((int)value);
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        [DefaultValue("")]
        public string FirewallUser {
            get {
                return StringValue.ToNativeString(obj.GetFirewallUser());
            }
            set {
                try {
                    obj.SetFirewallUser(StringValue.FromText(value));
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        /// <summary>
        /// This is read-only and reflects whatever the client last stored as received data.
        /// </summary>
        [DefaultValue("")]
        public string LastReply {
            get {
                return StringValue.ToNativeString(obj.GetReceivedData());
            }
        }

        [DefaultValue("")]
        public string LocalFile {
            get {
                return StringValue.ToNativeString(obj.GetFilePath());
            }
            set {
                try {
                    obj.SetFilePath(StringValue.FromText(value));
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        [DefaultValue("")]
        public string LocalHost {
            get {
                return StringValue.ToNativeString(obj.GetLocalHost());
            }
            set {
                try {
                    obj.SetLocalHost(StringValue.FromText(value));
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        /// <summary>
        /// "Inbox" is the value the designer treats as unchanged, and it must match the mailbox the
        /// client starts with.
        /// </summary>
        [DefaultValue("Inbox")]
        public string Mailbox {
            get {
                return StringValue.ToNativeString(obj.GetMailbox());
            }
            set {
                try {
                    obj.SetMailbox(StringValue.FromText(value));
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        [DefaultValue("")]
        public string MailboxFlags {
            get {
                return StringValue.ToNativeString(obj.GetMailboxFlags());
            }
        }

        /// <summary>
        /// 143 is the standard IMAP port. The designer omits it from generated code as the default.
        /// </summary>
        [DefaultValue(143)]
        public int MailPort {
            get {
                return obj.GetMailPort();
            }
            set {
                try {
                    obj.SetMailPort(value);
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        [DefaultValue("")]
        public string MailServer {
            get {
                return StringValue.ToNativeString(obj.GetMailServer());
            }
            set {
                try {
                    obj.SetMailServer(StringValue.FromText(value));
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        /// <summary>
        /// The indexer reference is held on this component rather than in obj. Assigning replaces
        /// the object that callers read recipients through.
        /// </summary>
        public MessageBCcIndexer MessageBCc {
            get {
                return _MessageBCc;
            }
            set {
                _MessageBCc = value;
            }
        }

        /// <summary>
        /// This is held here like MessageBCc; assigning replaces the indexer object.
        /// </summary>
        public MessageCcIndexer MessageCc {
            get {
                return _MessageCc;
            }
            set {
                _MessageCc = value;
            }
        }

        [DefaultValue("")]
        public string MessageContentEncoding {
            get {
                return StringValue.ToNativeString(obj.GetMessageContentEncoding());
            }
        }

        [DefaultValue("")]
        public string MessageContentType {
            get {
                return StringValue.ToNativeString(obj.GetMessageContentType());
            }
        }

        [DefaultValue(0)]
        public int MessageCount {
            get {
                return obj.GetMessageCount();
            }
        }

        [DefaultValue("")]
        public string MessageDate {
            get {
                return StringValue.ToNativeString(obj.GetMessageDate());
            }
        }

        [DefaultValue("")]
        public string MessageDeliveryTime {
            get {
                return StringValue.ToNativeString(obj.GetMessageInternalDate());
            }
        }

        [DefaultValue("")]
        public string MessageFlags {
            get {
                return StringValue.ToNativeString(obj.GetMessageFlags());
            }
            set {
                try {
                    obj.SetMessageFlags(StringValue.FromText(value));
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        [DefaultValue("")]
        public string MessageFrom {
            get {
                return StringValue.ToNativeString(obj.GetMessageFrom());
            }
        }

        [DefaultValue("")]
        public string MessageHeaders {
            get {
                return StringValue.ToNativeString(obj.GetMessageHeaders());
            }
            set {
                try {
                    obj.SetMessageHeaders(StringValue.FromText(value));
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        [DefaultValue("")]
        public string MessageId {
            get {
                return StringValue.ToNativeString(obj.GetMessageId());
            }
        }

        [DefaultValue("")]
        public string MessageInReplyTo {
            get {
                return StringValue.ToNativeString(obj.GetMessageInReplyTo());
            }
        }

        [DefaultValue("")]
        public string MessageNetId {
            get {
                return StringValue.ToNativeString(obj.GetMessageNetId());
            }
        }

        [DefaultValue("")]
        public string MessageReplyTo {
            get {
                return StringValue.ToNativeString(obj.GetMessageReplyTo());
            }
        }

        [DefaultValue("")]
        public string MessageSender {
            get {
                return StringValue.ToNativeString(obj.GetMessageSender());
            }
        }

        /// <summary>
        /// The set is passed through as text. An IMAP sequence set such as "1:4,7" covers messages
        /// 1, 2, 3, 4 and 7.
        /// </summary>
        [DefaultValue("")]
        public string MessageSet {
            get {
                return StringValue.ToNativeString(obj.GetMessageSet());
            }
            set {
                try {
                    obj.SetMessageSet(StringValue.FromText(value));
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        [DefaultValue(0)]
        public int MessageSize {
            get {
                return obj.GetMessageSize();
            }
        }

        [DefaultValue("")]
        public string MessageSubject {
            get {
                return StringValue.ToNativeString(obj.GetMessageSubject());
            }
        }

        [DefaultValue("")]
        public string MessageText {
            get {
                return StringValue.ToNativeString(obj.GetMessageText());
            }
            set {
                try {
                    obj.SetMessageText(StringValue.FromText(value));
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        /// <summary>
        /// This is held here like MessageBCc; assigning replaces the indexer object.
        /// </summary>
        public MessageToIndexer MessageTo {
            get {
                return _MessageTo;
            }
            set {
                _MessageTo = value;
            }
        }

        [DefaultValue("")]
        public string NewMailbox {
            get {
                return StringValue.ToNativeString(obj.GetNewName());
            }
            set {
                try {
                    obj.SetNewName(StringValue.FromText(value));
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        [DefaultValue("")]
        public string PartId {
            get {
                return StringValue.ToNativeString(obj.GetPartId());
            }
            set {
                try {
                    obj.SetPartId(StringValue.FromText(value));
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        [DefaultValue("")]
        public string Password {
            get {
                return StringValue.ToNativeString(obj.GetLoginPassword());
            }
            set {
                try {
                    obj.SetLoginPassword(StringValue.FromText(value));
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        [DefaultValue(false)]
        public bool PeekMode {
            get {
                return obj.GetPeekMode();
            }
            set {
                try {
                    obj.SetPeekMode(value);
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        [DefaultValue(0)]
        public int RecentMessageCount {
            get {
                return obj.GetRecentMessageCount();
            }
        }

        [DefaultValue("")]
        public string SearchCriteria {
            get {
                return StringValue.ToNativeString(obj.GetSearchCriteria());
            }
            set {
                try {
                    obj.SetSearchCriteria(StringValue.FromText(value));
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        [DefaultValue((string)null)]
        public object SocketHandle {
            get {
                return obj.GetSocketHandle();
            }
        }

        [DefaultValue(0)]
        public int StartByte {
            get {
                return obj.GetRangeStart();
            }
            set {
                try {
                    obj.SetRangeStart(value);
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        [DefaultValue(0)]
        public int Timeout {
            get {
                return obj.GetTimeout();
            }
            set {
                try {
                    obj.SetTimeout(value);
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        [DefaultValue(false)]
        public bool UIDMode {
            get {
                return obj.IsUidMode();
            }
            set {
                try {
                    obj.SetUidMode(value);
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        [DefaultValue("")]
        public string User {
            get {
                return StringValue.ToNativeString(obj.GetUser());
            }
            set {
                try {
                    obj.SetUser(StringValue.FromText(value));
                } catch (CoreException ex) {
                    throw new IPWorksException(ex);
                }
            }
        }

        /// <summary>
        /// The flags text goes to the client as given, with no parsing or validation at this level.
        /// </summary>
        public void AddMessageFlags(string flags) {
            try {
                obj.AddMessageFlags(StringValue.FromText(flags));
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void AppendToMailbox() {
            try {
                obj.AppendToMailbox();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void CheckMailbox() {
            try {
                obj.CheckMailbox();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void CloseMailbox() {
            try {
                obj.CloseMailbox();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void Connect() {
            try {
                obj.Connect();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void CopyToMailbox() {
            try {
                obj.CopyToMailbox();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void CreateMailbox() {
            try {
                obj.CreateMailbox();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void DeleteMailbox() {
            try {
                obj.DeleteMailbox();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void Disconnect() {
            try {
                obj.Disconnect();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void DoEvents() {
            try {
                obj.DoEvents();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void ExamineMailbox() {
            try {
                obj.ExamineMailbox();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void ExpungeMailbox() {
            try {
                obj.ExpungeMailbox();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void FetchMessageHeaders() {
            try {
                obj.RetrieveMessageHeaders();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void FetchMessageInfo() {
            try {
                obj.RetrieveMessageInfo();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void FetchMessagePart() {
            try {
                obj.RetrieveMessagePart();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void FetchMessageText() {
            try {
                obj.RetrieveMessageText();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void Interrupt() {
            try {
                obj.Interrupt();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void ListMailboxes() {
            try {
                obj.ListMailboxes();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void ListSubscribedMailboxes() {
            try {
                obj.ListSubscribedMailboxes();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void Noop() {
            try {
                obj.Noop();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void RenameMailbox() {
            try {
                obj.RenameMailbox();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void ResetMessageFlags() {
            try {
                obj.StoreMessageFlags();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void SearchMailbox() {
            try {
                obj.SearchMailbox();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void SelectMailbox() {
            try {
                obj.SelectMailbox();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void SubscribeMailbox() {
            try {
                obj.SubscribeMailbox();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void UnsetMessageFlags() {
            try {
                obj.RemoveMessageFlags();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        public void UnsubscribeMailbox() {
            try {
                obj.UnsubscribeMailbox();
            } catch (CoreException ex) {
                throw new IPWorksException(ex);
            }
        }

        /// <summary>
        /// The indexer is read-only and forwards the index to the client unchecked. Any
        /// CoreException comes back out as IPWorksException, the same as with the component's own
        /// members.
        /// </summary>
        public class MessageBCcIndexer {
            private ImapClient obj;
            internal MessageBCcIndexer(ImapClient obj) { this.obj = obj; }

            public string this[int index] {
                get {
                    try {
                        return StringValue.ToNativeString(obj.GetMessageBcc(index));
                    } catch (CoreException ex) {
                        throw new IPWorksException(ex);
                    }
                }
            }
        }

        public class MessageCcIndexer {
            private ImapClient obj;
            internal MessageCcIndexer(ImapClient obj) { this.obj = obj; }

            public string this[int index] {
                get {
                    try {
                        return StringValue.ToNativeString(obj.GetMessageCc(index));
                    } catch (CoreException ex) {
                        throw new IPWorksException(ex);
                    }
                }
            }
        }

        public class MessageToIndexer {
            private ImapClient obj;
            internal MessageToIndexer(ImapClient obj) { this.obj = obj; }

            public string this[int index] {
                get {
                    try {
                        return StringValue.ToNativeString(obj.GetMessageTo(index));
                    } catch (CoreException ex) {
                        throw new IPWorksException(ex);
                    }
                }
            }
        }

        /// <summary>
        /// The delegates are nested in Imap, so outside code names them as Imap.OnErrorHandler and
        /// so on.
        /// </summary>
        public delegate void OnEndTransferHandler(object sender, ImapEndTransferEventArgs e);
        public delegate void OnErrorHandler(object sender, ImapErrorEventArgs e);
        public delegate void OnMailboxListHandler(object sender, ImapMailboxListEventArgs e);
        public delegate void OnMessageInfoHandler(object sender, ImapMessageInfoEventArgs e);
        public delegate void OnMessagePartHandler(object sender, ImapMessagePartEventArgs e);
        public delegate void OnPITrailHandler(object sender, ImapPITrailEventArgs e);
        public delegate void OnStartTransferHandler(object sender, ImapStartTransferEventArgs e);
        public delegate void OnTransferHandler(object sender, ImapTransferEventArgs e);
    }

    /// <summary>
    /// Unlike the Imap argument classes above, these derive from EventArgs, so they fit handlers
    /// written against the standard event pattern.
    /// </summary>
    public class IpinfoErrorEventArgs : EventArgs {
        public int ErrorCode {
            get {
                return _ErrorCode;
            }   
        }
        internal int _ErrorCode;

        public string Description {
            get {
                return _Description;
            }   
        }
        internal string _Description;

    }

    public class IpinfoRequestCompleteEventArgs : EventArgs {
        public int RequestId {
            get {
                return _RequestId;
            }   
        }
        internal int _RequestId;

        public int StatusCode {
            get {
                return _StatusCode;
            }   
        }
        internal int _StatusCode;

        public string Description {
            get {
                return _Description;
            }   
        }
        internal string _Description;

    }
}
