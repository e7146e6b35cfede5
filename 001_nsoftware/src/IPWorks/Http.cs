/*
 * Wraps a core HTTP request object, obj, in a .NET Component. Most properties and methods forward
 * to a single obj call, converting strings with StringValue.FromText and ToNativeString, or bytes
 * with TextCodec, and rethrowing CoreException from setters and methods as IPWorksException. The
 * constructor hands this component, an IHttpListener, to the core object. The explicit interface
 * methods turn those callbacks into event-args objects and raise the matching public events with
 * this component as sender. The two cookie indexers hold the same core object, so they address the
 * cookie list whose size CookieCount reads and resizes. License text is checked once per instance
 * under a lock shared by all instances.
 */
using System;
using System.Runtime.CompilerServices;
using System.ComponentModel;

namespace nsoftware.IPWorks {
  public sealed partial class Http : System.ComponentModel.Component, nsoftware.core.IHttpListener {
  /// <summary>
  /// Core request object that holds all state behind the properties below. Both cookie indexers
  /// capture this same reference, so it must be created before them, and Dispose releases it.
  /// </summary>
  internal nsoftware.core.HttpRequestControl obj;
  /// <summary>
  /// Indexer objects returned by CookieName and CookieValue. They copy no cookie data and call into
  /// obj on each access, so reads go to the core's current cookie list.
  /// </summary>
  private Http.CookieNameIndexer _CookieName;
  private Http.CookieValueIndexer _CookieValue;
  
  // Construct a new instance of the component.
  public Http(string runtimeLicense) {
    // Passes this component as the first argument so the core object can reach the IHttpListener
    // callbacks below. This must run before the indexers are built, because they capture obj in
    // their constructors.
    obj = new nsoftware.core.HttpRequestControl(this, new object());
    _CookieName = new CookieNameIndexer(obj);
    _CookieValue = new CookieValueIndexer(obj);
    // The lock is static, so license checks from constructors on different threads run one at a
    // time. The static constructor assigns it, and the runtime runs that before this instance
    // constructor.
    lock (licenseManagerLock) {
      nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
    }
  }

  /// <summary>
  /// Delegates with a null license text, so the same core setup and license check run as in the
  /// constructor that takes a license.
  /// </summary>
  public Http() : this(null) {}

  /// <summary>
  /// Releases the core object first, then lets Component finish its own disposal.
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

  #region Event declarations

  /// <summary>
  /// Each handler type pairs a sender with the event-specific args class. When raised from the
  /// listener callbacks below, the sender is always this component.
  /// </summary>
  public delegate void OnConnectedHandler(object sender, HttpConnectedEventArgs e);
  public delegate void OnDisconnectedHandler(object sender, HttpDisconnectedEventArgs e);
  public delegate void OnEndTransferHandler(object sender, HttpEndTransferEventArgs e);
  public delegate void OnErrorHandler(object sender, HttpErrorEventArgs e);
  public delegate void OnHeaderHandler(object sender, HttpHeaderEventArgs e);
  public delegate void OnSetCookieHandler(object sender, HttpSetCookieEventArgs e);
  public delegate void OnStartTransferHandler(object sender, HttpStartTransferEventArgs e);
  public delegate void OnTransferHandler(object sender, HttpTransferEventArgs e);
  #endregion


  #region Events

  /// <summary>
  /// Backing delegate fields for the events. The listener callbacks read them, and the add and
  /// remove accessors change them under the Synchronized lock.
  /// </summary>
  private Http.OnConnectedHandler onConnected;
  
  public event Http.OnConnectedHandler OnConnected {
    // Synchronized on an instance accessor locks the component object itself, so concurrent adds
    // and removes cannot lose a combined delegate. The same pattern repeats for every event below.
    [MethodImpl(MethodImplOptions.Synchronized)]
    add { onConnected += value; }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove { onConnected -= value; }
  }

  private Http.OnDisconnectedHandler onDisconnected;
  
  public event Http.OnDisconnectedHandler OnDisconnected {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add { onDisconnected += value; }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove { onDisconnected -= value; }
  }

  private Http.OnEndTransferHandler onEndTransfer;
  
  public event Http.OnEndTransferHandler OnEndTransfer {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add { onEndTransfer += value; }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove { onEndTransfer -= value; }
  }

  private Http.OnErrorHandler onError;
  
  public event Http.OnErrorHandler OnError {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add { onError += value; }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove { onError -= value; }
  }

  private Http.OnHeaderHandler onHeader;
  
  public event Http.OnHeaderHandler OnHeader {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add { onHeader += value; }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove { onHeader -= value; }
  }

  private Http.OnSetCookieHandler onSetCookie;
  
  public event Http.OnSetCookieHandler OnSetCookie {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add { onSetCookie += value; }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove { onSetCookie -= value; }
  }

  private Http.OnStartTransferHandler onStartTransfer;
  
  public event Http.OnStartTransferHandler OnStartTransfer {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add { onStartTransfer += value; }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove { onStartTransfer -= value; }
  }

  private Http.OnTransferHandler onTransfer;
  
  public event Http.OnTransferHandler OnTransfer {
    [MethodImpl(MethodImplOptions.Synchronized)]
    add { onTransfer += value; }
    [MethodImpl(MethodImplOptions.Synchronized)]
    remove { onTransfer -= value; }
  }

  /// <summary>
  /// Callbacks from the core listener. Event arguments are built only when a handler is attached,
  /// so an unused event costs no string conversion. This one raises OnConnected.
  /// </summary>
  void nsoftware.core.IHttpListener.OnConnected(int statusCode, nsoftware.core.Interop.StringValue description) {
    if (onConnected != null) {
      HttpConnectedEventArgs e = new HttpConnectedEventArgs();
      e._StatusCode = statusCode;
      e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
      onConnected(this, e);
    }
  }
  /// <summary>
  /// Raises OnDisconnected. It takes the same status code and description as OnConnected above.
  /// </summary>
  void nsoftware.core.IHttpListener.OnDisconnected(int statusCode, nsoftware.core.Interop.StringValue description) {
    if (onDisconnected != null) {
      HttpDisconnectedEventArgs e = new HttpDisconnectedEventArgs();
      e._StatusCode = statusCode;
      e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
      onDisconnected(this, e);
    }
  }
  /// <summary>
  /// Raises OnEndTransfer with the direction of the transfer.
  /// </summary>
  void nsoftware.core.IHttpListener.OnEndTransfer(int direction) {
    if (onEndTransfer != null) {
      HttpEndTransferEventArgs e = new HttpEndTransferEventArgs();
      e._Direction = direction;
      onEndTransfer(this, e);
    }
  }
  /// <summary>
  /// Raises OnError with the core's error code and the converted description. As with the other
  /// callbacks, nothing is built or raised when no handler is attached.
  /// </summary>
  void nsoftware.core.IHttpListener.OnError(int errorCode, nsoftware.core.Interop.StringValue description) {
    if (onError != null) {
      HttpErrorEventArgs e = new HttpErrorEventArgs();
      e._ErrorCode = errorCode;
      e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
      onError(this, e);
    }
  }
  /// <summary>
  /// Raises OnHeader once per callback, with the field name and the value each converted separately
  /// from core strings.
  /// </summary>
  void nsoftware.core.IHttpListener.OnHeader(nsoftware.core.Interop.StringValue field, nsoftware.core.Interop.StringValue value) {
    if (onHeader != null) {
      HttpHeaderEventArgs e = new HttpHeaderEventArgs();
      e._Field = nsoftware.core.Interop.StringValue.ToNativeString(field);
      e._Value = nsoftware.core.Interop.StringValue.ToNativeString(value);
      onHeader(this, e);
    }
  }
  /// <summary>
  /// Converts the five string parts of a cookie, copies the secure flag and raises OnSetCookie.
  /// This method does not add the cookie to the lists the CookieName and CookieValue indexers
  /// address.
  /// </summary>
  void nsoftware.core.IHttpListener.OnSetCookie(nsoftware.core.Interop.StringValue name, nsoftware.core.Interop.StringValue value, nsoftware.core.Interop.StringValue expires, nsoftware.core.Interop.StringValue domain, nsoftware.core.Interop.StringValue path, bool secure) {
    if (onSetCookie != null) {
      HttpSetCookieEventArgs e = new HttpSetCookieEventArgs();
      e._Name = nsoftware.core.Interop.StringValue.ToNativeString(name);
      e._Value = nsoftware.core.Interop.StringValue.ToNativeString(value);
      e._Expires = nsoftware.core.Interop.StringValue.ToNativeString(expires);
      e._Domain = nsoftware.core.Interop.StringValue.ToNativeString(domain);
      e._Path = nsoftware.core.Interop.StringValue.ToNativeString(path);
      e._Secure = secure;
      onSetCookie(this, e);
    }
  }
  /// <summary>
  /// Counterpart of OnEndTransfer: raises OnStartTransfer carrying only the direction code.
  /// </summary>
  void nsoftware.core.IHttpListener.OnStartTransfer(int direction) {
    if (onStartTransfer != null) {
      HttpStartTransferEventArgs e = new HttpStartTransferEventArgs();
      e._Direction = direction;
      onStartTransfer(this, e);
    }
  }
  /// <summary>
  /// Assigns the byte array to the args without copying or decoding it. bytesTransferred is
  /// forwarded as given and is not computed from the array length here.
  /// </summary>
  void nsoftware.core.IHttpListener.OnTransfer(int direction, int bytesTransferred, byte[] text) {
    if (onTransfer != null) {
      HttpTransferEventArgs e = new HttpTransferEventArgs();
      e._Direction = direction;
      e._BytesTransferred = bytesTransferred;
      e._TextB = text;
      onTransfer(this, e);
    }
  }
  #endregion

  /* Configuration Properties */

  public int CharsetMode {
      // CharsetMode has no try/catch, so a CoreException from either call reaches the caller
      // unwrapped, unlike the wrapped setters below.
      get {
        return obj.GetCharsetMode();
      }
      set {
        obj.SetCharsetMode(value);
      }
    }
    
  /// <summary>
  /// DefaultValue attributes only tell designers and serializers which value counts as default.
  /// They initialize nothing; every getter here reads its value from obj.
  /// </summary>
  [DefaultValue("")]
  public string Accept {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetAccept());
      }
      // Setters convert .NET strings with FromText and translate CoreException into
      // IPWorksException. Any other exception type passes through untouched, and the getters of
      // Http's own properties do not wrap at all.
      set {
        try {
          obj.SetAccept(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue(0)]
  public HttpActions Action {
      // Reading and writing use different core calls. The getter casts the integer from
      // GetActiveMethod to HttpActions without checking that it is a defined member. The setter
      // passes the enum's integer value to BeginMethod.
      get {
        return (HttpActions)obj.GetActiveMethod();
      }
      set {
        try {
          obj.BeginMethod((int)value);
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("")]
  public string AttachedFile {
      // AttachedFile uses the core's secondary file path, while LocalFile uses GetFilePath and
      // SetFilePath. The two are stored apart.
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetSecondaryFilePath());
      }
      set {
        try {
          obj.SetSecondaryFilePath(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("")]
  public string Authorization {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetAuthHeader());
      }
      set {
        try {
          obj.SetAuthHeader(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue(false)]
  public bool Connected {
      // Read-only view of IsConnected; it has no setter.
      get {
        return obj.IsConnected();
      }
    }
    
  [DefaultValue("")]
  public string ContentType {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetContentType());
      }
      set {
        try {
          obj.SetContentType(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue(0)]
  public int CookieCount {
      // The getter reads the core count, and the setter calls ResizeCookies rather than storing a
      // number, so assigning it changes the list that the cookie indexers address.
      get {
        return obj.GetCookieCount();
      }
      set {
        try {
          obj.ResizeCookies(value);
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
  
  /// <summary>
  /// The setter replaces the indexer object. Because the indexer constructors are internal, outside
  /// code can only assign an existing indexer or null, and after null, CookieName[i] throws
  /// NullReferenceException.
  /// </summary>
  public CookieNameIndexer CookieName {
    get { return this._CookieName; }
    set { this._CookieName = value; }
  }
  
  public CookieValueIndexer CookieValue {
    get { return this._CookieValue; }
    set { this._CookieValue = value; }
  }
    
  /// <summary>
  /// FirewallDataB and FirewallData both read through GetFirewallData and write through
  /// SetFirewallData. A text write stores the EncodeText bytes, so a following FirewallDataB read
  /// returns those bytes, and FirewallData decodes them again on each read.
  /// </summary>
  public byte[] FirewallDataB {
      get {
        return obj.GetFirewallData();
      }
      // The setter reaches SetFirewallData through the core's SocksClient type rather than calling
      // it directly on obj.
      set {
        try {
          ((nsoftware.core.SocksClient) obj).SetFirewallData(value);
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  public string FirewallData {
      get {
        return nsoftware.core.Interop.TextCodec.DecodeText(obj.GetFirewallData());
      }
      set {
        try {
          ((nsoftware.core.SocksClient) obj).SetFirewallData(nsoftware.core.Interop.TextCodec.EncodeText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  /// <summary>
  /// Forwards the array, offset and length unchanged to SetFirewallDataRange, so any bounds
  /// handling happens in the core. A CoreException is rethrown as IPWorksException.
  /// </summary>
  public void SetFirewallData(byte[] value, int offset, int length) {
    try {
      obj.SetFirewallDataRange(value, offset, length);
    }catch (nsoftware.core.CoreException ex) {
      throw new IPWorksException(ex);
    }
  }
    
  [DefaultValue("")]
  public string FirewallHost {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallHost());
      }
      set {
        try {
          obj.SetFirewallHost(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("")]
  public string FirewallPassword {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallPassword());
      }
      set {
        try {
          obj.SetFirewallPassword(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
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
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue(0)]
  public HttpFirewallTypes FirewallType {
      get {
        // Same pattern as Action: the integer from GetFirewallType is cast to HttpFirewallTypes
        // without a range check, and the setter passes the raw integer back.
        return (HttpFirewallTypes)obj.GetFirewallType();
      }
      set {
        try {
          obj.SetFirewallType((int)value);
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("")]
  public string FirewallUser {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallUser());
      }
      set {
        try {
          obj.SetFirewallUser(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue(0)]
  public HttpFollowRedirects FollowRedirects {
      get {
        // FollowRedirects maps to the core redirect mode, with the same unchecked enum cast in
        // each direction.
        return (HttpFollowRedirects)obj.GetRedirectMode();
      }
      set {
        try {
          obj.SetRedirectMode((int)value);
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("")]
  public string From {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFrom());
      }
      set {
        try {
          obj.SetFrom(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("")]
  public string HTTPMethod {
      get {
        // HTTPMethod stores a method name string in the core, separately from Action, which goes
        // through GetActiveMethod and BeginMethod.
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetMethodName());
      }
      set {
        try {
          obj.SetMethodName(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("HTTP/1.0")]
  public string HTTPVersion {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetHttpVersion());
      }
      set {
        try {
          obj.SetHttpVersion(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("")]
  public string IfModifiedSince {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetIfModifiedSince());
      }
      set {
        try {
          obj.SetIfModifiedSince(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("")]
  public string LocalFile {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFilePath());
      }
      set {
        try {
          obj.SetFilePath(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("")]
  public string LocalHost {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetLocalHost());
      }
      set {
        try {
          obj.SetLocalHost(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue(4096)]
  public int MaxTransferredData {
      get {
        // MaxTransferredData maps to the core buffer limit. The integer is passed through with no
        // range check in this class.
        return obj.GetBufferLimit();
      }
      set {
        try {
          obj.SetBufferLimit(value);
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("")]
  public string OtherHeaders {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetOtherHeaders());
      }
      set {
        try {
          obj.SetOtherHeaders(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("")]
  public string Password {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetPassword());
      }
      set {
        try {
          obj.SetPassword(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  public byte[] PostDataB {
      get {
        // PostDataB and PostData share GetBody and SetBody. PostData decodes the same bytes
        // through TextCodec on every read, and assigning either one replaces the body through
        // SetBody.
        return obj.GetBody();
      }
      set {
        try {
          obj.SetBody(value);
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  public string PostData {
      get {
        return nsoftware.core.Interop.TextCodec.DecodeText(obj.GetBody());
      }
      set {
        try {
          obj.SetBody(nsoftware.core.Interop.TextCodec.EncodeText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  /// <summary>
  /// Passes the array, offset and length unchanged to SetBodySegment. Any slice validation is left
  /// to the core.
  /// </summary>
  public void SetPostData(byte[] value, int offset, int length) {
    try {
      obj.SetBodySegment(value, offset, length);
    }catch (nsoftware.core.CoreException ex) {
      throw new IPWorksException(ex);
    }
  }
    
  [DefaultValue("")]
  public string Pragma {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetPragma());
      }
      set {
        try {
          obj.SetPragma(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("")]
  public string ProxyAuthorization {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetProxyAuth());
      }
      set {
        try {
          obj.SetProxyAuth(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("")]
  public string ProxyPassword {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetProxyPassword());
      }
      set {
        try {
          obj.SetProxyPassword(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue(80)]
  public int ProxyPort {
      get {
        return obj.GetProxyPort();
      }
      set {
        try {
          obj.SetProxyPort(value);
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("")]
  public string ProxyServer {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetProxyServer());
      }
      set {
        try {
          obj.SetProxyServer(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("")]
  public string ProxyUser {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetProxyUser());
      }
      set {
        try {
          obj.SetProxyUser(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("")]
  public string Referer {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetReferer());
      }
      set {
        try {
          obj.SetReferer(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
  
  
  [DefaultValue(null)]
  public object SocketHandle
  {
    // Returned as an object straight from the core, with no conversion or exception wrapping.
    get {
      return obj.GetSocketHandle();
    }
  }
  
  [DefaultValue("")]
  public string StatusLine
  {
    // Read-only status line taken from the core and converted to a .NET string on each access.
    get {
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetStatusLine());
    }
  }
  
  [DefaultValue(0)]
  public int Timeout {
      get {
        // The timeout integer is forwarded without any range check here. Only the setter wraps
        // CoreException.
        return obj.GetTimeout();
      }
      set {
        try {
          obj.SetTimeout(value);
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
  
    
  public byte[] TransferredDataB
  {
    // TransferredDataB and TransferredData both read GetResponseBody. The text form is decoded
    // anew on each access, and neither property has a setter.
    get {
      return obj.GetResponseBody();
    }
  }
  
  public string TransferredData
  {
    get {
      return nsoftware.core.Interop.TextCodec.DecodeText(obj.GetResponseBody());
    }
  }
    
  [DefaultValue("")]
  public string TransferredHeaders
  {
    get {
      // Read-only headers string from the core, converted on each access.
      return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetTransferredHeaders());
    }
  }
    
  [DefaultValue("")]
  public string URL {
      // URL reads and writes the core's raw URL. URLPath, URLPort, URLScheme and URLServer each
      // use their own core getter and setter.
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetRawUrl());
      }
      set {
        try {
          obj.SetRawUrl(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("")]
  public string URLPath {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetPath());
      }
      set {
        try {
          obj.SetPath(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue(80)]
  public int URLPort {
      get {
        return obj.GetPort();
      }
      set {
        try {
          obj.SetPort(value);
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("http")]
  public string URLScheme {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetScheme());
      }
      set {
        try {
          obj.SetScheme(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("")]
  public string URLServer {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetHost());
      }
      set {
        try {
          obj.SetHost(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("")]
  public string User {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetUser());
      }
      set {
        try {
          obj.SetUser(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  [DefaultValue("IP*Works! V5 HTTP/S Component - by Example Vendor - www.vendor.example")]
  public string UserAgent {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetUserAgent());
      }
      set {
        try {
          obj.SetUserAgent(nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
    
  /* Methods */

  public void AddCookie(string cookieName, string cookieValue) {
    // Converts both name and value inside the try block, so a CoreException from either conversion
    // or from the core call comes out as IPWorksException.
    try {
      obj.AddCookie(nsoftware.core.Interop.StringValue.FromText(cookieName), nsoftware.core.Interop.StringValue.FromText(cookieValue));
    }catch (nsoftware.core.CoreException ex) {
      throw new IPWorksException(ex);
    }
  }

  /// <summary>
  /// Forwards to the core's DoEvents and wraps its CoreException like the other methods.
  /// </summary>
  public void DoEvents() {
    try {
      obj.DoEvents();
    }catch (nsoftware.core.CoreException ex) {
      throw new IPWorksException(ex);
    }
  }

  /// <summary>
  /// In Get, Head, Post and Put, the parameter named URL shadows the URL property. The argument,
  /// not the property, is what each method converts and passes to its own core request method.
  /// </summary>
  public void Get(string URL) {
    try {
      obj.RequestGet(nsoftware.core.Interop.StringValue.FromText(URL));
    }catch (nsoftware.core.CoreException ex) {
      throw new IPWorksException(ex);
    }
  }

  public void Head(string URL) {
    try {
      obj.RequestHead(nsoftware.core.Interop.StringValue.FromText(URL));
    }catch (nsoftware.core.CoreException ex) {
      throw new IPWorksException(ex);
    }
  }

  /// <summary>
  /// Interrupt forwards to the core's Cancel.
  /// </summary>
  public void Interrupt() {
    try {
      obj.Cancel();
    }catch (nsoftware.core.CoreException ex) {
      throw new IPWorksException(ex);
    }
  }

  public void Post(string URL) {
    try {
      obj.RequestPost(nsoftware.core.Interop.StringValue.FromText(URL));
    }catch (nsoftware.core.CoreException ex) {
      throw new IPWorksException(ex);
    }
  }

  public void Put(string URL) {
    try {
      obj.RequestPut(nsoftware.core.Interop.StringValue.FromText(URL));
    }catch (nsoftware.core.CoreException ex) {
      throw new IPWorksException(ex);
    }
  }

  /// <summary>
  /// ResetHeaders forwards to the core's Reset, whose name differs from this method's.
  /// </summary>
  public void ResetHeaders() {
    try {
      obj.Reset();
    }catch (nsoftware.core.CoreException ex) {
      throw new IPWorksException(ex);
    }
  }

  /// <summary>
  /// Array-style access to cookie names and values by position. Both indexer classes hold the same
  /// core object, so CookieName[i] and CookieValue[i] pass the same index to GetCookieName and
  /// GetCookieValue.
  /// </summary>
  public class CookieNameIndexer {
    private nsoftware.core.HttpRequestControl obj;
    internal CookieNameIndexer(nsoftware.core.HttpRequestControl obj) { this.obj = obj; }
    
    /// <summary>
    /// Unlike Http's property getters, this getter also wraps CoreException, so an index the core
    /// rejects reaches the caller as IPWorksException.
    /// </summary>
    public string this[int index] {
      get {
        try {
          return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetCookieName(index));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
      set {
        try {
          obj.SetCookieName(index, nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
  }

  public class CookieValueIndexer {
    private nsoftware.core.HttpRequestControl obj;
    internal CookieValueIndexer(nsoftware.core.HttpRequestControl obj) { this.obj = obj; }
    
    /// <summary>
    /// Mirrors CookieNameIndexer, but reads and writes the value at each index. It wraps
    /// CoreException on both get and set.
    /// </summary>
    public string this[int index] {
      get {
        try {
          return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetCookieValue(index));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
      set {
        try {
          obj.SetCookieValue(index, nsoftware.core.Interop.StringValue.FromText(value));
        }catch (nsoftware.core.CoreException ex) {
          throw new IPWorksException(ex);
        }
      }
    }
  }

  #region License Manager legacy code

  /// <summary>
  /// Lock shared by all instances for license validation. It is readonly and assigned only in the
  /// static constructor.
  /// </summary>
  private readonly static object licenseManagerLock;

  /// <summary>
  /// The runtime runs this before any instance constructor, so the lock has a value whenever a
  /// constructor enters its lock block.
  /// </summary>
  static Http() {
    licenseManagerLock = new object();
    
  }
    
  #endregion
  }
}
