/*
 * Exposes an LDAP client as a designer component by forwarding every property and method to one
 * core LdapConnection held in obj. The constructor creates that connection with this instance as
 * its event sink, builds four attribute indexers that share it, and then checks the license text
 * under a lock shared by all instances. The connection reports activity back through the explicit
 * ILdapEvents members, which turn native string values into .NET strings and raise the public
 * events only when a handler is attached. Most setters, the indexers and the methods catch
 * CoreException and rethrow it wrapped in the component's public exception type, so callers see
 * one exception family. Dispose releases the connection before the base component.
 */
using System;

using System.ComponentModel;
using nsoftware.IPWorks;

namespace nsoftware.IPWorks {
public sealed partial class Ldap : System.ComponentModel.Component, nsoftware.core.ILdapEvents {
	/// <summary>
	/// The single connection behind the whole component; every property, indexer and method reads
	/// or changes its state, so attribute slots, results and settings are shared across them.
	/// </summary>
	internal nsoftware.core.LdapConnection obj;

#region EventHandlers
	public delegate void OnErrorHandler(object sender, LdapErrorEventArgs e);
	public delegate void OnResultHandler(object sender, LdapResultEventArgs e);
	public delegate void OnSearchCompleteHandler(object sender, LdapSearchCompleteEventArgs e);
	public delegate void OnSearchResultHandler(object sender, LdapSearchResultEventArgs e);
#endregion

	/// <summary>
	/// The connection is created before the indexers because each indexer captures it in its
	/// constructor. The license check runs under the static lock so concurrent constructions
	/// perform it one at a time.
	/// </summary>
	public Ldap(string runtimeLicense) {
		obj = new nsoftware.core.LdapConnection(this, new object());
		_AttrModOp = new AttrModOpIndexer(obj);
		_AttrType = new AttrTypeIndexer(obj);
		_AttrValueB = new AttrValueBIndexer(obj);
		_AttrValue = new AttrValueIndexer(obj);
		lock (licenseManagerLock) {
			nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
		}
	}

	/// <summary>
	/// Passes null as the license text, so the parameterless form gets the same setup with no
	/// license string.
	/// </summary>
	public Ldap() : this((string)null) {
	}
	
	/// <summary>
	/// The connection is disposed whatever the disposing flag says, then the base component is
	/// disposed.
	/// </summary>
	protected override void Dispose(bool disposing) {
		obj.Dispose();
		base.Dispose(disposing);
	}
	
	public string About {
		get {
			return "";
		}
		set { } 
	}

	/// <summary>
	/// Static, so one lock object serves every Ldap instance; the static constructor creates it
	/// before any instance constructor can use it.
	/// </summary>
	private static readonly object licenseManagerLock;
	static Ldap() {
		licenseManagerLock = new object();
	}

	#region Events
	private OnErrorHandler onError;
	/// <summary>
	/// Synchronized on instance accessors locks the component instance, so concurrent subscribe and
	/// unsubscribe calls cannot lose a combined delegate.
	/// </summary>
	public event OnErrorHandler OnError {
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		add { onError += value; }
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		remove { onError -= value; }
	}
	/// <summary>
	/// Explicit interface implementation, so only code holding the component as ILdapEvents, such
	/// as the connection, can call it. No event args are built when nothing is subscribed.
	/// </summary>
	void nsoftware.core.ILdapEvents.OnError(int errorCode, nsoftware.core.Interop.StringValue description) {
		if (onError != null) {
			LdapErrorEventArgs e = new LdapErrorEventArgs();
			e._ErrorCode = errorCode;
			e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
			onError(this, e);
		}
	}

	private OnResultHandler onResult;
	public event OnResultHandler OnResult {
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		add { onResult += value; }
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		remove { onResult -= value; }
	}
	/// <summary>
	/// Converts both native string values before raising, so handlers see the DN and description as
	/// ordinary strings next to the message id and result code.
	/// </summary>
	void nsoftware.core.ILdapEvents.OnResult(int messageId, nsoftware.core.Interop.StringValue DN, int resultCode, nsoftware.core.Interop.StringValue description) {
		if (onResult != null) {
			LdapResultEventArgs e = new LdapResultEventArgs();
			e._MessageId = messageId;
			e._DN = nsoftware.core.Interop.StringValue.ToNativeString(DN);
			e._ResultCode = resultCode;
			e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
			onResult(this, e);
		}
	}

	private OnSearchCompleteHandler onSearchComplete;
	public event OnSearchCompleteHandler OnSearchComplete {
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		add { onSearchComplete += value; }
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		remove { onSearchComplete -= value; }
	}
	/// <summary>
	/// This event has the same shape as the OnResult callback above but its own handler list, so subscribing only to
	/// OnResult does not observe search completion.
	/// </summary>
	void nsoftware.core.ILdapEvents.OnSearchComplete(int messageId, nsoftware.core.Interop.StringValue DN, int resultCode, nsoftware.core.Interop.StringValue description) {
		if (onSearchComplete != null) {
			LdapSearchCompleteEventArgs e = new LdapSearchCompleteEventArgs();
			e._MessageId = messageId;
			e._DN = nsoftware.core.Interop.StringValue.ToNativeString(DN);
			e._ResultCode = resultCode;
			e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
			onSearchComplete(this, e);
		}
	}

	private OnSearchResultHandler onSearchResult;
	public event OnSearchResultHandler OnSearchResult {
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		add { onSearchResult += value; }
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		remove { onSearchResult -= value; }
	}
	/// <summary>
	/// Carries only the message id and entry DN; handlers get nothing else from the event args.
	/// </summary>
	void nsoftware.core.ILdapEvents.OnSearchResult(int messageId, nsoftware.core.Interop.StringValue DN) {
		if (onSearchResult != null) {
			LdapSearchResultEventArgs e = new LdapSearchResultEventArgs();
			e._MessageId = messageId;
			e._DN = nsoftware.core.Interop.StringValue.ToNativeString(DN);
			onSearchResult(this, e);
		}
	}

	#endregion

#region Indexers
	/// <summary>
	/// Unlike the other setters, this one is not wrapped, so a CoreException from the connection
	/// reaches the caller unchanged.
	/// </summary>
	public int CharsetMode {
		get {
			return obj.GetCharsetMode();
		}
		set {
			obj.SetCharsetMode(value);
		}
	}

	[DefaultValue(0)]
	public int AbandonMessageId {
		get {
			return obj.GetAbandonMessageId();
		}
		set {
			try {
				obj.SetAbandonMessageId(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(true)]
	public bool AcceptData {
		get {
			return obj.GetAcceptData();
		}
		set {
			try {
				obj.SetAcceptData(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	/// <summary>
	/// Reading returns the connection's active operation as the enum. Assigning does not store
	/// anything: it runs the operation whose number is the enum's integer value, with any failure
	/// wrapped.
	/// </summary>
	[DefaultValue(0)]
	public LdapActions Action {
		get {
			return (LdapActions) obj.GetActiveOperation();
		}
		set {
			try {
				obj.RunOperation((int) value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	/// <summary>
	/// Forwards the attribute count that the four indexers below are addressed against.
	/// </summary>
	[DefaultValue(0)]
	public int AttrCount {
		get {
			return obj.GetAttributeCount();
		}
		set {
			try {
				obj.SetAttributeCount(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	private AttrModOpIndexer _AttrModOp;
	/// <summary>
	/// The setter replaces the indexer object itself. Only code in this assembly can construct a
	/// new indexer, because the indexer constructor is internal.
	/// </summary>
	public AttrModOpIndexer AttrModOp {
		get {
			return _AttrModOp;
		}
		set {
			_AttrModOp = value;
		}
	}
	/// <summary>
	/// Passes the index straight to the connection without checking it here; any CoreException the
	/// connection raises for it is rewrapped. Mod-op values cross as int and are cast back to
	/// LdapAttrModOps on read.
	/// </summary>
	public class AttrModOpIndexer {
		private nsoftware.core.LdapConnection obj;
		internal AttrModOpIndexer(nsoftware.core.LdapConnection obj) { this.obj = obj; }
		public LdapAttrModOps this[int index] {
			get {
				try {
					return (LdapAttrModOps) obj.GetAttributeModOp(index);
				} catch(nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
			set {
				try {
					obj.SetAttributeModOp(index, (int) value);
				} catch(nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}
	}

	private AttrTypeIndexer _AttrType;
	public AttrTypeIndexer AttrType {
		get {
			return _AttrType;
		}
		set {
			_AttrType = value;
		}
	}
	public class AttrTypeIndexer {
		private nsoftware.core.LdapConnection obj;
		internal AttrTypeIndexer(nsoftware.core.LdapConnection obj) { this.obj = obj; }
		/// <summary>
		/// Attribute names are converted between .NET strings and native string values in both
		/// directions.
		/// </summary>
		public string this[int index] {
			get {
				try {
					return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetAttributeName(index));
				} catch(nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
			set {
				try {
					obj.SetAttributeName(index, nsoftware.core.Interop.StringValue.FromText(value));
				} catch(nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}
	}

	private AttrValueBIndexer _AttrValueB;
	public AttrValueBIndexer AttrValueB {
		get {
			return _AttrValueB;
		}
		set {
			_AttrValueB = value;
		}
	}
	public class AttrValueBIndexer {
		private nsoftware.core.LdapConnection obj;
		internal AttrValueBIndexer(nsoftware.core.LdapConnection obj) { this.obj = obj; }
		/// <summary>
		/// Reads and writes the same attribute value slot as AttrValue, as raw bytes with no text
		/// conversion.
		/// </summary>
		public byte[] this[int index] {
			get {
				try {
					return obj.GetAttributeValue(index);
				} catch(nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
			set {
				try {
					obj.SetAttributeValue(index, value);
				} catch(nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}
	}

	private AttrValueIndexer _AttrValue;
	public AttrValueIndexer AttrValue {
		get {
			return _AttrValue;
		}
		set {
			_AttrValue = value;
		}
	}
	public class AttrValueIndexer {
		private nsoftware.core.LdapConnection obj;
		internal AttrValueIndexer(nsoftware.core.LdapConnection obj) { this.obj = obj; }
		/// <summary>
		/// Uses the same slot as AttrValueB but runs it through TextCodec. Setting AttrValue[0] to
		/// "cn" therefore stores the encoded bytes of "cn", and AttrValueB[0] then returns those
		/// bytes.
		/// </summary>
		public string this[int index] {
			get {
				try {
					return nsoftware.core.Interop.TextCodec.DecodeText(obj.GetAttributeValue(index));
				} catch(nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
			set {
				try {
					obj.SetAttributeValue(index, nsoftware.core.Interop.TextCodec.EncodeText(value));
				} catch(nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}
	}

	/// <summary>
	/// Read-only; it reports the connection's state and cannot be assigned.
	/// </summary>
	[DefaultValue(false)]
	public bool Connected {
		get {
			return obj.IsConnected();
		}
	}

	[DefaultValue(true)]
	public bool DeleteOldRDN {
		get {
			return obj.GetDeleteOldRdn();
		}
		set {
			try {
				obj.SetDeleteOldRdn(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue("")]
	public string DN {
		get {
			return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetBaseDn());
		}
		set {
			try {
				obj.SetBaseDn(nsoftware.core.Interop.StringValue.FromText(value));
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	/// <summary>
	/// Shares one buffer with FirewallData: this form exposes the bytes, and FirewallData decodes
	/// and encodes them as text.
	/// </summary>
	public byte[] FirewallDataB {
		get {
			return obj.GetFirewallData();
		}
		set {
			try {
				((nsoftware.core.SocksClient) obj).SetFirewallData(value);
			} catch(nsoftware.core.CoreException ex) {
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
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	/// <summary>
	/// Sets the firewall data from a slice of value, starting at offset and taking length bytes,
	/// without copying the slice first here.
	/// </summary>
	public void SetFirewallData(byte[] value, int offset, int length) {
		try {
			 obj.SetFirewallDataRange(value, offset, length);
		} catch(nsoftware.core.CoreException ex) {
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
			} catch(nsoftware.core.CoreException ex) {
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
			} catch(nsoftware.core.CoreException ex) {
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
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(0)]
	public LdapFirewallTypes FirewallType {
		get {
			return (LdapFirewallTypes) obj.GetFirewallType();
		}
		set {
			try {
				obj.SetFirewallType((int) value);
			} catch(nsoftware.core.CoreException ex) {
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
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(2)]
	public int LDAPVersion {
		get {
			return obj.GetProtocolVersion();
		}
		set {
			try {
				obj.SetProtocolVersion(value);
			} catch(nsoftware.core.CoreException ex) {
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
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(1)]
	public int MessageId {
		get {
			return obj.GetNextMessageId();
		}
		set {
			try {
				obj.SetNextMessageId(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue("")]
	public string NewRDN {
		get {
			return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetNewRdn());
		}
		set {
			try {
				obj.SetNewRdn(nsoftware.core.Interop.StringValue.FromText(value));
			} catch(nsoftware.core.CoreException ex) {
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
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(0)]
	public int ResultCode {
		get {
			return obj.GetResultCode();
		}
	}

	[DefaultValue("")]
	public string ResultDescription {
		get {
			return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetDiagnosticMessage());
		}
	}

	[DefaultValue("")]
	public string ResultDN {
		get {
			return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetMatchedDn());
		}
	}

	[DefaultValue(0)]
	public LdapSearchDerefAliases SearchDerefAliases {
		get {
			return (LdapSearchDerefAliases) obj.GetDerefAliases();
		}
		set {
			try {
				obj.SetDerefAliases((int) value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue("")]
	public string SearchFilter {
		get {
			return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetSearchFilter());
		}
		set {
			try {
				obj.SetSearchFilter(nsoftware.core.Interop.StringValue.FromText(value));
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(true)]
	public bool SearchReturnValues {
		get {
			return obj.GetReturnValues();
		}
		set {
			try {
				obj.SetReturnValues(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(2)]
	public LdapSearchScopes SearchScope {
		get {
			return (LdapSearchScopes) obj.GetSearchScope();
		}
		set {
			try {
				obj.SetSearchScope((int) value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(0)]
	public int SearchSizeLimit {
		get {
			return obj.GetSizeLimit();
		}
		set {
			try {
				obj.SetSizeLimit(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(0)]
	public int SearchTimeLimit {
		get {
			return obj.GetTimeLimit();
		}
		set {
			try {
				obj.SetTimeLimit(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue("")]
	public string ServerName {
		get {
			return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetServerName());
		}
		set {
			try {
				obj.SetServerName(nsoftware.core.Interop.StringValue.FromText(value));
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(389)]
	public int ServerPort {
		get {
			return obj.GetServerPort();
		}
		set {
			try {
				obj.SetServerPort(value);
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

	[DefaultValue(null)]
	public object SocketHandle {
		get {
			return obj.GetSocketHandle();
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
			} catch(nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}

#endregion

#region Methods

	/// <summary>
	/// The action methods from here on all delegate one call to the connection and rewrap any
	/// CoreException. They act on the DN, attribute slots and other settings already set on the
	/// component.
	/// </summary>
	public void Abandon() {
		try {
			obj.Abandon();
		} catch(nsoftware.core.CoreException ex) {
			throw new IPWorksException(ex);
		}
	}

	public void Add() {
		try {
			obj.Add();
		} catch(nsoftware.core.CoreException ex) {
			throw new IPWorksException(ex);
		}
	}

	public void Bind() {
		try {
			obj.Bind();
		} catch(nsoftware.core.CoreException ex) {
			throw new IPWorksException(ex);
		}
	}

	public void Compare() {
		try {
			obj.Compare();
		} catch(nsoftware.core.CoreException ex) {
			throw new IPWorksException(ex);
		}
	}

	public void Delete() {
		try {
			obj.Delete();
		} catch(nsoftware.core.CoreException ex) {
			throw new IPWorksException(ex);
		}
	}

	/// <summary>
	/// Lets the connection process pending work, which is when the ILdapEvents callbacks above can
	/// fire.
	/// </summary>
	public void DoEvents() {
		try {
			 obj.DoEvents();
		} catch(nsoftware.core.CoreException ex) {
			throw new IPWorksException(ex);
		}
	}

	public void Modify() {
		try {
			obj.Modify();
		} catch(nsoftware.core.CoreException ex) {
			throw new IPWorksException(ex);
		}
	}

	/// <summary>
	/// Forwards to the connection's ModifyDn, using NewRDN and DeleteOldRDN as set on the
	/// component.
	/// </summary>
	public void ModifyRDN() {
		try {
			obj.ModifyDn();
		} catch(nsoftware.core.CoreException ex) {
			throw new IPWorksException(ex);
		}
	}

	public void Search() {
		try {
			obj.Search();
		} catch(nsoftware.core.CoreException ex) {
			throw new IPWorksException(ex);
		}
	}

	public void Unbind() {
		try {
			obj.Unbind();
		} catch(nsoftware.core.CoreException ex) {
			throw new IPWorksException(ex);
		}
	}
#endregion
}
}
