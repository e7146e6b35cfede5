/*
 * Wraps a core MxLookup held in obj to find the mail servers for an email address, relaying
 * results as OnResponse events and failures as OnError events. A lookup starts either through
 * Resolve, which calls obj.Lookup, or by assigning EmailAddress, which calls obj.SendQuery;
 * DoEvents forwards to obj.DoEvents. DNSServer, DNSPort, LocalHost, Timeout and RequestId are
 * forwarded to obj, while MailServer, Status and SocketHandle are read-only views of obj state.
 * Most setters and methods rethrow CoreException as IPWorksException.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace nsoftware.IPWorks {
	/// <summary>The Mx component is used to retrieve the mail servers for a given email address.</summary>
	public sealed partial class Mx : System.ComponentModel.Component, nsoftware.core.IDnsListener {
		public delegate void OnErrorHandler (object sender, MxErrorEventArgs e);
		public delegate void OnResponseHandler (object sender, MxResponseEventArgs e);

		/// <summary>
		/// Core lookup object, created with this as its listener so that it can call the
		/// IDnsListener methods below.
		/// </summary>
		internal nsoftware.core.MxLookup obj;

		private OnErrorHandler errorHandler;
		private OnResponseHandler responseHandler;

		/// <summary>
		/// Static and shared by all Mx instances, so license checks from separate components run
		/// one at a time.
		/// </summary>
		private static readonly object licenseManagerLock = new object();

		public Mx(string runtimeLicense) {
			obj = new nsoftware.core.MxLookup(this, new object());
			lock (licenseManagerLock) {
				nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
			}
		}

		public Mx() : this((string)null) {
		}

		protected override void Dispose(bool disposing) {
			obj.Dispose();
			base.Dispose(disposing);
		}

		public string About {
			get { return ""; }
			set { }
		}

		/// <summary>
		/// Accessors are synchronized on the instance, so concurrent subscriptions do not drop
		/// handlers.
		/// </summary>
		public event OnErrorHandler OnError {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { errorHandler += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { errorHandler -= value; }
		}

		public event OnResponseHandler OnResponse {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { responseHandler += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { responseHandler -= value; }
		}

		void nsoftware.core.IDnsListener.OnError(int errorCode, nsoftware.core.Interop.StringValue description) {
			if (errorHandler != null) {
				MxErrorEventArgs args = new MxErrorEventArgs();
				args._ErrorCode = errorCode;
				args._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
				errorHandler(this, args);
			}
		}

		/// <summary>
		/// Called by obj with a response; each StringValue is converted to a .NET string before the
		/// handler sees it, and with no subscribers the response is dropped.
		/// </summary>
		void nsoftware.core.IDnsListener.OnResponse(int requestId, nsoftware.core.Interop.StringValue domain, nsoftware.core.Interop.StringValue mailServer, int precedence, int timeToLive, int statusCode, nsoftware.core.Interop.StringValue description) {
			if (responseHandler != null) {
				MxResponseEventArgs args = new MxResponseEventArgs();
				args._RequestId = requestId;
				args._Domain = nsoftware.core.Interop.StringValue.ToNativeString(domain);
				args._MailServer = nsoftware.core.Interop.StringValue.ToNativeString(mailServer);
				args._Precedence = precedence;
				args._TimeToLive = timeToLive;
				args._StatusCode = statusCode;
				args._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
				responseHandler(this, args);
			}
		}

		public int CharsetMode {
			get { return obj.GetCharsetMode(); }
			set { obj.SetCharsetMode(value); }
		}

		/// <summary>
		/// DefaultValue only informs designers and serialization; 53 is the standard DNS port.
		/// </summary>
		[DefaultValue(53)]
		public int DNSPort {
			get { return obj.GetDnsPort(); }
			set {
				try {
					obj.SetDnsPort(value);
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		[DefaultValue("")]
		public string DNSServer {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetHost()); }
			set {
				try {
					obj.SetHost(nsoftware.core.Interop.StringValue.FromText(value));
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		[DefaultValue("")]
		public string EmailAddress {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetQueryName()); }
			// Setting this property sends a query through obj.SendQuery rather than just storing
			// the address, while the getter returns obj's query name.
			set {
				try {
					obj.SendQuery(nsoftware.core.Interop.StringValue.FromText(value));
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		[DefaultValue("")]
		public string LocalHost {
			// Returns obj's local host as a plain string; unlike most string properties here, it
			// needs no StringValue conversion.
			get { return obj.GetLocalHost(); }
			set {
				try {
					obj.SetLocalHost(value);
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		[DefaultValue("")]
		public string MailServer {
			// Read-only view of obj's mail host.
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetMailHost()); }
		}

		[DefaultValue(0)]
		public int RequestId {
			get { return obj.GetTransactionId(); }
			set {
				try {
					obj.SetTransactionId(value);
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		[DefaultValue((string)null)]
		public object SocketHandle {
			get { return obj.GetSocket(); }
		}

		[DefaultValue("")]
		public string Status {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetStatus()); }
		}

		[DefaultValue(0)]
		public int Timeout {
			get { return obj.GetTimeout(); }
			set {
				try {
					obj.SetTimeout(value);
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		public void DoEvents() {
			try {
				obj.DoEvents();
			} catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}

		/// <summary>
		/// Starts a lookup like setting EmailAddress does, but through obj.Lookup instead of
		/// obj.SendQuery.
		/// </summary>
		public void Resolve(string emailAddress) {
			try {
				obj.Lookup(nsoftware.core.Interop.StringValue.FromText(emailAddress));
			} catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
}
