#region

using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;

using nsoftware.IPWorks;
using nsoftware.core;
using nsoftware.core.Interop;

#endregion

namespace nsoftware.IPWorks 
{
 public sealed partial class Webupload : System.ComponentModel.Component, nsoftware.core.IUploadEventSink
 {

   /// <summary>
   /// The uploader that every property, method and indexer forwards to. Nothing is cached in this
   /// wrapper, so each read shows the uploader's state at that moment.
   /// </summary>
   internal nsoftware.core.MultipartUploader obj;

   private static readonly object licenseManagerLock = new object();

   /// <summary>
   /// Callback from the uploader. The event-args object and its strings are built only when a
   /// handler is attached, so with no subscribers no conversion work is done.
   /// </summary>
   void nsoftware.core.IUploadEventSink.OnConnected(int statusCode, nsoftware.core.Interop.StringValue description)
   {

     if (onConnected != null)
     {
       WebuploadConnectedEventArgs e = new WebuploadConnectedEventArgs();
       e._StatusCode = statusCode;
       // Converts the core string form to a .NET string before subscribers see it.
       e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
       onConnected(this, e);
     }

   }


   void nsoftware.core.IUploadEventSink.OnDisconnected(int statusCode, nsoftware.core.Interop.StringValue description)
   {

     if (onDisconnected != null)
     {
       WebuploadDisconnectedEventArgs e = new WebuploadDisconnectedEventArgs();
       e._StatusCode = statusCode;
       e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
       onDisconnected(this, e);
     }

   }


   /// <summary>
   /// Carries no data. The args object exists only so this handler has the same shape as the other
   /// events.
   /// </summary>
   void nsoftware.core.IUploadEventSink.OnEndTransfer()
   {

     if (onEndTransfer != null)
     {
       WebuploadEndTransferEventArgs e = new WebuploadEndTransferEventArgs();
       onEndTransfer(this, e);
     }

   }


   void nsoftware.core.IUploadEventSink.OnError(int errorCode, nsoftware.core.Interop.StringValue description)
   {

     if (onError != null)
     {
       WebuploadErrorEventArgs e = new WebuploadErrorEventArgs();
       e._ErrorCode = errorCode;
       e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
       onError(this, e);
     }

   }


   void nsoftware.core.IUploadEventSink.OnHeader(nsoftware.core.Interop.StringValue field, nsoftware.core.Interop.StringValue value)
   {

     if (onHeader != null)
     {
       WebuploadHeaderEventArgs e = new WebuploadHeaderEventArgs();
       e._Field = nsoftware.core.Interop.StringValue.ToNativeString(field);
       e._Value = nsoftware.core.Interop.StringValue.ToNativeString(value);
       onHeader(this, e);
     }

   }


   /// <summary>
   /// All five cookie strings are converted to .NET strings, and the secure flag is passed through
   /// as given.
   /// </summary>
   void nsoftware.core.IUploadEventSink.OnSetCookie(nsoftware.core.Interop.StringValue name, nsoftware.core.Interop.StringValue value, nsoftware.core.Interop.StringValue expires, nsoftware.core.Interop.StringValue domain, nsoftware.core.Interop.StringValue path, bool secure)
   {

     if (onSetCookie != null)
     {
       WebuploadSetCookieEventArgs e = new WebuploadSetCookieEventArgs();
       e._Name = nsoftware.core.Interop.StringValue.ToNativeString(name);
       e._Value = nsoftware.core.Interop.StringValue.ToNativeString(value);
       e._Expires = nsoftware.core.Interop.StringValue.ToNativeString(expires);
       e._Domain = nsoftware.core.Interop.StringValue.ToNativeString(domain);
       e._Path = nsoftware.core.Interop.StringValue.ToNativeString(path);
       e._Secure = secure;
       onSetCookie(this, e);
     }

   }


   void nsoftware.core.IUploadEventSink.OnStartTransfer()
   {

     if (onStartTransfer != null)
     {
       WebuploadStartTransferEventArgs e = new WebuploadStartTransferEventArgs();
       onStartTransfer(this, e);
     }

   }


   /// <summary>
   /// The chunk is the same byte array the uploader passed in, stored by reference and not decoded.
   /// Handlers that want text must decode it themselves.
   /// </summary>
   void nsoftware.core.IUploadEventSink.OnTransfer(int bytesTransferred, byte[] text)
   {

     if (onTransfer != null)
     {
       WebuploadTransferEventArgs e = new WebuploadTransferEventArgs();
       e._BytesTransferred = bytesTransferred;
       e._TextB = text;
       onTransfer(this, e);
     }

   }


   /// <summary>
   /// percentDone is forwarded as given, with no clamping to 0..100 here.
   /// </summary>
   void nsoftware.core.IUploadEventSink.OnUploadProgress(int percentDone)
   {

     if (onUploadProgress != null)
     {
       WebuploadUploadProgressEventArgs e = new WebuploadUploadProgressEventArgs();
       e._PercentDone = percentDone;
       onUploadProgress(this, e);
     }

   }

   /// <summary>
   /// Parameterless form for designers. It delegates to the one-argument constructor with null.
   /// </summary>
   public Webupload() : this(null) {
   }

   public Webupload(string runtimeLicense) {
     obj = new nsoftware.core.MultipartUploader(this, new object());
     _CookieName = new CookieNameIndexer(obj);
     _CookieValue = new CookieValueIndexer(obj);
     _FileNames = new FileNamesIndexer(obj);
     _FileVarNames = new FileVarNamesIndexer(obj);
     _FormVarNames = new FormVarNamesIndexer(obj);
     _FormVarValues = new FormVarValuesIndexer(obj);
     lock (licenseManagerLock) {
       nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
     }
   }

   /// <summary>
   /// Releases the uploader first. Then Component runs its own cleanup and raises Disposed.
   /// </summary>
   protected override void Dispose(bool disposing)
   {
     this.obj.Dispose();
     base.Dispose(disposing);
   }

   public string About {
     get { 
       return ""; 
     }
     set {
     }
   }

   #region Public Properties


   /// <summary>
   /// Character set used for output. Only used when input is not encoded.
   ///
   /// </summary>
   public int CharsetMode {
     get { 
       return this.obj.GetCharsetMode(); 
     }
     set {
       this.obj.SetCharsetMode(value);
     }
   }


   /// <summary>
   /// The type of action to perform.
   ///
   /// </summary>
   [DefaultValue(0)]
   public WebuploadActions Action {
     // The uploader stores an int, and a C# cast back to the enum does not check that the value
     // names a defined member.
     get { 
       return (WebuploadActions)this.obj.GetActiveMethod(); 
     }
     set {
       // Every setter, method and indexer here rethrows CoreException as IPWorksException, so
       // callers catch one exception type. Other exception types pass through unwrapped.
       try {
         this.obj.BeginMethod((int)value);
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Value to use for the Authorization field in the header.
   ///
   /// <para> This property controls what is sent in a Authorization field in the HTTP header. The value of this property will only be used in the HTTP request if it is not an empty string.
   /// </para>
   /// </summary>
   [DefaultValue("")]
   public string Authorization {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetAuthHeader()); 
     }
     set {
       try {
         this.obj.SetAuthHeader(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Whether or not the component is connected.
   ///
   /// </summary>
   [DefaultValue(false)]
   public bool Connected {
     get { 
       // Read-only. It asks the uploader on each access, so the value can change between two
       // reads.
       return this.obj.IsConnected(); 
     }
   }


   /// <summary>
   /// Number of records in the CookieName, CookieValue arrays.
   ///
   /// </summary>
   [DefaultValue(0)]
   public int CookieCount {
     get { 
       return this.obj.GetCookieCount(); 
     }
     set {
       try {
         // Resizes the cookie slots that the CookieName and CookieValue indexers address.
         this.obj.ResizeCookies(value);
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Returns an indexer object, not an array. Assigning this property replaces the indexer object;
   /// it does not write any cookie name.
   /// </summary>
   public Webupload.CookieNameIndexer CookieName {
     get { 
       return this._CookieName; 
     }
     set {
       this._CookieName = value;
     }
   }
   Webupload.CookieNameIndexer _CookieName;

   /// <summary>
   /// As with CookieName, assigning replaces the indexer object; cookie values are written through
   /// its index.
   /// </summary>
   public Webupload.CookieValueIndexer CookieValue {
     get { 
       return this._CookieValue; 
     }
     set {
       this._CookieValue = value;
     }
   }
   Webupload.CookieValueIndexer _CookieValue;

   /// <summary>
   /// The number of files to upload.
   ///
   /// </summary>
   [DefaultValue(0)]
   public int FileCount {
     get { 
       return this.obj.GetFileCount(); 
     }
     set {
       try {
         // Resizes the file slots that the FileNames and FileVarNames indexers address.
         this.obj.ResizeFiles(value);
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Assigning replaces the indexer object, not any file entry.
   /// </summary>
   public Webupload.FileNamesIndexer FileNames {
     get { 
       return this._FileNames; 
     }
     set {
       this._FileNames = value;
     }
   }
   Webupload.FileNamesIndexer _FileNames;

   /// <summary>
   /// Assigning replaces the indexer object, not any variable name.
   /// </summary>
   public Webupload.FileVarNamesIndexer FileVarNames {
     get { 
       return this._FileVarNames; 
     }
     set {
       this._FileVarNames = value;
     }
   }
   Webupload.FileVarNamesIndexer _FileVarNames;

   /// <summary>
   /// The data sent to or received from the firewall.
   ///
   /// <para> This property includes the actual data sent to or received from the firewall. It can be used to log all communication with the firewall.
   /// </para>
   /// </summary>
   public byte[] FirewallDataB {
     get { 
       return this.obj.GetFirewallData(); 
     }
     set {
       try {
         ((nsoftware.core.SocksClient)this.obj).SetFirewallData(value);
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// The data sent to or received from the firewall.
   ///
   /// <para> This property includes the actual data sent to or received from the firewall. It can be used to log all communication with the firewall.
   /// </para>
   /// </summary>
   public string FirewallData {
     get { 
       // Decoded from the same bytes that FirewallDataB returns, so the string and byte views
       // never hold separate copies.
       return nsoftware.core.Interop.TextCodec.DecodeText(this.obj.GetFirewallData()); 
     }
     set {
       try {
         ((nsoftware.core.SocksClient)this.obj).SetFirewallData(nsoftware.core.Interop.TextCodec.EncodeText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }

   /// <summary>
   /// Stores only value[offset .. offset+length). Callers can pass part of a larger buffer without
   /// slicing it first.
   /// </summary>
   public void SetFirewallData(byte[] value, int offset, int length)
   {
     try {
       this.obj.SetFirewallDataRange(value, offset, length);
     }
     catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
   }

   /// <summary>
   /// Name of the firewall host.
   ///
   /// <para> This property contains the name of the firewall server to connect through. If this property is left blank, a direct connection will be made.
   /// </para>
   /// </summary>
   [DefaultValue("")]
   public string FirewallHost {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetFirewallHost()); 
     }
     set {
       try {
         this.obj.SetFirewallHost(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Password to be used if authentication is to take place with the firewall.
   ///
   /// </summary>
   [DefaultValue("")]
   public string FirewallPassword {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetFirewallPassword()); 
     }
     set {
       try {
         this.obj.SetFirewallPassword(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// The TCP port for the FirewallHost;  default is 0.
   ///
   /// </summary>
   [DefaultValue(0)]
   public int FirewallPort {
     get { 
       return this.obj.GetFirewallPort(); 
     }
     set {
       try {
         // Passed through with no range check in this wrapper.
         this.obj.SetFirewallPort(value);
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Determines the type of firewall to connect through.
   ///
   /// </summary>
   [DefaultValue(0)]
   public WebuploadFirewallTypes FirewallType {
     get { 
       return (WebuploadFirewallTypes)this.obj.GetFirewallType(); 
     }
     set {
       try {
         // The enum goes over as its integer value. Values outside the defined members are not
         // rejected by the cast.
         this.obj.SetFirewallType((int)value);
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Username to be used if authentication is to take place with the firewall.
   ///
   /// </summary>
   [DefaultValue("")]
   public string FirewallUser {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetFirewallUser()); 
     }
     set {
       try {
         this.obj.SetFirewallUser(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Number of records in the FormVarName, FormVarValue arrays.
   ///
   /// </summary>
   [DefaultValue(0)]
   public int FormVarCount {
     get { 
       return this.obj.GetFieldCount(); 
     }
     set {
       try {
         // Resizes the form-variable slots that FormVarNames and FormVarValues address, which
         // share the same index.
         this.obj.ResizeFields(value);
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Assigning replaces the indexer object, not any form variable name.
   /// </summary>
   public Webupload.FormVarNamesIndexer FormVarNames {
     get { 
       return this._FormVarNames; 
     }
     set {
       this._FormVarNames = value;
     }
   }
   Webupload.FormVarNamesIndexer _FormVarNames;

   /// <summary>
   /// Assigning replaces the indexer object, not any form variable value.
   /// </summary>
   public Webupload.FormVarValuesIndexer FormVarValues {
     get { 
       return this._FormVarValues; 
     }
     set {
       this._FormVarValues = value;
     }
   }
   Webupload.FormVarValuesIndexer _FormVarValues;

   /// <summary>
   /// Value to use for the From field in the header.
   ///
   /// <para> This property controls what is sent in a From field in the HTTP header. The value of this property will only be used in the HTTP request if it is not an empty string.
   /// </para>
   /// </summary>
   [DefaultValue("")]
   public string From {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetFrom()); 
     }
     set {
       try {
         this.obj.SetFrom(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// IP of the local host, used to force outgoing traffic via a certain adapter.
   ///
   /// <para> On a machine with multiple network interfaces (e.g. a dual-home), this property allows you to indicate the interface for connection. Set this to the desired IP prior to performing the connection. If left unset, the component will choose the default interface.
   /// </para>
   /// </summary>
   [DefaultValue("")]
   public string LocalHost {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetLocalHost()); 
     }
     set {
       try {
         this.obj.SetLocalHost(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// The maximum amount of document data to include in TransferredData.
   ///
   /// </summary>
   [DefaultValue(4096)]
   public int MaxTransferredData {
     get { 
       return this.obj.GetBufferLimit(); 
     }
     set {
       try {
         this.obj.SetBufferLimit(value);
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Other headers as determined by the user (optional).
   ///
   /// <para> OtherHeaders allows the caller to send custom header lines to the HTTP server. The format of OtherHeaders is the HTTP header name, followed by a colon (':'), followed by the header's value.
   /// </para>
   /// </summary>
   [DefaultValue("")]
   public string OtherHeaders {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetOtherHeaders()); 
     }
     set {
       try {
         // One header line looks like "Accept-Language: en": name, colon, then value.
         this.obj.SetOtherHeaders(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Value to use for the server password.
   ///
   /// <para> If the server does not specify an Authorization type, this property will be ignored. Otherwise, this property will be used in conjunction with the User to determine the appropriate credentials to send with the request.
   /// </para>
   /// </summary>
   [DefaultValue("")]
   public string Password {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetPassword()); 
     }
     set {
       try {
         this.obj.SetPassword(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Authorization field to use with the proxy server.
   ///
   /// </summary>
   [DefaultValue("")]
   public string ProxyAuthorization {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetProxyAuth()); 
     }
     set {
       try {
         this.obj.SetProxyAuth(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// A password if Basic or Digest authorization is to be used for the proxy.
   ///
   /// </summary>
   [DefaultValue("")]
   public string ProxyPassword {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetProxyPassword()); 
     }
     set {
       try {
         this.obj.SetProxyPassword(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// The port on which the proxy host resides.
   ///
   /// </summary>
   [DefaultValue(80)]
   public int ProxyPort {
     get { 
       return this.obj.GetProxyPort(); 
     }
     set {
       try {
         // Passed through with no range check in this wrapper. The attribute records 80 as the
         // designer default.
         this.obj.SetProxyPort(value);
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// A Proxy Host can be specified to be used when accessing remote document(s).
   ///
   /// <para> If a Proxy Host is specified, the ProxyUser and the ProxyPassword can be specified if required.
   /// </para>
   /// </summary>
   [DefaultValue("")]
   public string ProxyServer {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetProxyServer()); 
     }
     set {
       try {
         this.obj.SetProxyServer(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// The user account to connect to the proxy.
   ///
   /// </summary>
   [DefaultValue("")]
   public string ProxyUser {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetProxyUser()); 
     }
     set {
       try {
         this.obj.SetProxyUser(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Value to use for the Referer field in the header.
   ///
   /// <para> This property controls what is sent in a Referer field in the HTTP header. The value of this property will only be used in the HTTP request if it is not an empty string.
   /// </para>
   /// </summary>
   [DefaultValue("")]
   public string Referer {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetReferer()); 
     }
     set {
       try {
         this.obj.SetReferer(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   [DefaultValue(null)]
   public object SocketHandle {
     get { 
       return this.obj.GetSocketHandle(); 
     }
   }


   /// <summary>
   /// The status line returned by the HTTP server.
   ///
   /// <para> This property contains the full status line returned by the HTTP server. This includes the status code and the text description. Some servers do not return the text description with the status code.
   /// </para>
   /// </summary>
   [DefaultValue("")]
   public string StatusLine {
     get { 
       // Example: "HTTP/1.1 200 OK". A server that omits the text gives just "HTTP/1.1 200".
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetStatusLine()); 
     }
   }


   /// <summary>
   /// A timeout for the control. Leaving this at the default value of 0 means to never timeout.
   ///
   /// </summary>
   [DefaultValue(0)]
   public int Timeout {
     get { 
       return this.obj.GetTimeout(); 
     }
     set {
       try {
         this.obj.SetTimeout(value);
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   public byte[] TransferredDataB {
     get { 
       // Raw response bytes, with no text decoding applied.
       return this.obj.GetResponseBody(); 
     }
   }


   public string TransferredData {
     get { 
       // Decoded again on every read. For a large body, keep the returned string rather than
       // reading this property repeatedly.
       return nsoftware.core.Interop.TextCodec.DecodeText(this.obj.GetResponseBody()); 
     }
   }


   /// <summary>
   /// The headers returned from the server.
   ///
   /// </summary>
   [DefaultValue("")]
   public string TransferredHeaders {
     get { 
       // All response headers come back as a single string, not split into fields.
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetTransferredHeaders()); 
     }
   }


   /// <summary>
   /// The Uniform Resource Locator to upload to.
   ///
   /// </summary>
   [DefaultValue("")]
   public string URL {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetRawUrl()); 
     }
     set {
       try {
         this.obj.SetRawUrl(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Value to use for the client user.
   ///
   /// <para> If the server does not specify an Authorization type, this property will be ignored. Otherwise, this property will be used in conjunction with the Password to determine the appropriate credentials to send with the request.
   /// </para>
   /// </summary>
   [DefaultValue("")]
   public string User {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetUser()); 
     }
     set {
       try {
         this.obj.SetUser(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Value to use for the User Agent field in the header.
   ///
   /// </summary>
   [DefaultValue("IP*Works! V5 HTTP/S Component - by Example Vendor - www.vendor.example")]
   public string UserAgent {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetUserAgent()); 
     }
     set {
       try {
         this.obj.SetUserAgent(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   #endregion

   #region Public Methods


   /// <summary>
   /// Adds a cookie to send with the request.
   ///
   /// </summary>
   public void AddCookie(string cookieName, string cookieValue)
   {
     try {
       // Both strings are converted before the call. An empty name or value is passed on as it is.
       this.obj.AddCookie(nsoftware.core.Interop.StringValue.FromText(cookieName), nsoftware.core.Interop.StringValue.FromText(cookieValue));
     }
     catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
   }

   /// <summary>
   /// Adds a file variable and its file to upload.
   ///
   /// </summary>
   public void AddFileVar(string fileVar, string fileName)
   {
     try {
       this.obj.AddFile(nsoftware.core.Interop.StringValue.FromText(fileVar), nsoftware.core.Interop.StringValue.FromText(fileName));
     }
     catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
   }

   /// <summary>
   /// Adds a form variable and its value.
   ///
   /// </summary>
   public void AddFormVar(string varName, string varValue)
   {
     try {
       this.obj.AddField(nsoftware.core.Interop.StringValue.FromText(varName), nsoftware.core.Interop.StringValue.FromText(varValue));
     }
     catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
   }

   /// <summary>
   /// Performs any event processing during the request. No operation takes place.
   ///
   /// </summary>
   public void DoEvents() 
   {
     try {
       this.obj.DoEvents();
     }
     catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
   }
 
   /// <summary>
   /// Interrupts the current action.
   ///
   /// </summary>
   public void Interrupt() 
   {
     try {
       this.obj.Cancel();
     }
     catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
   }
 
   /// <summary>
   /// Resets the component.
   ///
   /// </summary>
   public void Reset() 
   {
     try {
       this.obj.Clear();
     }
     catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
   }
 
   /// <summary>
   /// Uploads the files and form variables to URL.
   ///
   /// </summary>
   public void Upload() 
   {
     try {
       this.obj.Send();
     }
     catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
   }
 
   /// <summary>
   /// Uploads the files and form variables to the passed URL.
   ///
   /// </summary>
   public void UploadTo(string URL)
   {
     try {
       this.obj.UploadTo(nsoftware.core.Interop.StringValue.FromText(URL));
     }
     catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
   }


   #endregion

   #region Public Events

   /// <summary>
   /// Each event keeps a private delegate field, and handlers always receive this component as
   /// sender.
   /// </summary>
   public delegate void OnConnectedHandler(object sender, WebuploadConnectedEventArgs e);
   public event OnConnectedHandler OnConnected {
     // Synchronized locks on the component instance. Concurrent add and remove calls are therefore
     // serialized and cannot drop a handler while delegates are combined.
     [MethodImpl(MethodImplOptions.Synchronized)]
     add {onConnected += value;}
     [MethodImpl(MethodImplOptions.Synchronized)]
     remove {onConnected -= value;}
   }
   Webupload.OnConnectedHandler onConnected;
   public delegate void OnDisconnectedHandler(object sender, WebuploadDisconnectedEventArgs e);
   public event OnDisconnectedHandler OnDisconnected {
     [MethodImpl(MethodImplOptions.Synchronized)]
     add {onDisconnected += value;}
     [MethodImpl(MethodImplOptions.Synchronized)]
     remove {onDisconnected -= value;}
   }
   Webupload.OnDisconnectedHandler onDisconnected;
   public delegate void OnEndTransferHandler(object sender, WebuploadEndTransferEventArgs e);
   public event OnEndTransferHandler OnEndTransfer {
     [MethodImpl(MethodImplOptions.Synchronized)]
     add {onEndTransfer += value;}
     [MethodImpl(MethodImplOptions.Synchronized)]
     remove {onEndTransfer -= value;}
   }
   Webupload.OnEndTransferHandler onEndTransfer;
   public delegate void OnErrorHandler(object sender, WebuploadErrorEventArgs e);
   public event OnErrorHandler OnError {
     [MethodImpl(MethodImplOptions.Synchronized)]
     add {onError += value;}
     [MethodImpl(MethodImplOptions.Synchronized)]
     remove {onError -= value;}
   }
   Webupload.OnErrorHandler onError;
   public delegate void OnHeaderHandler(object sender, WebuploadHeaderEventArgs e);
   public event OnHeaderHandler OnHeader {
     [MethodImpl(MethodImplOptions.Synchronized)]
     add {onHeader += value;}
     [MethodImpl(MethodImplOptions.Synchronized)]
     remove {onHeader -= value;}
   }
   Webupload.OnHeaderHandler onHeader;
   public delegate void OnSetCookieHandler(object sender, WebuploadSetCookieEventArgs e);
   public event OnSetCookieHandler OnSetCookie {
     [MethodImpl(MethodImplOptions.Synchronized)]
     add {onSetCookie += value;}
     [MethodImpl(MethodImplOptions.Synchronized)]
     remove {onSetCookie -= value;}
   }
   Webupload.OnSetCookieHandler onSetCookie;
   public delegate void OnStartTransferHandler(object sender, WebuploadStartTransferEventArgs e);
   public event OnStartTransferHandler OnStartTransfer {
     [MethodImpl(MethodImplOptions.Synchronized)]
     add {onStartTransfer += value;}
     [MethodImpl(MethodImplOptions.Synchronized)]
     remove {onStartTransfer -= value;}
   }
   Webupload.OnStartTransferHandler onStartTransfer;
   public delegate void OnTransferHandler(object sender, WebuploadTransferEventArgs e);
   public event OnTransferHandler OnTransfer {
     [MethodImpl(MethodImplOptions.Synchronized)]
     add {onTransfer += value;}
     [MethodImpl(MethodImplOptions.Synchronized)]
     remove {onTransfer -= value;}
   }
   Webupload.OnTransferHandler onTransfer;
   public delegate void OnUploadProgressHandler(object sender, WebuploadUploadProgressEventArgs e);
   public event OnUploadProgressHandler OnUploadProgress {
     [MethodImpl(MethodImplOptions.Synchronized)]
     add {onUploadProgress += value;}
     [MethodImpl(MethodImplOptions.Synchronized)]
     remove {onUploadProgress -= value;}
   }
   Webupload.OnUploadProgressHandler onUploadProgress;


   #endregion

   /// <summary>
   /// Indexer over the uploader's cookie names. It holds no data of its own.
   /// </summary>
   public class CookieNameIndexer {

     private nsoftware.core.MultipartUploader obj;
     internal CookieNameIndexer(nsoftware.core.MultipartUploader obj) { this.obj = obj; }

     /// <summary>
     /// The index goes to the uploader unchanged. Any CoreException raised for that index is
     /// rethrown as IPWorksException.
     /// </summary>
     public string this[int index] { 
       get { 
         try {
           return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetCookieName(index)); 
         }
         catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
       }
       set {
         try {
           this.obj.SetCookieName(index, nsoftware.core.Interop.StringValue.FromText(value));
         }
         catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
       }
     }

   }

   /// <summary>
   /// Indexer over the uploader's cookie values. It uses the same index as CookieNameIndexer.
   /// </summary>
   public class CookieValueIndexer {

     private nsoftware.core.MultipartUploader obj;
     internal CookieValueIndexer(nsoftware.core.MultipartUploader obj) { this.obj = obj; }

     public string this[int index] { 
       get { 
         try {
           return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetCookieValue(index)); 
         }
         catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
       }
       set {
         try {
           this.obj.SetCookieValue(index, nsoftware.core.Interop.StringValue.FromText(value));
         }
         catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
       }
     }

   }

   /// <summary>
   /// Indexer over the uploader's per-file entries. It holds no data of its own.
   /// </summary>
   public class FileNamesIndexer {

     private nsoftware.core.MultipartUploader obj;
     internal FileNamesIndexer(nsoftware.core.MultipartUploader obj) { this.obj = obj; }

     public string this[int index] { 
       get { 
         try {
           return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetFileName(index)); 
         }
         catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
       }
       set {
         try {
           this.obj.SetFileName(index, nsoftware.core.Interop.StringValue.FromText(value));
         }
         catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
       }
     }

   }

   /// <summary>
   /// Indexer over the uploader's per-file entries. It uses the same index as FileNamesIndexer.
   /// </summary>
   public class FileVarNamesIndexer {

     private nsoftware.core.MultipartUploader obj;
     internal FileVarNamesIndexer(nsoftware.core.MultipartUploader obj) { this.obj = obj; }

     /// <summary>
     /// The HTTP variable name for the corresponding file being uploaded.
     /// </summary>
     public string this[int index] { 
       get { 
         try {
           return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetFileVarName(index)); 
         }
         catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
       }
       set {
         try {
           this.obj.SetFileVarName(index, nsoftware.core.Interop.StringValue.FromText(value));
         }
         catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
       }
     }

   }

   /// <summary>
   /// Indexer over the uploader's form-variable names. It holds no data of its own.
   /// </summary>
   public class FormVarNamesIndexer {

     private nsoftware.core.MultipartUploader obj;
     internal FormVarNamesIndexer(nsoftware.core.MultipartUploader obj) { this.obj = obj; }

     /// <summary>
     /// Array of the form variable names.
     /// </summary>
     public string this[int index] { 
       get { 
         try {
           return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetFieldName(index)); 
         }
         catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
       }
       set {
         try {
           this.obj.SetFieldName(index, nsoftware.core.Interop.StringValue.FromText(value));
         }
         catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
       }
     }

   }

   /// <summary>
   /// Indexer over the uploader's form-variable values.
   /// </summary>
   public class FormVarValuesIndexer {

     private nsoftware.core.MultipartUploader obj;
     internal FormVarValuesIndexer(nsoftware.core.MultipartUploader obj) { this.obj = obj; }

     /// <summary>
     /// Array of the form variable values.
     ///
     /// <para> This array, indexed the same as FormVarNames, contains the values associated with each form variable.
     /// </para>
     /// </summary>
     public string this[int index] { 
       get { 
         try {
           return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetFieldValue(index)); 
         }
         catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
       }
       set {
         try {
           this.obj.SetFieldValue(index, nsoftware.core.Interop.StringValue.FromText(value));
         }
         catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
       }
     }

   }

 }

 /// <summary>
 /// The fields are internal, so only this assembly fills them. Subscribers get read-only
 /// properties.
 /// </summary>
 public class WhoisErrorEventArgs : System.EventArgs
 {

   internal int _ErrorCode;
   public int ErrorCode {
     get { 
       return this._ErrorCode; 
     }
   }

   internal string _Description;
   public string Description {
     get { 
       return this._Description; 
     }
   }

 }
}
