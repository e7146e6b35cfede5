/*
 * Wraps a nsoftware.core.HostResolver in a designer component for host name, address and service
 * lookups. Setters such as HostAddress and HostName start lookups on the resolver instead of
 * storing the value, and the getters read results back from it, while ResolveAddress and
 * ResolveName return their answer directly. The resolver calls back through ConnectionListener2,
 * and those callbacks raise OnError and OnRequestComplete. A CoreException from a wrapped member
 * is rethrown as an IPWorksException that holds it.
 */
namespace nsoftware.IPWorks {
	using nsoftware.core.Interop;

	public sealed partial class Ipinfo : System.ComponentModel.Component, nsoftware.core.ConnectionListener2 {
		/// <summary>
		/// Built with this component as its listener, so the resolver's callbacks land in
		/// OnLookupError and OnLookupResult below; most properties and methods forward to it.
		/// </summary>
		internal nsoftware.core.HostResolver obj;
		private OnErrorHandler errorHandler;
		private OnRequestCompleteHandler requestCompleteHandler;
		public Ipinfo() : this((string)null) { }

		/// <summary>
		/// The resolver is created first, then the license text goes to ValidateLicenseText under a
		/// static lock shared by all instances, so concurrent constructors run that check one at a
		/// time; the parameterless constructor passes null.
		/// </summary>
		public Ipinfo(string runtimeLicense) {
			obj = new nsoftware.core.HostResolver(this, new object());
			lock (licenseManagerLock) {
				nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
			}
		}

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

		public delegate void OnErrorHandler(object sender, IpinfoErrorEventArgs e);
		public event OnErrorHandler OnError {
			// Synchronized makes add and remove lock this instance, so handlers attached or
			// removed from several threads do not overwrite each other's delegate updates.
			[System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add {
				errorHandler += value;
			}
			[System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove {
				errorHandler -= value;
			}
		}
		public delegate void OnRequestCompleteHandler(object sender, IpinfoRequestCompleteEventArgs e);
		public event OnRequestCompleteHandler OnRequestComplete {
			[System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			add {
				requestCompleteHandler += value;
			}
			[System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
			remove {
				requestCompleteHandler -= value;
			}
		}

		/// <summary>
		/// Converts the native description to a .NET string and raises OnError; with no handler
		/// attached the callback does nothing and the error is not recorded anywhere here.
		/// </summary>
		void nsoftware.core.ConnectionListener2.OnLookupError(int errorCode, nsoftware.core.Interop.StringValue description) {
			if (errorHandler != null) {
				IpinfoErrorEventArgs e = new IpinfoErrorEventArgs();
					e._ErrorCode = errorCode;
					e._Description = StringValue.ToNativeString(description);
				errorHandler(this, e);
			}
		}
		void nsoftware.core.ConnectionListener2.OnLookupResult(int requestId, int statusCode, nsoftware.core.Interop.StringValue description) {
			if (requestCompleteHandler != null) {
				IpinfoRequestCompleteEventArgs e = new IpinfoRequestCompleteEventArgs();
					e._RequestId = requestId;
					e._StatusCode = statusCode;
					e._Description = StringValue.ToNativeString(description);
				requestCompleteHandler(this, e);
			}
		}

		/// <summary>
		/// Unlike the other setters this one has no try/catch, so an exception from SetCharsetMode
		/// reaches the caller without IPWorksException wrapping.
		/// </summary>
		public int CharsetMode {
			get {
				return obj.GetCharsetMode();
			}
			set { obj.SetCharsetMode(value); }
		}

		[System.ComponentModel.DefaultValueAttribute("")]
		public string HostAddress {
			get {
				return obj.GetFirstAddress();
			}
			// Assigning does not store the address: it is passed to LookupHostName, and the getter
			// reads GetFirstAddress from the resolver, not the assigned value.
			set {
				try {
					obj.LookupHostName(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		[System.ComponentModel.DefaultValueAttribute("")]
		public string HostAliases {
			get {
				return obj.GetHostAliases();
			}
		}

		[System.ComponentModel.DefaultValueAttribute("")]
		public string HostName {
			get {
				return obj.GetHostName();
			}
			// Assigning a name runs LookupAddresses on it, while the getter reads GetHostName from
			// the resolver.
			set {
				try {
					obj.LookupAddresses(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		[System.ComponentModel.DefaultValueAttribute("")]
		public string LocalHost {
			get {
				return obj.GetLocalMachineName();
			}
		}

		[System.ComponentModel.DefaultValueAttribute("")]
		public string OtherAddresses {
			get {
				return obj.GetAllAddresses();
			}
		}

		[System.ComponentModel.DefaultValueAttribute(0)]
		public int PendingRequests {
			get {
				return obj.GetPendingCount();
			}
			// Assigning passes the value to TrimPending rather than storing a count; the getter
			// reports GetPendingCount.
			set {
				try {
					obj.TrimPending(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		[System.ComponentModel.DefaultValueAttribute(0)]
		public int RequestId {
			get {
				return obj.GetRequestId();
			}
		}

		[System.ComponentModel.DefaultValueAttribute("")]
		public string ServiceAliases {
			get {
				return obj.GetServiceAliases();
			}
		}

		[System.ComponentModel.DefaultValueAttribute("")]
		public string ServiceName {
			get {
				return obj.GetServiceName();
			}
			set {
				try {
					obj.SetServiceName(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		[System.ComponentModel.DefaultValueAttribute(0)]
		public int ServicePort {
			get {
				return obj.GetServicePort();
			}
			set {
				try {
					obj.SetServicePort(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		[System.ComponentModel.DefaultValueAttribute("")]
		public string ServiceProtocol {
			get {
				return obj.GetServiceProtocol();
			}
			set {
				try {
					obj.SetServiceProtocol(value);
				}
				catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
			}
		}

		public void DoEvents() {
			try { obj.ProcessEvents(); }
			catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
		}
		/// <summary>
		/// Returns the resolver's ResolveHostName result directly, unlike the HostAddress setter,
		/// which leaves its result in properties.
		/// </summary>
		public string ResolveAddress(string hostAddress) {
			try { return obj.ResolveHostName(hostAddress); }
			catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
		}
		public string ResolveName(string hostName) {
			try { return obj.ResolveAddresses(hostName); }
			catch (nsoftware.core.CoreException e) { throw new IPWorksException(e); }
		}

		/// <summary>
		/// Created once in the static constructor, so it exists before any instance constructor
		/// locks on it.
		/// </summary>
		private static readonly object licenseManagerLock;
		static Ipinfo() {
			licenseManagerLock = new object();
		}
	}
}
