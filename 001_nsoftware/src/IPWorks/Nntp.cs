using System.Runtime.CompilerServices;

namespace nsoftware.IPWorks {
/// <summary>
/// Arguments for one group reported by a list action. The internal fields are filled by the
/// component's dispatch before the handler runs, and handlers get read-only access through the
/// getters.
/// </summary>
public class NntpGroupListEventArgs : System.EventArgs {
  public string Group {
    get {
      return _Group;
    }
  }

  public int FirstArticle {
    get {
      return _FirstArticle;
    }
  }

  public int LastArticle {
    get {
      return _LastArticle;
    }
  }

  public bool CanPost {
    get {
      return _CanPost;
    }
  }

  internal string _Group;
  internal int _FirstArticle;
  internal int _LastArticle;
  internal bool _CanPost;
}

/// <summary>
/// One instance per overview record. Every string field is converted from the core's StringValue,
/// and the number, size and line counts are copied as received.
/// </summary>
public class NntpGroupOverviewEventArgs : System.EventArgs {
  public int ArticleNumber {
    get {
      return _ArticleNumber;
    }
  }

  public string Subject {
    get {
      return _Subject;
    }
  }

  public string From {
    get {
      return _From;
    }
  }

  public string ArticleDate {
    get {
      return _ArticleDate;
    }
  }

  public string MessageId {
    get {
      return _MessageId;
    }
  }

  public string References {
    get {
      return _References;
    }
  }

  public int ArticleSize {
    get {
      return _ArticleSize;
    }
  }

  public int ArticleLines {
    get {
      return _ArticleLines;
    }
  }

  public string OtherHeaders {
    get {
      return _OtherHeaders;
    }
  }

  internal int _ArticleNumber;
  internal string _Subject;
  internal string _From;
  internal string _ArticleDate;
  internal string _MessageId;
  internal string _References;
  internal int _ArticleSize;
  internal int _ArticleLines;
  internal string _OtherHeaders;
}

/// <summary>
/// One search hit: the article number and the matching header text, converted from the core before
/// the handler sees it.
/// </summary>
public class NntpGroupSearchEventArgs : System.EventArgs {
  public int ArticleNumber {
    get {
      return _ArticleNumber;
    }
  }

  public string Header {
    get {
      return _Header;
    }
  }

  internal int _ArticleNumber;
  internal string _Header;
}

/// <summary>
/// A header is delivered as two separate strings, the field name and its value, each converted from
/// the core independently.
/// </summary>
public class NntpHeaderEventArgs : System.EventArgs {
  public string Field {
    get {
      return _Field;
    }
  }

  public string Value {
    get {
      return _Value;
    }
  }

  internal string _Field;
  internal string _Value;
}

/// <summary>
/// Direction is the raw integer the core supplies. No enum or range check is applied here.
/// </summary>
public class NntpPITrailEventArgs : System.EventArgs {
  public int Direction {
    get {
      return _Direction;
    }
  }

  public string Message {
    get {
      return _Message;
    }
  }

  internal int _Direction;
  internal string _Message;
}

/// <summary>
/// BytesTransferred and EOL are copied as received. The text is kept only as bytes and decoded on
/// demand.
/// </summary>
public class NntpTransferEventArgs : System.EventArgs {
  public int BytesTransferred {
    get {
      return _BytesTransferred;
    }
  }

  /// <summary>
  /// Returns the stored array reference itself. Changes a handler makes to its contents are visible
  /// to anything else holding that array.
  /// </summary>
  public byte[] TextB {
    get {
      return _TextB;
    }
  }
  /// <summary>
  /// TextB is decoded anew on every read. A handler that needs the text more than once should keep
  /// the string rather than read this property repeatedly.
  /// </summary>
  public string Text {
    get {
      return nsoftware.core.Interop.TextCodec.DecodeText(TextB);
    }
  }


  public bool EOL {
    get {
      return _EOL;
    }
  }

  internal int _BytesTransferred;
  internal byte[] _TextB;
  internal bool _EOL;
}

// Represents an NNTP client.
public sealed partial class Nntp : System.ComponentModel.Component, nsoftware.core.INntpEvents {

  /// <summary>
  /// Apart from obj and the handler lists below, these members keep no state of their own. Every
  /// property and method forwards to this core client, so the core holds the connection, article
  /// and header values.
  /// </summary>
  internal nsoftware.core.NntpClient obj;
  /// <summary>
  /// Each backing delegate holds the combined subscribers for one event. It is null until the first
  /// handler is added and becomes null again when the last one is removed, and the dispatch methods
  /// test for that null to skip all work.
  /// </summary>
  private OnEndTransferHandler OnEndTransferList;
  private OnErrorHandler OnErrorList;
  private OnGroupListHandler OnGroupListList;
  private OnGroupOverviewHandler OnGroupOverviewList;
  private OnGroupSearchHandler OnGroupSearchList;
  private OnHeaderHandler OnHeaderList;
  private OnPITrailHandler OnPITrailList;
  private OnStartTransferHandler OnStartTransferList;
  private OnTransferHandler OnTransferList;

  ///#region Constructors and Destructors

  public Nntp(string runtimeLicense) {
    obj = new nsoftware.core.NntpClient(this, new object());
    lock (licenseManagerLock) {
      nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
    }
  }

  public Nntp() : this((string)null){
  }


  /// <summary>
  /// The core client is released first, then Component finishes its own cleanup. obj is disposed
  /// whatever the value of disposing.
  /// </summary>
  protected override void Dispose(bool disposing) {
    obj.Dispose();
    base.Dispose(disposing);
  }

  ///#endregion

  public string About {
    // About carries no data. Reads return a constant and the setter discards whatever is assigned.
    get {
      return "";
    }
    set {}
  }
  
  // This event fires when an entire request/response stream has been processed.
  public delegate void OnEndTransferHandler(object sender, NntpEndTransferEventArgs e);
  public event OnEndTransferHandler OnEndTransfer {
    // Synchronized on an instance accessor locks this component object. Concurrent add and remove
    // calls on any of its events therefore run one at a time, and other code that locks the
    // component instance will contend with them.
    [MethodImpl(MethodImplOptions.Synchronized)]
    add {
      // Delegate combination keeps duplicates, so a handler added twice runs twice per event.
      // Removing a handler that was never added leaves the list unchanged.
      OnEndTransferList += value;
    }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove {
      OnEndTransferList -= value;
    }
  }
          
  // Information about errors during data delivery.
  public delegate void OnErrorHandler(object sender, NntpErrorEventArgs e);
  public event OnErrorHandler OnError {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add {
      OnErrorList += value;
    }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove {
      OnErrorList -= value;
    }
  }
          
  // Reports groups in response to a ListGroups action.
  public delegate void OnGroupListHandler(object sender, NntpGroupListEventArgs e);
  public event OnGroupListHandler OnGroupList {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add {
      OnGroupListList += value;
    }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove {
      OnGroupListList -= value;
    }
  }
          
  // Reports the overview for a group in response to a GroupOverview action.
  public delegate void OnGroupOverviewHandler(object sender, NntpGroupOverviewEventArgs e);
  public event OnGroupOverviewHandler OnGroupOverview {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add {
      OnGroupOverviewList += value;
    }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove {
      OnGroupOverviewList -= value;
    }
  }
          
  // Returns search results in response to a GroupSearch action.
  public delegate void OnGroupSearchHandler(object sender, NntpGroupSearchEventArgs e);
  public event OnGroupSearchHandler OnGroupSearch {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add {
      OnGroupSearchList += value;
    }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove {
      OnGroupSearchList -= value;
    }
  }
          
  // Fires for each header when a message is being read.
  public delegate void OnHeaderHandler(object sender, NntpHeaderEventArgs e);
  public event OnHeaderHandler OnHeader {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add {
      OnHeaderList += value;
    }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove {
      OnHeaderList -= value;
    }
  }
          
  // This event will fire to show real-time data flow occurring between the Nntp component and the NNTP server.
  public delegate void OnPITrailHandler(object sender, NntpPITrailEventArgs e);
  public event OnPITrailHandler OnPITrail {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add {
      OnPITrailList += value;
    }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove {
      OnPITrailList -= value;
    }
  }
          
  // This event fires when a new request/response stream is detected.
  public delegate void OnStartTransferHandler(object sender, NntpStartTransferEventArgs e);
  public event OnStartTransferHandler OnStartTransfer {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add {
      OnStartTransferList += value;
    }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove {
      OnStartTransferList -= value;
    }
  }
          
  // This event fires when text is received from the NNTP server.
  public delegate void OnTransferHandler(object sender, NntpTransferEventArgs e);
  public event OnTransferHandler OnTransfer {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add {
      OnTransferList += value;
    }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove {
      OnTransferList -= value;
    }
  }
        
  /// <summary>
  /// Core callback for the end of a transfer. The args object is built only when a handler is
  /// attached, so with no subscribers the callback does nothing.
  /// </summary>
  void nsoftware.core.INntpEvents.OnEnd() {
    if (OnEndTransferList != null) {
      NntpEndTransferEventArgs args = new NntpEndTransferEventArgs();
      // Handlers run synchronously inside the core callback. A slow handler holds up the core
      // until it returns, and an exception thrown by a handler propagates back into the core's
      // call.
      OnEndTransferList(this, args);
    }
  }
  void nsoftware.core.INntpEvents.OnError(int errorCode, nsoftware.core.Interop.StringValue description) {
    if (OnErrorList != null) {
      NntpErrorEventArgs args = new NntpErrorEventArgs();
      args._ErrorCode = errorCode;
      args._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
      OnErrorList(this, args);
    }
  }
  /// <summary>
  /// Text arguments arrive as core StringValue and are converted to .NET strings before the handler
  /// runs. Numeric and boolean values are copied straight across.
  /// </summary>
  void nsoftware.core.INntpEvents.OnGroup(nsoftware.core.Interop.StringValue group, int firstArticle, int lastArticle, bool canPost) {
    if (OnGroupListList != null) {
      NntpGroupListEventArgs args = new NntpGroupListEventArgs();
      args._Group = nsoftware.core.Interop.StringValue.ToNativeString(group);
      args._FirstArticle = firstArticle;
      args._LastArticle = lastArticle;
      args._CanPost = canPost;
      OnGroupListList(this, args);
    }
  }
  void nsoftware.core.INntpEvents.OnOverviewEntry(int articleNumber, nsoftware.core.Interop.StringValue subject, nsoftware.core.Interop.StringValue from, nsoftware.core.Interop.StringValue articleDate, nsoftware.core.Interop.StringValue messageId, nsoftware.core.Interop.StringValue references, int articleSize, int articleLines, nsoftware.core.Interop.StringValue otherHeaders) {
    if (OnGroupOverviewList != null) {
      NntpGroupOverviewEventArgs args = new NntpGroupOverviewEventArgs();
      args._ArticleNumber = articleNumber;
      args._Subject = nsoftware.core.Interop.StringValue.ToNativeString(subject);
      args._From = nsoftware.core.Interop.StringValue.ToNativeString(from);
      args._ArticleDate = nsoftware.core.Interop.StringValue.ToNativeString(articleDate);
      args._MessageId = nsoftware.core.Interop.StringValue.ToNativeString(messageId);
      args._References = nsoftware.core.Interop.StringValue.ToNativeString(references);
      args._ArticleSize = articleSize;
      args._ArticleLines = articleLines;
      args._OtherHeaders = nsoftware.core.Interop.StringValue.ToNativeString(otherHeaders);
      OnGroupOverviewList(this, args);
    }
  }
  void nsoftware.core.INntpEvents.OnResponse(int articleNumber, nsoftware.core.Interop.StringValue header) {
    if (OnGroupSearchList != null) {
      NntpGroupSearchEventArgs args = new NntpGroupSearchEventArgs();
      args._ArticleNumber = articleNumber;
      args._Header = nsoftware.core.Interop.StringValue.ToNativeString(header);
      OnGroupSearchList(this, args);
    }
  }
  void nsoftware.core.INntpEvents.OnHeader(nsoftware.core.Interop.StringValue field, nsoftware.core.Interop.StringValue value) {
    if (OnHeaderList != null) {
      NntpHeaderEventArgs args = new NntpHeaderEventArgs();
      args._Field = nsoftware.core.Interop.StringValue.ToNativeString(field);
      args._Value = nsoftware.core.Interop.StringValue.ToNativeString(value);
      OnHeaderList(this, args);
    }
  }
  void nsoftware.core.INntpEvents.OnStatus(int direction, nsoftware.core.Interop.StringValue message) {
    if (OnPITrailList != null) {
      NntpPITrailEventArgs args = new NntpPITrailEventArgs();
      args._Direction = direction;
      args._Message = nsoftware.core.Interop.StringValue.ToNativeString(message);
      OnPITrailList(this, args);
    }
  }
  void nsoftware.core.INntpEvents.OnBegin() {
    if (OnStartTransferList != null) {
      NntpStartTransferEventArgs args = new NntpStartTransferEventArgs();
      OnStartTransferList(this, args);
    }
  }
  /// <summary>
  /// The byte array from the core is stored as is, with no copy made here. Handlers therefore
  /// receive the same buffer the core passed in.
  /// </summary>
  void nsoftware.core.INntpEvents.OnArticleData(int bytesTransferred, byte[] text, bool EOL) {
    if (OnTransferList != null) {
      NntpTransferEventArgs args = new NntpTransferEventArgs();
      args._BytesTransferred = bytesTransferred;
      args._TextB = text;
      args._EOL = EOL;
      OnTransferList(this, args);
    }
  }
  ///#region Properties

  // This property can be used to control how character set translations are performed.
  public int CharsetMode {
    get {
      return obj.GetCharsetMode();
    }
    set {
      obj.SetCharsetMode(value);
    }
  }
  
  // Specifies which action should be performed when Process is called.
  [System.ComponentModel.DefaultValueAttribute(NntpActions.nntpIdle)] 
  public NntpActions Action {
    get {
      // The core's integer is cast straight to NntpActions. A code with no matching enum member
      // comes back as an unnamed enum value rather than raising an error.
      return (NntpActions)obj.GetCurrentOperation();
    }
    // The value is handed to the core's Perform call as its integer code. Any CoreException raised
    // there is rethrown as IPWorksException.
    set {
      try {
        obj.Perform((int) value);
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This property contains total article numbers for a given group.
  [System.ComponentModel.DefaultValueAttribute(0)] 
  public int ArticleCount {
    get {
      return obj.GetArticleCount();
    }
  }
  
  // This property contains the article headers during a FetchArticleHeaders request.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string ArticleHeaders {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetArticleHeaders());
    }
  }
  
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string ArticleText {
    get {
      // Each read calls the core's GetArticleText, so the value reflects the core at that moment
      // rather than a copy kept by this class.
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetArticleText());
    }
    set {
      try {
        obj.SetArticleText(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // Attaches a local file to an outgoing article.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string AttachedFile {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetSecondaryFilePath());
    }
    set {
      try {
        obj.SetSecondaryFilePath(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This property contains the date/time argument for a ListNewGroups action, in the format of "YYYYMMDD HHMMSS".
  [System.ComponentModel.DefaultValueAttribute("000101 000000")] 
  public string CheckDate {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetNewGroupsSince());
    }
    set {
      try {
        obj.SetNewGroupsSince(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // Sends the given command to the server via a Process call.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string Command {
    get {
      return "";
    }
    // Setting sends the text through the core immediately. The getter returns a fixed empty
    // string, so reading back cannot confirm what was sent.
    set {
      try {
        obj.SendCommand(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This read-only property shows if the component is connected to the NNTP server.
  [System.ComponentModel.DefaultValueAttribute(false)] 
  public bool Connected {
    get {
      return obj.IsConnected();
    }
  }
  
  // This property contains an article number or message id.  When set to a msg id the article must be enclosed in brackets, e.g &lt;1.1.19992106@&gt;.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string CurrentArticle {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetArticleId());
    }
    // The text goes to the core as given. A message id has to carry its angle brackets already,
    // since nothing here adds them.
    set {
      try {
        obj.SetArticleId(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This property contains the current group of articles.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string CurrentGroup {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetGroupName());
    }
    set {
      try {
        obj.SetGroupName(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // A byte array of firewall data.
  public byte[] FirewallDataB {
    // FirewallDataB, FirewallData and SetFirewallData all read or write the same core buffer. The
    // string form is this buffer passed through TextCodec.
    get {
      return obj.GetFirewallData();
    }
    set {
      try {
        obj.SetFirewallData(value);
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  public string FirewallData {
    get {
      // Decoding happens on every read, so each access produces a new string from the current
      // bytes.
      return nsoftware.core.Interop.TextCodec.DecodeText(obj.GetFirewallData());
    }
    set {
      try {
        // The text is encoded to bytes before it is stored, so the core keeps only the byte form.
        obj.SetFirewallData(nsoftware.core.Interop.TextCodec.EncodeText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  /// <summary>
  /// Offset and length are passed to the core unchanged, with no bounds check in this method. For a
  /// 10-byte array, offset 2 and length 4 name bytes 2 through 5.
  /// </summary>
  public void SetFirewallData(byte[] value, int offset, int length) {
    try {
      obj.SetFirewallDataRange(value, offset, length);
    }catch(nsoftware.core.CoreException ex){
      throw new IPWorksException(ex);
    }
  }
  
  // The name or IP address of a firewall.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string FirewallHost {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallHost());
    }
    set {
      try {
        obj.SetFirewallHost(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // A password if authentication is to be used when connecting through the firewall.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string FirewallPassword {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallPassword());
    }
    set {
      try {
        obj.SetFirewallPassword(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // The TCP port for the FirewallHost.
  [System.ComponentModel.DefaultValueAttribute(0)] 
  public int FirewallPort {
    get {
      return obj.GetFirewallPort();
    }
    set {
      try {
        obj.SetFirewallPort(value);
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // Determines the type of firewall to connect through.
  [System.ComponentModel.DefaultValueAttribute(NntpFirewallTypes.fwNone)] 
  public NntpFirewallTypes FirewallType {
    get {
      // As with Action, the raw core integer is cast without validation.
      return (NntpFirewallTypes) obj.GetFirewallType();
    }
    set {
      try {
        // The enum is passed as its underlying integer, and nothing here checks that it names a
        // defined member. Any integer cast to NntpFirewallTypes reaches the core as is.
        obj.SetFirewallType((int) value);
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // A user name if authentication is to be used when connecting through a firewall.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string FirewallUser {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallUser());
    }
    set {
      try {
        obj.SetFirewallUser(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // The first article in the current group.
  [System.ComponentModel.DefaultValueAttribute(0)] 
  public int FirstArticle {
    get {
      return obj.GetFirstArticle();
    }
  }
  
  // This property contains the name and email address of the article's author.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string From {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFromAddress());
    }
    set {
      try {
        obj.SetFromAddress(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // The last article in the current group.
  [System.ComponentModel.DefaultValueAttribute(0)] 
  public int LastArticle {
    get {
      return obj.GetLastArticle();
    }
  }
  
  // This property contains the last message sent by the NNTP server.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string LastReply {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetReceivedData());
    }
  }
  
  // This property may be provided to specify the local host. In some cases this can be useful to indicate which local interface to use.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string LocalHost {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetLocalHost());
    }
    set {
      try {
        obj.SetLocalHost(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // The maximum header line length to be processed.
  [System.ComponentModel.DefaultValueAttribute(80)] 
  public int MaxHeaderLength {
    get {
      return obj.GetLineLength();
    }
    set {
      try {
        obj.SetLineLength(value);
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This property controls the maximum length of a message retrieved with a FetchArticle action. If the message is longer, only the first MaxLines of the message will be retrieved.
  [System.ComponentModel.DefaultValueAttribute(0)] 
  public int MaxLines {
    get {
      return obj.GetMaxLines();
    }
    set {
      try {
        obj.SetMaxLines(value);
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This property contains a comma-delimited list of newsgroups to which the article is to be posted.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string Newsgroups {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetNewsgroups());
    }
    set {
      try {
        obj.SetNewsgroups(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This property contains the news server port number. By default this property is set to 119. It should not be necessary to change this information unless the news server has been configured to use a different port number than is customary.
  [System.ComponentModel.DefaultValueAttribute(119)] 
  public int NewsPort {
    get {
      return obj.GetNewsPort();
    }
    set {
      try {
        obj.SetPort(value);
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This property contains the network news server name (NNTP hostname) for posting messages.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string NewsServer {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetNewsServer());
    }
    set {
      try {
        obj.SetNewsServer(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This property contains the name of the sender's organization and is optional.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string Organization {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetOrganization());
    }
    set {
      try {
        obj.SetOrganization(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This property contains all the header information needed to post the article.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string OtherHeaders {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetOtherHeaders());
    }
    set {
      try {
        obj.SetOtherHeaders(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This property contains the range in the group that should be retrieved as part of the GroupOverview action.
  [System.ComponentModel.DefaultValueAttribute("-")] 
  public string OverviewRange {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetOverviewRange());
    }
    set {
      try {
        obj.SetOverviewRange(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // Password used in case the server asks for authentication via the authinfo() protocol.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string Password {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetPassword());
    }
    set {
      try {
        obj.SetPassword(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // Contains the messages to which this article is a reply and is a series of message IDs.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string References {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetReferences());
    }
    set {
      try {
        obj.SetReferences(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This property contains the electronic mail address at which replies should be sent.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string ReplyTo {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetReplyTo());
    }
    set {
      try {
        obj.SetReplyTo(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This property contains the pattern to be searched for during GroupSearch requests.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string SearchHeader {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetXPatHeader());
    }
    set {
      try {
        obj.SetXPatHeader(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This property contains search pattern used during GroupSearch actions.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string SearchPattern {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetXPatPattern());
    }
    set {
      try {
        obj.SetXPatPattern(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This property contains the range in the group that should be searched during a GroupSearch action.
  [System.ComponentModel.DefaultValueAttribute("-")] 
  public string SearchRange {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetXPatRange());
    }
    set {
      try {
        obj.SetXPatRange(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // The socket handle being used by the component.
  [System.ComponentModel.DefaultValueAttribute(null)] 
  public object SocketHandle {
    get {
      return obj.GetSocketHandle();
    }
  }
  
  // Article subject.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string Subject {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetSubject());
    }
    set {
      try {
        obj.SetSubject(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This property controls how long the network news server should wait (in seconds) before timing out.
  [System.ComponentModel.DefaultValueAttribute(0)] 
  public int Timeout {
    get {
      return obj.GetTimeout();
    }
    set {
      try {
        obj.SetTimeout(value);
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This property contains the username to pass to the NNTP server during the authentication process (if required by the server during initialization).
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string User {
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetUser());
    }
    set {
      try {
        obj.SetUser(nsoftware.core.Interop.StringValue.FromText(value));
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  ///#endregion

  ///#region Methods

  // This method is used to connect to the NNTP server.
  public void Connect() {
    // Every method here follows one pattern: a single core call, with CoreException rethrown as
    // IPWorksException built from the original. Any other exception type propagates unchanged.
    try {
      obj.Connect();
    }catch(nsoftware.core.CoreException ex){
      throw new IPWorksException(ex);
    }
  }
  
  // This method disconnects from the NNTP server.
  public void Disconnect() {
    try {
      obj.Disconnect();
    }catch(nsoftware.core.CoreException ex){
      throw new IPWorksException(ex);
    }
  }
  
  // Processes events from the internal message queue.
  public void DoEvents() {
    // Queued events are raised through the dispatch methods above, so handlers run inside this
    // call.
    try {
      obj.DoEvents();
    }catch(nsoftware.core.CoreException ex){
      throw new IPWorksException(ex);
    }
  }
  
  // Fetches the headers and body of the article identified by the CurrentArticle property.
  public void FetchArticle() {
    try {
      obj.GetArticle();
    }catch(nsoftware.core.CoreException ex){
      throw new IPWorksException(ex);
    }
  }
  
  // Fetches the body of the article identified by the CurrentArticle property.
  public void FetchArticleBody() {
    try {
      obj.GetBody();
    }catch(nsoftware.core.CoreException ex){
      throw new IPWorksException(ex);
    }
  }
  
  // Fetches the headers of the article identified by the CurrentArticle property.
  public void FetchArticleHeaders() {
    try {
      obj.GetHead();
    }catch(nsoftware.core.CoreException ex){
      throw new IPWorksException(ex);
    }
  }
  
  // Fetches the summary information about a group of articles as specified by the OverviewRange property.
  public void GroupOverview() {
    try {
      obj.GetOverview();
    }catch(nsoftware.core.CoreException ex){
      throw new IPWorksException(ex);
    }
  }
  
  // Searches a range of the CurrentGroup as set by the OverviewRange property. To be searched, the content of an article header must match the SearchPattern property.
  public void GroupSearch() {
    try {
      obj.GetXPat();
    }catch(nsoftware.core.CoreException ex){
      throw new IPWorksException(ex);
    }
  }
  
  // Interrupts the current action.
  public void Interrupt() {
    try {
      obj.Cancel();
    }catch(nsoftware.core.CoreException ex){
      throw new IPWorksException(ex);
    }
  }
  
  // Fetches a list of all the groups available on the server.
  public void ListGroups() {
    try {
      obj.ListGroups();
    }catch(nsoftware.core.CoreException ex){
      throw new IPWorksException(ex);
    }
  }
  
  // Fetches a list of all new groups since the date specified in CheckDate.
  public void ListNewGroups() {
    try {
      obj.NewGroups();
    }catch(nsoftware.core.CoreException ex){
      throw new IPWorksException(ex);
    }
  }
  
  // Posts the data in ArticleText as an article, with associated headers, to the current group.
  public void PostArticle() {
    try {
      obj.Post();
    }catch(nsoftware.core.CoreException ex){
      throw new IPWorksException(ex);
    }
  }
  
  // Resets the current headers to the default state.
  public void ResetHeaders() {
    try {
      obj.ResetHeaders();
    }catch(nsoftware.core.CoreException ex){
      throw new IPWorksException(ex);
    }
  }

  ///#endregion

  private static readonly object licenseManagerLock = new object();

}

/// <summary>
/// Error code plus a description converted from the core's StringValue, filled in before the Ping
/// error handler runs.
/// </summary>
public class PingErrorEventArgs : System.EventArgs {
  public int ErrorCode {
    get {
      return _ErrorCode;
    }
  }

  public string Description {
    get {
      return _Description;
    }
  }

  internal int _ErrorCode;
  internal string _Description;
}


// This component provides the ability to determine whether a host is operational (alive) via an ECHO request.
public sealed partial class Ping : System.ComponentModel.Component, nsoftware.core.IPingEvents {

  /// <summary>
  /// Ping wraps one core IcmpPing instance and exposes only an error event. Every property and
  /// method forwards to obj.
  /// </summary>
  internal nsoftware.core.IcmpPing obj;
  private OnErrorHandler OnErrorList;

  ///#region Constructors and Destructors

  public Ping(string runtimeLicense) {
    obj = new nsoftware.core.IcmpPing(this, new object());
    lock (licenseManagerLock) {
      nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
    }
  }

  public Ping() : this((string)null){
  }


  protected override void Dispose(bool disposing) {
    obj.Dispose();
    base.Dispose(disposing);
  }

  ///#endregion

  public string About {
    get {
      return "";
    }
    set {}
  }
  
  // Information about errors during data delivery.
  public delegate void OnErrorHandler(object sender, PingErrorEventArgs e);
  public event OnErrorHandler OnError {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add {
      OnErrorList += value;
    }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove {
      OnErrorList -= value;
    }
  }
        
  /// <summary>
  /// Same dispatch rule as Nntp: the args are created and the description converted only when at
  /// least one handler is attached.
  /// </summary>
  void nsoftware.core.IPingEvents.OnError(int errorCode, nsoftware.core.Interop.StringValue description) {
    if (OnErrorList != null) {
      PingErrorEventArgs args = new PingErrorEventArgs();
      args._ErrorCode = errorCode;
      args._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
      OnErrorList(this, args);
    }
  }
  ///#region Properties

  // This property can be used to control how character set translations are performed.
  public int CharsetMode {
    get {
      return obj.GetCharsetMode();
    }
    set {
      obj.SetCharsetMode(value);
    }
  }
  
  // This property contains the name or IP address of the local network interface to be used when sending packets.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string LocalHost {
    get {
      // Unlike the Nntp properties, Ping's host strings go to and from the core as plain .NET
      // strings, with no StringValue conversion in either direction.
      return obj.GetLocalHost();
    }
    set {
      try {
        obj.SetLocalHost(value);
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This property controls the size (in bytes) of the data sent to the host with the ping request.
  [System.ComponentModel.DefaultValueAttribute(64)] 
  public int PacketSize {
    get {
      return obj.GetPacketSize();
    }
    set {
      try {
        obj.SetPacketSize(value);
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This property contains the QOS flags for the ping request, which indicate how the request should be handled by complaint network devices (if QOS is enabled).
  [System.ComponentModel.DefaultValueAttribute(0)] 
  public int QOSFlags {
    get {
      return obj.GetTypeOfService();
    }
    set {
      try {
        obj.SetTypeOfService(value);
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // This property specifies the name (or IP address) of the host that will be pinged.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string RemoteHost {
    get {
      return obj.GetRemoteHost();
    }
    set {
      try {
        obj.SetRemoteHost(value);
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // The IP address of the host from which the response was received.
  [System.ComponentModel.DefaultValueAttribute("")] 
  public string ResponseSource {
    // Read-only here. With no setter, the value can only come from the core.
    get {
      return obj.GetResponder();
    }
  }
  
  // The length of time, in milliseconds, since the ping was sent and the response was received.
  [System.ComponentModel.DefaultValueAttribute(0)] 
  public int ResponseTime {
    // Read-only here, in milliseconds. With no setter, the value can only come from the core.
    get {
      return obj.GetElapsedTime();
    }
  }
  
  // The socket handle being used by the component.
  [System.ComponentModel.DefaultValueAttribute(null)] 
  public object SocketHandle {
    // Returns whatever object the core supplies. The type is not narrowed here, so callers must
    // cast it themselves.
    get {
      return obj.GetSocket();
    }
  }
  
  // This property controls how long to wait for a response before timing out.
  [System.ComponentModel.DefaultValueAttribute(10)] 
  public int Timeout {
    get {
      return obj.GetTimeout();
    }
    set {
      try {
        obj.SetTimeout(value);
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // The TTL (hops) of the ping sent.
  [System.ComponentModel.DefaultValueAttribute(0)] 
  public int TimeToLive {
    get {
      return obj.GetTimeToLive();
    }
    set {
      try {
        obj.SetTimeToLive(value);
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  // The type of service (TOS) of the ping sent.
  [System.ComponentModel.DefaultValueAttribute(8)] 
  public int TypeOfService {
    get {
      return obj.GetPingMessageType();
    }
    set {
      try {
        obj.SetPingMessageType(value);
      }catch(nsoftware.core.CoreException ex){
        throw new IPWorksException(ex);
      }
    }
  }
  
  ///#endregion

  ///#region Methods

  // Processes events from the internal message queue.
  public void DoEvents() {
    try {
      obj.DoEvents();
    }catch(nsoftware.core.CoreException ex){
      throw new IPWorksException(ex);
    }
  }
  
  // This method sends a ping packet to the specified host.
  public void PingHost(string host) {
    // The host argument is passed straight to the core. This method itself does not read or assign
    // RemoteHost.
    try {
      obj.PingHost(host);
    }catch(nsoftware.core.CoreException ex){
      throw new IPWorksException(ex);
    }
  }

  ///#endregion

  private static readonly object licenseManagerLock = new object();

}

/// <summary>
/// Error code and description for the POP component, set through the internal fields below.
/// </summary>
public class PopErrorEventArgs : System.EventArgs {
  public int ErrorCode {
    get {
      return _ErrorCode;
    }
  }

  public string Description {
    get {
      return _Description;
    }
  }

  internal int _ErrorCode;
  internal string _Description;
}

/// <summary>
/// Header field name and value for the POP component, each kept as a separate string.
/// </summary>
public class PopHeaderEventArgs : System.EventArgs {
  public string Field {
    get {
      return _Field;
    }
  }

  public string Value {
    get {
      return _Value;
    }
  }

  internal string _Field;
  internal string _Value;
}
}
