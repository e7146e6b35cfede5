/*
 * Wraps a core SoapClient in a component that designers can show. Almost every property and method
 * forwards to the single obj instance, converting strings to and from the core's StringValue, and
 * the setters and methods turn each CoreException into an IPWorksException. The constructor builds
 * obj first, passing the component itself, then hands that same obj to every indexer object, so
 * the cookie, parameter, namespace and attribute lists all read and write the core's state. Calls
 * from the core arrive through the explicit ISoapListener methods, which build event-argument
 * objects only when a .NET handler is attached. Dispose releases obj before the base component.
 */
using System;
using System.ComponentModel;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
public sealed partial class Soap : Component, nsoftware.core.ISoapListener {
	/// <summary>
	/// Each handler receives the component as sender and an event-args object that the matching
	/// explicit ISoapListener method fills in.
	/// </summary>
	public delegate void OnConnectedHandler(object sender, SoapConnectedEventArgs e);
	public delegate void OnDisconnectedHandler(object sender, SoapDisconnectedEventArgs e);
	public delegate void OnEndTransferHandler(object sender, SoapEndTransferEventArgs e);
	public delegate void OnErrorHandler(object sender, SoapErrorEventArgs e);
	public delegate void OnHeaderHandler(object sender, SoapHeaderEventArgs e);
	public delegate void OnSetCookieHandler(object sender, SoapSetCookieEventArgs e);
	public delegate void OnStartTransferHandler(object sender, SoapStartTransferEventArgs e);
	public delegate void OnTransferHandler(object sender, SoapTransferEventArgs e);

	/// <summary>
	/// The one core client that every property, method and indexer forwards to. It is created in
	/// the constructor before any indexer, shared by reference with all of them, and disposed in
	/// Dispose.
	/// </summary>
	internal nsoftware.core.SoapClient obj;
	#region Properties

		public string About {
			get {
						return "";
					}
			set {
			}
		}
		
		public int CharsetMode {
			get  {
					// Getters of the component's own properties never catch CoreException, so a
					// failure while reading reaches the caller as a CoreException; only setters,
					// methods and indexer accessors convert it.
					return obj.GetCharsetMode();
				}
			// This is the one setter here that calls the core without a try/catch, so a
			// CoreException from SetCharsetMode also passes through unconverted.
			set {
				obj.SetCharsetMode (value);

			}
		}
		
		
		/// <summary>
		/// DefaultValue only tells designers and serializers which value counts as the default, for
		/// example whether to write the property out. The starting value itself is whatever the
		/// core client reports.
		/// </summary>
		[DefaultValue(0)]
		public SoapActions Action {
			get  {
					// The core's integer is cast straight to SoapActions. C# allows a number with
					// no named member, so an unknown value still comes back without an exception.
					return (SoapActions) (obj.GetActiveMethod());
				}
			set {	try{
					// The action is not stored here: the enum's integer goes to BeginMethod, and
					// the getter later reports whatever GetActiveMethod returns.
					obj.BeginMethod((int) value);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string ActionURI {
			get  {
					// SoapAction is one core name used both ways: with no argument it reads, with
					// one argument it writes.
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.SoapAction());
				}
			set {	try{
					obj.SoapAction(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string Authorization {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetAuthHeader());
				}
			set {	try{
					obj.SetAuthHeader(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue(false)]
		public bool Connected {
			get  {
					// Connected has no setter and no cache, so each read asks the core again
					// through IsConnected.
					return obj.IsConnected();
				}

		}
		

		
		[DefaultValue("text/xml")]
		public string ContentType {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetContentType());
				}
			set {	try{
					obj.SetContentType(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue(0)]
		public int CookieCount {
			get  {
					return obj.GetCookieCount();
				}
			set {	try{
					// Setting the count resizes the core cookie list through ResizeCookies instead
					// of storing a number here; CookieName and CookieValue read and write entries
					// of that list by index.
					obj.ResizeCookies(value);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		/// <summary>
		/// Filled once in the constructor with an indexer bound to obj. The other indexer fields
		/// below follow the same pattern.
		/// </summary>
		CookieNameIndexer _CookieName;
		public CookieNameIndexer CookieName {
			get { return _CookieName; }
			set { _CookieName = value; }
		}
		
		
		
		
		
		CookieValueIndexer _CookieValue;
		public CookieValueIndexer CookieValue {
			get { return _CookieValue; }
			set { _CookieValue = value; }
		}
		
		
		
		
		[DefaultValue("")]
		public string FaultActor {
			get  {
					// The three Fault properties have no setters, so this component offers no way
					// to change them; each read fetches the core's current value.
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFaultActor());
				}

		}
		
		
		[DefaultValue("")]
		public string FaultCode {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFaultCode());
				}

		}
		
		
		[DefaultValue("")]
		public string FaultString {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFaultString());
				}

		}
		
		
		/// <summary>
		/// Byte view of the firewall data. FirewallData is the text view of the same core value,
		/// run through TextCodec in each direction, so writing one changes what the other returns.
		/// </summary>
		public byte[] FirewallDataB {
			get  {
					return obj.GetFirewallData();
				}
			set {	try{
					((nsoftware.core.SocksClient) obj).SetFirewallData(value);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		public string FirewallData {
			get  {
					// Decoded on every read from the same bytes that FirewallDataB returns;
					// nothing is cached.
					return nsoftware.core.Interop.TextCodec.DecodeText((obj.GetFirewallData()));
				}
			set {	try{
					((nsoftware.core.SocksClient) obj).SetFirewallData(nsoftware.core.Interop.TextCodec.EncodeText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		/// <summary>
		/// Writes length bytes of value starting at offset, so a caller can pass part of a larger
		/// buffer. No bounds are checked here; offset and length reach SetFirewallDataRange
		/// unchanged.
		/// </summary>
		public void SetFirewallData(byte[] value, int offset, int length) {			try{
					obj.SetFirewallDataRange (value, offset, length);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}

		
		
		[DefaultValue("")]
		public string FirewallHost {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallHost());
				}
			set {	try{
					obj.SetFirewallHost(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string FirewallPassword {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallPassword());
				}
			set {	try{
					obj.SetFirewallPassword(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue(0)]
		public int FirewallPort {
			get  {
					return obj.GetFirewallPort();
				}
			set {	try{
					obj.SetFirewallPort(value);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue(0)]
		public SoapFirewallTypes FirewallType {
			get  {
					// Same unchecked integer-to-enum cast as Action; the setter sends the enum's
					// integer back to the core.
					return (SoapFirewallTypes)(obj.GetFirewallType());
				}
			set {	try{
					obj.SetFirewallType((int) value);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string FirewallUser {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallUser());
				}
			set {	try{
					obj.SetFirewallUser(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue(0)]
		public int Flags {
			get  {
					// A raw integer passed through unchanged; no bit is checked or masked in this
					// class.
					return obj.GetFlags();
				}
			set {	try{
					obj.SetFlags(value);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string OtherHeaders {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetOtherHeaders());
				}
			set {	try{
					obj.SetOtherHeaders(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string LocalHost {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetLocalHost());
				}
			set {	try{
					obj.SetLocalHost(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		

		[DefaultValue("")]
		public string Method {
			get  {
					// Like ActionURI, MethodName is a single core name for reading (no argument)
					// and writing (one argument); MethodURI below uses MethodNamespace the same
					// way.
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.MethodName());
				}
			set {	try{
					obj.MethodName(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string MethodURI {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.MethodNamespace());
				}
			set {	try{
					obj.MethodNamespace(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue(1)]
		public int NamespaceCount {
			get  {
					// Namespaces and Prefixes read and write namespace URIs and prefixes by index
					// through GetNamespaceUri and GetNamespacePrefix and their setters.
					return obj.GetNamespaceCount();
				}
			set {	try{
					obj.SetNamespaceCount(value);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		NamespacesIndexer _Namespaces;
		public NamespacesIndexer Namespaces {
			get { return _Namespaces; }
			set { _Namespaces = value; }
		}
		
		

		ParamAttrIndexer _ParamAttr;
		public ParamAttrIndexer ParamAttr {
			get { return _ParamAttr; }
			set { _ParamAttr = value; }
		}
		
		
		[DefaultValue(0)]
		public int ParamCount {
			get  {
					// Reads go through ParamCount() but writes go through ResizeParams, so
					// assigning a count resizes the core parameter list that ParamName, ParamValue
					// and ParamAttr address by index.
					return obj.ParamCount();
				}
			set {	try{
					obj.ResizeParams(value);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		ParamNameIndexer _ParamName;
		public ParamNameIndexer ParamName {
			get { return _ParamName; }
			set { _ParamName = value; }
		}
		
		

		ParamValueIndexer _ParamValue;
		public ParamValueIndexer ParamValue {
			get { return _ParamValue; }
			set { _ParamValue = value; }
		}
		
		
		[DefaultValue("")]
		public string Password {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetPassword());
				}
			set {	try{
					obj.SetPassword(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		PrefixesIndexer _Prefixes;
		public PrefixesIndexer Prefixes {
			get { return _Prefixes; }
			set { _Prefixes = value; }
		}
		
		
		[DefaultValue("")]
		public string ProxyAuthorization {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetProxyAuth());
				}
			set {	try{
					obj.SetProxyAuth(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue(80)]
		public int ProxyPort {
			get  {
					return obj.GetProxyPort();
				}
			set {	try{
					obj.SetProxyPort(value);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string ProxyServer {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetProxyServer());
				}
			set {	try{
					obj.SetProxyServer(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string ReturnValue {
			get  {
					// ReturnValue has no setter and is read fresh from the core each time.
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetReturnValue());
				}

		}
		
		
		[DefaultValue("http://schemas.xmlsoap.org/soap/encoding/")]
		public string SOAPEncoding {
			get  {
					// EncodingStyle is another single core name: no argument reads, one argument
					// writes.
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.EncodingStyle());
				}
			set {	try{
					obj.EncodingStyle(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string SOAPHeader {
			get  {
					// Unlike most pairs here, reading and writing use differently named core
					// calls, Header and SetHeader.
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.Header());
				}
			set {	try{
					obj.SetHeader(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string SOAPPacket {
			get  {
					// The whole packet text passes through as one string. BuildPacket, SendPacket
					// and EvalPacket are each one separate core call, and this class does not
					// sequence them itself.
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetSoapPacket());
				}
			set {	try{
					obj.SetSoapPacket(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		

		[DefaultValue(null)]
		public object SocketHandle {
			get  {
					// Returned as an object with no conversion. DefaultValue(null) only tells
					// designers that null is the default.
					return obj.GetSocketHandle();
				}

		}
		
		
		[DefaultValue("")]
		public string StatusLine {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetStatusLine());
				}

		}
		
		
		[DefaultValue(0)]
		public int Timeout {
			get  {
					// A plain int passed through; no range is checked here.
					return obj.GetTimeout();
				}
			set {	try{
					obj.SetTimeout(value);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string URL {
			get  {
					// URL uses the core's raw accessors GetRawUrl and SetRawUrl, with no parsing
					// in this class.
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetRawUrl());
				}
			set {	try{
					obj.SetRawUrl(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string User {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetUser());
				}
			set {	try{
					obj.SetUser(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		/// <summary>
		/// As with every DefaultValue here, designers treat the property as unchanged only when its
		/// current value equals this string exactly.
		/// </summary>
		[DefaultValue("IP*Works! SOAP Component - www.vendor.example")]
		public string UserAgent {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetUserAgent());
				}
			set {	try{
					obj.SetUserAgent(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue(0)]
		public SoapValueFormats ValueFormat {
			get  {
					// Same unchecked enum cast as Action and FirewallType.
					return (SoapValueFormats)(obj.GetValueFormat());
				}
			set {	try{
					obj.SetValueFormat((int) value);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue(0)]
		public int XAttrCount {
			get  {
					// XAttrCount is read-only, and the four XAttr indexers have getters only, so
					// none of the attribute data can be changed through this component.
					return obj.GetXAttrCount();
				}

		}
		
		
		XAttrNameIndexer _XAttrName;
		public XAttrNameIndexer XAttrName {
			get { return _XAttrName; }
			set { _XAttrName = value; }
		}
		
		

		XAttrNamespaceIndexer _XAttrNamespace;
		public XAttrNamespaceIndexer XAttrNamespace {
			get { return _XAttrNamespace; }
			set { _XAttrNamespace = value; }
		}
		
		

		XAttrPrefixIndexer _XAttrPrefix;
		public XAttrPrefixIndexer XAttrPrefix {
			get { return _XAttrPrefix; }
			set { _XAttrPrefix = value; }
		}
		
		

		XAttrValueIndexer _XAttrValue;
		public XAttrValueIndexer XAttrValue {
			get { return _XAttrValue; }
			set { _XAttrValue = value; }
		}
		
		
		[DefaultValue(0)]
		public int XChildren {
			get  {
					// Read from ChildNodeCount each time; nothing is cached.
					return obj.ChildNodeCount();
				}

		}
		
		
		[DefaultValue("")]
		public string XElement {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetXElement());
				}

		}
		
		
		[DefaultValue("")]
		public string XNamespace {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetXNamespace());
				}

		}
		
		
		[DefaultValue("")]
		public string XParent {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetXParent());
				}

		}
		
		
		[DefaultValue("")]
		public string XPath {
			get  {
					// Reads come back through ReadSelectedPath rather than echoing the last
					// assigned string, and writes pass the path to SelectNode.
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.ReadSelectedPath());
				}
			set {	try{
					obj.SelectNode(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string XPrefix {
			get  {
					// Filled from ReadNodeKind. XElement, XNamespace, XParent, XPrefix and XText
					// all lack setters.
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.ReadNodeKind());
				}

		}
		
		
		[DefaultValue("")]
		public string XText {
			get  {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.ReadCurrentValue());
				}

		}
		

		
		public void AddCookie(string cookieName, string cookieValue) {			try{
					// Both strings are converted with StringValue.FromText, then handed to the
					// core in a single AddCookie call.
					obj.AddCookie(nsoftware.core.Interop.StringValue.FromText(cookieName),nsoftware.core.Interop.StringValue.FromText(cookieValue));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}

		
		public void AddParam(string paramName, string paramValue) {			try{
					// Same shape as AddCookie, forwarding the name and value to AddParameter.
					obj.AddParameter(nsoftware.core.Interop.StringValue.FromText(paramName),nsoftware.core.Interop.StringValue.FromText(paramValue));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}

		public void BuildPacket() {			try{
					// BuildPacket corresponds to the core's WriteEnvelope call.
					obj.WriteEnvelope();
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}


		/// <summary>
		/// Gives CookieName its indexer syntax. this[index] goes straight to obj with the index
		/// unchanged, so no bounds check happens here, and each accessor turns a CoreException into
		/// an IPWorksException.
		/// </summary>
		public class CookieNameIndexer {
			private nsoftware.core.SoapClient obj;
			/// <summary>
			/// Internal constructor, so only code in this assembly can bind an indexer to a client.
			/// </summary>
			internal CookieNameIndexer(nsoftware.core.SoapClient obj) { this.obj = obj; }
			public string this[int index] {
				
				get { try{
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetCookieName(index));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
				set {	try{
						obj.SetCookieName(index, nsoftware.core.Interop.StringValue.FromText(value));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
			}
		}
		
		

		
		/// <summary>
		/// Same shape as CookieNameIndexer, but it reads and writes cookie values.
		/// </summary>
		public class CookieValueIndexer {
			private nsoftware.core.SoapClient obj;
			internal CookieValueIndexer(nsoftware.core.SoapClient obj) { this.obj = obj; }
			public string this[int index] {
				
				get { try{
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetCookieValue(index));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
				set {	try{
						obj.SetCookieValue(index, nsoftware.core.Interop.StringValue.FromText(value));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
			}
		}
		
		

		public void DoEvents() {			try{
					obj.DoEvents();
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}

		
		public void EvalPacket() {			try{
					obj.EvalPacket();
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}


		

		public void Interrupt() {			try{
					// Interrupt corresponds to the core's Cancel call.
					obj.Cancel();
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}




		/// <summary>
		/// Addresses namespace URIs by index; PrefixesIndexer does the same for prefixes with the
		/// matching core calls.
		/// </summary>
		public class NamespacesIndexer {
			private nsoftware.core.SoapClient obj;
			internal NamespacesIndexer(nsoftware.core.SoapClient obj) { this.obj = obj; }
			public string this[int index] {
				
				get { try{
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetNamespaceUri(index));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
				set {	try{
						obj.SetNamespaceUri(index, nsoftware.core.Interop.StringValue.FromText(value));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
			}
		}
		
		

		/// <summary>
		/// Reads and writes the attribute text of the parameter at index through GetParamAttribute
		/// and SetParamAttribute.
		/// </summary>
		public class ParamAttrIndexer {
			private nsoftware.core.SoapClient obj;
			internal ParamAttrIndexer(nsoftware.core.SoapClient obj) { this.obj = obj; }
			public string this[int index] {
				
				get { try{
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetParamAttribute(index));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
				set {	try{
						obj.SetParamAttribute(index, nsoftware.core.Interop.StringValue.FromText(value));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
			}
		}
		
		

		/// <summary>
		/// Reads and writes parameter names by index; the index is passed to the core unchanged.
		/// </summary>
		public class ParamNameIndexer {
			private nsoftware.core.SoapClient obj;
			internal ParamNameIndexer(nsoftware.core.SoapClient obj) { this.obj = obj; }
			public string this[int index] {
				
				get { try{
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetParamName(index));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
				set {	try{
						obj.SetParamName(index, nsoftware.core.Interop.StringValue.FromText(value));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
			}
		}
		
		

		/// <summary>
		/// Reads and writes parameter values by index, with the same wrapping as the other
		/// indexers.
		/// </summary>
		public class ParamValueIndexer {
			private nsoftware.core.SoapClient obj;
			internal ParamValueIndexer(nsoftware.core.SoapClient obj) { this.obj = obj; }
			public string this[int index] {
				
				get { try{
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetParamValue(index));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
				set {	try{
						obj.SetParamValue(index, nsoftware.core.Interop.StringValue.FromText(value));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
			}
		}
		
		

		public class PrefixesIndexer {
			private nsoftware.core.SoapClient obj;
			internal PrefixesIndexer(nsoftware.core.SoapClient obj) { this.obj = obj; }
			public string this[int index] {
				
				get { try{
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetNamespacePrefix(index));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
				set {	try{
						obj.SetNamespacePrefix(index, nsoftware.core.Interop.StringValue.FromText(value));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
			}
		}
		
		

		public void Reset() {			try{
					// Reset corresponds to the core's Clear call.
					obj.Clear();
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}


		/// <summary>
		/// Read-only indexer with no setter, so assigning XAttrName[i] fails at compile time.
		/// </summary>
		public class XAttrNameIndexer {
			private nsoftware.core.SoapClient obj;
			internal XAttrNameIndexer(nsoftware.core.SoapClient obj) { this.obj = obj; }
			public string this[int index] {
				
				get { try{
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetXAttrName(index));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
			}
		}
		
		

		/// <summary>
		/// Read-only, returning the namespace of the attribute at index from GetXAttrNamespace.
		/// </summary>
		public class XAttrNamespaceIndexer {
			private nsoftware.core.SoapClient obj;
			internal XAttrNamespaceIndexer(nsoftware.core.SoapClient obj) { this.obj = obj; }
			public string this[int index] {
				
				get { try{
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetXAttrNamespace(index));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
			}
		}
		
		

		/// <summary>
		/// Read-only, returning the prefix of the attribute at index from GetXAttrPrefix.
		/// </summary>
		public class XAttrPrefixIndexer {
			private nsoftware.core.SoapClient obj;
			internal XAttrPrefixIndexer(nsoftware.core.SoapClient obj) { this.obj = obj; }
			public string this[int index] {
				
				get { try{
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetXAttrPrefix(index));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
			}
		}
		
		

		/// <summary>
		/// Read-only, returning the value of the attribute at index from GetXAttrValue.
		/// </summary>
		public class XAttrValueIndexer {
			private nsoftware.core.SoapClient obj;
			internal XAttrValueIndexer(nsoftware.core.SoapClient obj) { this.obj = obj; }
			public string this[int index] {
				
				get { try{
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetXAttrValue(index));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
			}
		}
		
		


		public void SendPacket() {			try{
					// SendPacket and SendRequest below are separate core calls with matching
					// names; this class adds only exception conversion.
					obj.SendPacket();
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}

		
		public void SendRequest() {			try{
					obj.SendRequest();
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}

		#endregion
	#region Event Handling
	
		/// <summary>
		/// Each event stays null until a handler is added, and the listener methods below test
		/// exactly that before doing any work.
		/// </summary>
		public event OnConnectedHandler OnConnected;
		public event OnDisconnectedHandler OnDisconnected;
		public event OnEndTransferHandler OnEndTransfer;
		public event OnErrorHandler OnError;
		public event OnHeaderHandler OnHeader;
		public event OnSetCookieHandler OnSetCookie;
		public event OnStartTransferHandler OnStartTransfer;
		public event OnTransferHandler OnTransfer;

	/// <summary>
	/// As an explicit interface implementation, this callback is not part of Soap's public surface
	/// and is reachable only through an ISoapListener reference. With no subscriber, nothing is
	/// allocated and it returns.
	/// </summary>
	void nsoftware.core.ISoapListener.OnConnected(int  statusCode, nsoftware.core.Interop.StringValue description){
		if (OnConnected != null){
			SoapConnectedEventArgs e = new SoapConnectedEventArgs();
			e._StatusCode = statusCode;
			// Converted once here, so every handler sees the same .NET string.
			e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
			OnConnected(this, e);
		}
	}
	
	void nsoftware.core.ISoapListener.OnDisconnected(int  statusCode, nsoftware.core.Interop.StringValue description){
		if (OnDisconnected != null){
			SoapDisconnectedEventArgs e = new SoapDisconnectedEventArgs();
			e._StatusCode = statusCode;
			e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
			OnDisconnected(this, e);
		}
	}
	
	void nsoftware.core.ISoapListener.OnEndTransfer(){
		if (OnEndTransfer != null){
			// There is no data to copy, but an empty args object is still created so handlers keep
			// the usual signature.
			SoapEndTransferEventArgs e = new SoapEndTransferEventArgs();
			OnEndTransfer(this, e);
		}
	}
	
	void nsoftware.core.ISoapListener.OnError(int  errorCode, nsoftware.core.Interop.StringValue description){
		if (OnError != null){
			SoapErrorEventArgs e = new SoapErrorEventArgs();
			e._ErrorCode = errorCode;
			e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
			OnError(this, e);
		}
	}
	
	void nsoftware.core.ISoapListener.OnHeader(nsoftware.core.Interop.StringValue field, nsoftware.core.Interop.StringValue  value){
		if (OnHeader != null){
			SoapHeaderEventArgs e = new SoapHeaderEventArgs();
			e._Field = nsoftware.core.Interop.StringValue.ToNativeString(field);
			e._Value = nsoftware.core.Interop.StringValue.ToNativeString(value);
			OnHeader(this, e);
		}
	}
	
	/// <summary>
	/// The five StringValue arguments are converted while secure is copied as is. For example, a
	/// cookie with secure true yields five .NET strings and _Secure true.
	/// </summary>
	void nsoftware.core.ISoapListener.OnSetCookie(nsoftware.core.Interop.StringValue name, nsoftware.core.Interop.StringValue  value, nsoftware.core.Interop.StringValue  expires, nsoftware.core.Interop.StringValue domain, nsoftware.core.Interop.StringValue  path, bool   secure){
		if (OnSetCookie != null){
			SoapSetCookieEventArgs e = new SoapSetCookieEventArgs();
			e._Name = nsoftware.core.Interop.StringValue.ToNativeString(name);
			e._Value = nsoftware.core.Interop.StringValue.ToNativeString(value);
			e._Expires = nsoftware.core.Interop.StringValue.ToNativeString(expires);
			e._Domain = nsoftware.core.Interop.StringValue.ToNativeString(domain);
			e._Path = nsoftware.core.Interop.StringValue.ToNativeString(path);
			e._Secure = secure;
			OnSetCookie(this, e);
		}
	}
	
	void nsoftware.core.ISoapListener.OnStartTransfer(){
		if (OnStartTransfer != null){
			SoapStartTransferEventArgs e = new SoapStartTransferEventArgs();
			OnStartTransfer(this, e);
		}
	}
	
	void nsoftware.core.ISoapListener.OnTransfer(int  bytesTransferred){
		if (OnTransfer != null){
			SoapTransferEventArgs e = new SoapTransferEventArgs();
			// The int is copied exactly as received; no running total is kept here.
			e._BytesTransferred = bytesTransferred;
			OnTransfer(this, e);
		}
	}
	

	#endregion
		/// <summary>
		/// Chains to the licensed constructor with a null license string.
		/// </summary>
		public Soap() : this((string) null) {
		}

		public Soap(string runtimeLicense) {
			// obj must exist before the indexer lines below, because each indexer keeps this exact
			// reference.
			obj = new nsoftware.core.SoapClient(this, new object());
			_CookieName = new CookieNameIndexer(obj);
			_CookieValue = new CookieValueIndexer(obj);
			_Namespaces = new NamespacesIndexer(obj);
			_ParamAttr = new ParamAttrIndexer(obj);
			_ParamName = new ParamNameIndexer(obj);
			_ParamValue = new ParamValueIndexer(obj);
			_Prefixes = new PrefixesIndexer(obj);
			_XAttrName = new XAttrNameIndexer(obj);
			_XAttrNamespace = new XAttrNamespaceIndexer(obj);
			_XAttrPrefix = new XAttrPrefixIndexer(obj);
			_XAttrValue = new XAttrValueIndexer(obj);
			// The lock is shared by all Soap instances, so concurrent constructions validate one
			// at a time. The check runs only after obj and every indexer have been built.
			lock (licenseManagerLock) {
				nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
			}
		}
		protected override void Dispose( bool disposing ) {
			// obj is disposed whether or not disposing is true, and before Component's own Dispose
			// runs.
			obj.Dispose();
			base.Dispose(disposing);
		}
	
	/// <summary>
	/// Static, so one lock serves every instance. The static constructor assigns it before any
	/// instance constructor can use it.
	/// </summary>
	private static readonly object licenseManagerLock;
	static Soap() { licenseManagerLock = new object(); }
}



}
