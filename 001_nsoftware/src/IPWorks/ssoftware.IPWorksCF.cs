using System;
using System.ComponentModel;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
public sealed partial class Soap : Component, nsoftware.core.ISoapListener {
	/// <summary>
	/// Each event gets its own delegate type so handlers receive the matching typed argument class
	/// instead of a plain EventArgs.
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
	/// Every property, method and indexer below forwards to this core client, so its state is the
	/// component's state. Nothing is cached on the wrapper side, and reading a property twice can
	/// give different results while a transfer is running.
	/// </summary>
	internal nsoftware.core.SoapClient obj;
	#region Properties

		public string About {
			get {
						string retVal = "";
						return retVal;
					}
			set {
			}
		}
		
		public int CharsetMode {
			get  {
					int retVal = obj.GetCharsetMode();
					return retVal;
				}
			set {
				obj.SetCharsetMode (value);

			}
		}
		
		
		/// <summary>
		/// DefaultValue only tells the designer which value need not be serialized. It does not
		/// assign anything, so the real starting value is whatever the core client reports.
		/// </summary>
		[DefaultValue(0)]
		public SoapActions Action {
			get  {
					SoapActions retVal = (SoapActions) (obj.GetActiveMethod());
					return retVal;
				}
			// Only CoreException is translated into IPWorksException, so callers can catch one
			// exception type for core failures. Any other exception thrown inside the try passes
			// through unchanged. The same pattern is repeated in every setter and method below.
			set {	try{
					obj.BeginMethod((int) value);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string ActionURI {
			get  {
					// Strings cross the core boundary through StringValue in both directions:
					// FromText on the way in and ToNativeString on the way out. Each read
					// therefore builds a new .NET string.
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.SoapAction());
					return retVal;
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
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.GetAuthHeader());
					return retVal;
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
					// Property getters have no try/catch, so a CoreException raised while reading
					// surfaces unwrapped. Only setters, methods and indexer accessors convert it.
					bool retVal = obj.IsConnected();
					return retVal;
				}

		}
		

		
		[DefaultValue("text/xml")]
		public string ContentType {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.GetContentType());
					return retVal;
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
					int retVal = obj.GetCookieCount();
					return retVal;
				}
			set {	try{
					// Assigning the count resizes the cookie list held by the core instead of just
					// recording a number. Indexed cookie access afterwards depends on the new
					// size.
					obj.ResizeCookies(value);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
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
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFaultActor());
					return retVal;
				}

		}
		
		
		[DefaultValue("")]
		public string FaultCode {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFaultCode());
					return retVal;
				}

		}
		
		
		[DefaultValue("")]
		public string FaultString {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFaultString());
					return retVal;
				}

		}
		
		
		/// <summary>
		/// This byte view and the FirewallData string view read and write the same extra-header
		/// store. Setting one changes what the other returns.
		/// </summary>
		public byte[] FirewallDataB {
			get  {
					byte[] retVal = obj.GetExtraHeaders();
					return retVal;
				}
			// The cast to SocksClient must succeed for the assignment to happen. An
			// InvalidCastException is not a CoreException and would not be wrapped.
			set {	try{
					((nsoftware.core.SocksClient) obj).SetExtraHeadersBytes(value);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		public string FirewallData {
			get  {
					// The bytes are decoded with TextCodec on every read, so text that does not
					// round-trip through that codec may differ from what FirewallDataB holds.
					string retVal = nsoftware.core.Interop.TextCodec.DecodeText((obj.GetExtraHeaders()));
					return retVal;
				}
			set {	try{
					((nsoftware.core.SocksClient) obj).SetExtraHeadersBytes(nsoftware.core.Interop.TextCodec.EncodeText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		/// <summary>
		/// Only the length bytes starting at offset are handed over, which lets a caller pass part
		/// of a larger buffer without copying it first. Bounds are left to the core call.
		/// </summary>
		public void SetFirewallData(byte[] value, int offset, int length) {			try{
					obj.SetExtraHeaders (value, offset, length);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}

		
		
		[DefaultValue("")]
		public string FirewallHost {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.GetProxyHost());
					return retVal;
				}
			set {	try{
					obj.SetProxyHost(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string FirewallPassword {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.GetPassword());
					return retVal;
				}
			set {	try{
					obj.SetPassword(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue(0)]
		public int FirewallPort {
			get  {
					int retVal = obj.GetProxyPort();
					return retVal;
				}
			set {	try{
					obj.SetProxyPort(value);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue(0)]
		public SoapFirewallTypes FirewallType {
			get  {
					SoapFirewallTypes retVal = (SoapFirewallTypes)(obj.GetProxyType());
					return retVal;
				}
			set {	try{
					// The enum is cast straight to int with no range check here. Any undefined
					// SoapFirewallTypes value reaches the core as its raw number.
					obj.SetProxyType((int) value);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string FirewallUser {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.GetUserName());
					return retVal;
				}
			set {	try{
					obj.SetUserName(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue(0)]
		public int Flags {
			get  {
					int retVal = obj.ReadNodeCount();
					return retVal;
				}
			set {	try{
					obj.MoveToNode(value);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string OtherHeaders {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.GetExtraHeaders2());
					return retVal;
				}
			set {	try{
					obj.SetExtraHeaders(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string LocalHost {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.ReadString());
					return retVal;
				}
			set {	try{
					obj.SendString(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		

		[DefaultValue("")]
		public string Method {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.MethodName());
					return retVal;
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
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.MethodNamespace());
					return retVal;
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
					int retVal = obj.AttributeCount();
					return retVal;
				}
			set {	try{
					obj.RemoveAttribute(value);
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
					int retVal = obj.ParamCount();
					return retVal;
				}
			set {	try{
					// Assigning the count resizes the core's parameter list, which is what the
					// ParamName, ParamValue and ParamAttr indexers address by position.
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
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.GetPassword3());
					return retVal;
				}
			set {	try{
					obj.SetPassword3(nsoftware.core.Interop.StringValue.FromText(value));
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
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.GetProxyAuth());
					return retVal;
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
					int retVal = obj.GetFullUrlPort();
					return retVal;
				}
			set {	try{
					obj.SetFullUrlPort(value);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string ProxyServer {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFullUrl());
					return retVal;
				}
			set {	try{
					obj.SetFullUrl(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string ReturnValue {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.GetReturnValue());
					return retVal;
				}

		}
		
		
		[DefaultValue("http://schemas.xmlsoap.org/soap/encoding/")]
		public string SOAPEncoding {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.EncodingStyle());
					return retVal;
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
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.Header());
					return retVal;
				}
			set {	try{
					obj.ExtractBody(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("")]
		public string SOAPPacket {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.GetRequestText2());
					return retVal;
				}
			set {	try{
					obj.SetRequestText(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		

		[DefaultValue(null)]
		public object SocketHandle {
			get  {
					object retVal = obj.Read();
					return retVal;
				}

		}
		
		
		[DefaultValue("")]
		public string StatusLine {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.GetStatusLine());
					return retVal;
				}

		}
		
		
		[DefaultValue(0)]
		public int Timeout {
			get  {
					int retVal = obj.GetTimeout();
					return retVal;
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
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.GetRawUrl());
					return retVal;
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
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.GetUserName3());
					return retVal;
				}
			set {	try{
					obj.SetUserName3(nsoftware.core.Interop.StringValue.FromText(value));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue("IP*Works! SOAP Component - www.vendor.example")]
		public string UserAgent {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.GetUserAgent());
					return retVal;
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
					SoapValueFormats retVal = (SoapValueFormats)(obj.SequenceNumber());
					return retVal;
				}
			set {	try{
					obj.SequenceNumber((int) value);
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}}

		}
		
		
		[DefaultValue(0)]
		public int XAttrCount {
			get  {
					int retVal = obj.NodeDepth();
					return retVal;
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
					int retVal = obj.ChildNodeCount();
					return retVal;
				}

		}
		
		
		[DefaultValue("")]
		public string XElement {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.ReadNodeText());
					return retVal;
				}

		}
		
		
		[DefaultValue("")]
		public string XNamespace {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.ReadNodeTail());
					return retVal;
				}

		}
		
		
		[DefaultValue("")]
		public string XParent {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.ReadNodeData());
					return retVal;
				}

		}
		
		
		[DefaultValue("")]
		public string XPath {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.ReadSelectedPath());
					return retVal;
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
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.ReadNodeKind());
					return retVal;
				}

		}
		
		
		[DefaultValue("")]
		public string XText {
			get  {
					string retVal = nsoftware.core.Interop.StringValue.ToNativeString(obj.ReadCurrentValue());
					return retVal;
				}

		}
		

		
		/// <summary>
		/// Both strings are converted before the core call. If the core rejects the pair, the
		/// CoreException comes back as IPWorksException.
		/// </summary>
		public void AddCookie(string cookieName, string cookieValue) {			try{
					obj.AddCookie(nsoftware.core.Interop.StringValue.FromText(cookieName),nsoftware.core.Interop.StringValue.FromText(cookieValue));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}

		
		/// <summary>
		/// The name and value are added as a single entry in the core's parameter list. ParamCount
		/// reflects the list as the core keeps it.
		/// </summary>
		public void AddParam(string paramName, string paramValue) {			try{
					obj.AddParameter(nsoftware.core.Interop.StringValue.FromText(paramName),nsoftware.core.Interop.StringValue.FromText(paramValue));
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}

		public void BuildPacket() {			try{
					obj.WriteEnvelope();
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}


		/// <summary>
		/// The index goes to the core unchanged, so range rules and failures come from there,
		/// wrapped as IPWorksException. Unlike plain property getters, this indexer's getter is
		/// wrapped as well.
		/// </summary>
		public class CookieNameIndexer {
			private nsoftware.core.SoapClient obj;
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
					obj.ReportHalfProgress();
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}

		
		public void EvalPacket() {			try{
					obj.ReadFault();
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}


		

		public void Interrupt() {			try{
					obj.Cancel();
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}




		public class NamespacesIndexer {
			private nsoftware.core.SoapClient obj;
			internal NamespacesIndexer(nsoftware.core.SoapClient obj) { this.obj = obj; }
			public string this[int index] {
				
				get { try{
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetAttributeValue(index));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
				set {	try{
						obj.SetAttributeValue(index, nsoftware.core.Interop.StringValue.FromText(value));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
			}
		}
		
		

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
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetAttributeName(index));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
				set {	try{
						obj.SetAttributeName(index, nsoftware.core.Interop.StringValue.FromText(value));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
			}
		}
		
		

		public void Reset() {			try{
					obj.EndMessage();
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}


		/// <summary>
		/// Read-only indexer: there is no setter, so assigning through XAttrName does not compile.
		/// </summary>
		public class XAttrNameIndexer {
			private nsoftware.core.SoapClient obj;
			internal XAttrNameIndexer(nsoftware.core.SoapClient obj) { this.obj = obj; }
			public string this[int index] {
				
				get { try{
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.ReadNodeValue(index));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
			}
		}
		
		

		public class XAttrNamespaceIndexer {
			private nsoftware.core.SoapClient obj;
			internal XAttrNamespaceIndexer(nsoftware.core.SoapClient obj) { this.obj = obj; }
			public string this[int index] {
				
				get { try{
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.ReadNodeName(index));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
			}
		}
		
		

		public class XAttrPrefixIndexer {
			private nsoftware.core.SoapClient obj;
			internal XAttrPrefixIndexer(nsoftware.core.SoapClient obj) { this.obj = obj; }
			public string this[int index] {
				
				get { try{
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.ReadNodeAttribute(index));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
			}
		}
		
		

		public class XAttrValueIndexer {
			private nsoftware.core.SoapClient obj;
			internal XAttrValueIndexer(nsoftware.core.SoapClient obj) { this.obj = obj; }
			public string this[int index] {
				
				get { try{
						return nsoftware.core.Interop.StringValue.ToNativeString(obj.ReadNodeChild(index));
					}
					catch (nsoftware.core.CoreException e) {
						throw new IPWorksException (e);
					}}
			}
		}
		
		


		public void SendPacket() {			try{
					obj.SendHeaders();
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}

		
		public void SendRequest() {			try{
					obj.StartMessage();
				}
				catch (nsoftware.core.CoreException e) {
					throw new IPWorksException (e);
				}
}

		#endregion
	#region Event Handling
	
		public event OnConnectedHandler OnConnected;
		public event OnDisconnectedHandler OnDisconnected;
		public event OnEndTransferHandler OnEndTransfer;
		public event OnErrorHandler OnError;
		public event OnHeaderHandler OnHeader;
		public event OnSetCookieHandler OnSetCookie;
		public event OnStartTransferHandler OnStartTransfer;
		public event OnTransferHandler OnTransfer;

	/// <summary>
	/// Explicit interface implementation: only code holding an ISoapListener reference can call
	/// this, which keeps the Fire methods off the component's public surface.
	/// </summary>
	void nsoftware.core.ISoapListener.a(int  statusCode, nsoftware.core.Interop.StringValue description){
		// The argument object and its string conversions are built only when at least one handler
		// is attached.
		if (OnConnected != null){
			SoapConnectedEventArgs e = new SoapConnectedEventArgs();
			e._StatusCode = statusCode;
			e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
			OnConnected(this, e);
		}
	}
	
	void nsoftware.core.ISoapListener.b(int  statusCode, nsoftware.core.Interop.StringValue description){
		if (OnDisconnected != null){
			SoapDisconnectedEventArgs e = new SoapDisconnectedEventArgs();
			e._StatusCode = statusCode;
			e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
			OnDisconnected(this, e);
		}
	}
	
	void nsoftware.core.ISoapListener.a(){
		if (OnEndTransfer != null){
			SoapEndTransferEventArgs e = new SoapEndTransferEventArgs();
			OnEndTransfer(this, e);
		}
	}
	
	void nsoftware.core.ISoapListener.c(int  errorCode, nsoftware.core.Interop.StringValue description){
		if (OnError != null){
			SoapErrorEventArgs e = new SoapErrorEventArgs();
			e._ErrorCode = errorCode;
			e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
			OnError(this, e);
		}
	}
	
	void nsoftware.core.ISoapListener.a(nsoftware.core.Interop.StringValue field, nsoftware.core.Interop.StringValue  value){
		if (OnHeader != null){
			SoapHeaderEventArgs e = new SoapHeaderEventArgs();
			e._Field = nsoftware.core.Interop.StringValue.ToNativeString(field);
			e._Value = nsoftware.core.Interop.StringValue.ToNativeString(value);
			OnHeader(this, e);
		}
	}
	
	/// <summary>
	/// All five strings are converted before the handler runs, so the handler sees plain .NET
	/// strings. The secure flag is passed through as received.
	/// </summary>
	void nsoftware.core.ISoapListener.a(nsoftware.core.Interop.StringValue name, nsoftware.core.Interop.StringValue  value, nsoftware.core.Interop.StringValue  expires, nsoftware.core.Interop.StringValue domain, nsoftware.core.Interop.StringValue  path, bool   secure){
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
	
	void nsoftware.core.ISoapListener.b(){
		if (OnStartTransfer != null){
			SoapStartTransferEventArgs e = new SoapStartTransferEventArgs();
			OnStartTransfer(this, e);
		}
	}
	
	/// <summary>
	/// The count is passed through as the core supplied it. No total or percentage is worked out
	/// here.
	/// </summary>
	void nsoftware.core.ISoapListener.a(int  bytesTransferred){
		if (OnTransfer != null){
			SoapTransferEventArgs e = new SoapTransferEventArgs();
			e._BytesTransferred = bytesTransferred;
			OnTransfer(this, e);
		}
	}
	

	#endregion
		/// <summary>
		/// Delegates to the constructor overload that takes a string, passing null.
		/// </summary>
		public Soap() : this((string) null) {
		}

		public Soap(string runtimeLicense) {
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
			lock (licenseManagerLock) {
				nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
			}
		}
		/// <summary>
		/// The core client is disposed first, then Component's own cleanup runs. This happens
		/// whether disposing is true or false.
		/// </summary>
		protected override void Dispose( bool disposing ) {
			obj.Dispose();
			base.Dispose(disposing);
		}
	
	/// <summary>
	/// Static, so every Soap instance shares the one lock object. It is created once by the type
	/// initializer before any instance exists.
	/// </summary>
	private static readonly object licenseManagerLock;
	static Soap() { licenseManagerLock = new object(); }
}



}
