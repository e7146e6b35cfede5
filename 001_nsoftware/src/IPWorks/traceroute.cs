namespace nsoftware.IPWorks {
public sealed partial class Traceroute : System.ComponentModel.Component, nsoftware.core.ITracerouteEvents {
	/// <summary>
	/// Every property and method below forwards to this client, and Dispose releases it.
	/// </summary>
	internal nsoftware.core.TraceRouteClient obj;

	private static readonly object licenseManagerLock;
	public Traceroute(string runtimeLicense) {
		obj = new nsoftware.core.TraceRouteClient(this, new object());
		_HopHostAddress = new HopHostAddressIndexer(obj);
		_HopHostName = new HopHostNameIndexer(obj);
		_HopTime = new HopTimeIndexer(obj);
		lock (licenseManagerLock) {
			nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
		}
	}

	public Traceroute() : this(null) {
	
	}
	/// <summary>
	/// The client is released first, then the component base.
	/// </summary>
	protected override void Dispose(bool disposing) {
		obj.Dispose();
		base.Dispose(disposing);
	}

	/// <summary>
	///   Information about the component.
	/// </summary>
	public string About { 
		get {
			return ""; 
		}
		set { } 
	}
	#region Events
	public delegate void OnErrorHandler(object sender, TracerouteErrorEventArgs e);

	private OnErrorHandler _OnError;
	/// <summary>
	///   Information about errors during traceroute.
	/// </summary>
	public event OnErrorHandler OnError {
		// Synchronized locks on the instance, so concurrent add and remove calls cannot lose a
		// subscription.
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		add { _OnError += value;}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		remove {_OnError -= value;}
	}

	/// <summary>
	/// Event arguments are built only when a handler is attached, so an unsubscribed event skips
	/// the string conversion. The core StringValue becomes a .NET string before handlers run.
	/// </summary>
	void nsoftware.core.ITracerouteEvents.FireError(int errorCode, nsoftware.core.Interop.StringValue description) {
		if (_OnError != null) {
			TracerouteErrorEventArgs e = new TracerouteErrorEventArgs();
			e._ErrorCode = errorCode;
			e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
			_OnError(this, e);
		}

	}


	public delegate void OnHopHandler(object sender, TracerouteHopEventArgs e);

	private OnHopHandler _OnHop;
	/// <summary>
	///   Fired for each hop as the traceroute progresses as the host is determined.
	/// </summary>
	public event OnHopHandler OnHop {
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		add { _OnHop += value;}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		remove {_OnHop -= value;}
	}

	/// <summary>
	/// Duration is passed through unchanged; HopTime's summary gives its unit as milliseconds.
	/// </summary>
	void nsoftware.core.ITracerouteEvents.FireHop(int hopNumber, nsoftware.core.Interop.StringValue hostAddress, int duration) {
		if (_OnHop != null) {
			TracerouteHopEventArgs e = new TracerouteHopEventArgs();
			e._HopNumber = hopNumber;
			e._HostAddress = nsoftware.core.Interop.StringValue.ToNativeString(hostAddress);
			e._Duration = duration;
			_OnHop(this, e);
		}

	}


	public delegate void OnHopResolvedHandler(object sender, TracerouteHopResolvedEventArgs e);

	private OnHopResolvedHandler _OnHopResolved;
	/// <summary>
	///   Returns the name of the current hop when the name is resolved.
	/// </summary>
	public event OnHopResolvedHandler OnHopResolved {
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		add { _OnHopResolved += value;}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		remove {_OnHopResolved -= value;}
	}

	/// <summary>
	/// statusCode is forwarded as the core reports it; this layer does not interpret it.
	/// </summary>
	void nsoftware.core.ITracerouteEvents.FireHopResolved(int hopNumber, int statusCode, nsoftware.core.Interop.StringValue hopHostName) {
		if (_OnHopResolved != null) {
			TracerouteHopResolvedEventArgs e = new TracerouteHopResolvedEventArgs();
			e._HopNumber = hopNumber;
			e._StatusCode = statusCode;
			e._HopHostName = nsoftware.core.Interop.StringValue.ToNativeString(hopHostName);
			_OnHopResolved(this, e);
		}

	}


	#endregion
	#region Properties
	/// <summary>
	///   Sets the character set that will be used to convert the error descriptions.
	/// </summary>
	public int CharsetMode { 
		get {
			return obj.GetCharsetMode();
		}
		set {
			obj.SetCharsetMode(value);

		}
	}

	/// <summary>
	///   The number of hops returned.
	/// </summary>
	[System.ComponentModel.DefaultValue(0)]
	public int HopCount { 
		// Read-only; the value comes straight from the client on each read.
		get {
			return obj.GetCurrentHop();
		}
	}

	/// <summary>
	/// Each index read goes to the client, and any CoreException it throws is rethrown as
	/// IPWorksException.
	/// </summary>
	public class HopHostAddressIndexer {
		private nsoftware.core.TraceRouteClient obj;
		internal HopHostAddressIndexer(nsoftware.core.TraceRouteClient obj) { this.obj = obj; }
		public string this[int index] { 
			get {
				try {
					return obj.GetHopHost(index);
				} catch (nsoftware.core.CoreException e) {
					throw new IPWorksException(e);
				}
			}
		}
	}

	/// <summary>
	/// Reading returns whatever indexer instance was last assigned through the setter.
	/// </summary>
	private HopHostAddressIndexer _HopHostAddress;
	/// <summary>
	///   Returns the host address of the corresponding host along the route.
	/// </summary>
	public HopHostAddressIndexer HopHostAddress { 
		get {
			return _HopHostAddress;
		}
		set {
			_HopHostAddress = value;
		}
	}

	public class HopHostNameIndexer {
		private nsoftware.core.TraceRouteClient obj;
		internal HopHostNameIndexer(nsoftware.core.TraceRouteClient obj) { this.obj = obj; }
		public string this[int index] { 
			get {
				try {
					return obj.GetHopName(index);
				} catch (nsoftware.core.CoreException e) {
					throw new IPWorksException(e);
				}
			}
		}
	}

	private HopHostNameIndexer _HopHostName;
	/// <summary>
	///   When the OnHopResolved event is fired, the resolved name can be read from this property.
	/// </summary>
	public HopHostNameIndexer HopHostName { 
		get {
			return _HopHostName;
		}
		set {
			_HopHostName = value;
		}
	}

	/// <summary>
	///   The Time to live value that will be used on packets during the trace.
	/// </summary>
	[System.ComponentModel.DefaultValue(64)]
	public int HopLimit { 
		// DefaultValue only tells the designer when to serialize or reset; it does not set the
		// value, so it must match the client's own default.
		get {
			return obj.GetMaxTtl();
		}
		set {
			// CoreException is wrapped in IPWorksException so callers catch one exception type
			// from this component. Other exception types pass through unwrapped.
			try {
				obj.SetMaxTtl(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	public class HopTimeIndexer {
		private nsoftware.core.TraceRouteClient obj;
		internal HopTimeIndexer(nsoftware.core.TraceRouteClient obj) { this.obj = obj; }
		public int this[int index] { 
			get {
				try {
					return obj.GetHopTime(index);
				} catch (nsoftware.core.CoreException e) {
					throw new IPWorksException(e);
				}
			}
		}
	}

	private HopTimeIndexer _HopTime;
	/// <summary>
	///   Returns the amount of time for packets to come back from indicated host in milliseconds.
	/// </summary>
	public HopTimeIndexer HopTime { 
		get {
			return _HopTime;
		}
		set {
			_HopTime = value;
		}
	}

	/// <summary>
	///   The amount of time to wait for a response from a host along the route.
	/// </summary>
	[System.ComponentModel.DefaultValue(10)]
	public int HopTimeout { 
		get {
			return obj.GetTimeoutSeconds();
		}
		// The value is in seconds, since it goes through the client's seconds accessors.
		set {
			try {
				obj.SetTimeoutSeconds(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	/// <summary>
	///   The local host name or IP address of the network interface to trace on.
	/// </summary>
	[System.ComponentModel.DefaultValue("")]
	public string LocalHost { 
		get {
			return obj.GetLocalHost();
		}
		set {
			try {
				obj.SetLocalHost(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	/// <summary>
	///   Creates a level of Quality of Service (QoS) for any IP host sending and receiving data, while consuming the lowest possible amounts of the Internet Service Provider's (ISP) resources and budget.
	/// </summary>
	[System.ComponentModel.DefaultValue(0)]
	public int QOSFlags { 
		get {
			return obj.GetTypeOfService();
		}
		set {
			try {
				obj.SetTypeOfService(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	/// <summary>
	///   The host name or IP address to trace to.
	/// </summary>
	[System.ComponentModel.DefaultValue("")]
	public string RemoteHost { 
		get {
			return obj.GetRemoteHost();
		}
		set {
			try {
				obj.SetRemoteHost(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	/// <summary>
	///   If enabled, host names along the route will be resolved.
	/// </summary>
	[System.ComponentModel.DefaultValue(false)]
	public bool ResolveNames { 
		get {
			return obj.IsResolveNames();
		}
		set {
			try {
				obj.SetResolveNames(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}

	/// <summary>
	///   Returns the WinSock handle.
	/// </summary>
	[System.ComponentModel.DefaultValue(null)]
	public object SocketHandle { 
		get {
			// Returned as object and has no setter, so the handle cannot be replaced through this
			// component.
			return obj.GetSocket();
		}
	}

	/// <summary>
	///   A timeout for the component, in seconds.
	/// </summary>
	[System.ComponentModel.DefaultValue(60)]
	public int Timeout { 
		get {
			return obj.GetTimeout();
		}
		set {
			try {
				obj.SetTimeout(value);
				return;
			} catch (nsoftware.core.CoreException e) {
				throw new IPWorksException(e);
			}
		}
	}
	#endregion
	#region Methods
	/// <summary>
	///   Processes events from the internal message queue.
	/// </summary>
	public void DoEvents() {
		try {
			obj.DoEvents();
			return;
		} catch (nsoftware.core.CoreException e) {
			throw new IPWorksException(e);
		}
	}

	/// <summary>
	///   This method runs a traceroute against a given host.
	/// </summary>
	public void TraceTo(string host) {
		// host goes to the client exactly as given, with no null or empty check at this layer.
		try {
			obj.TraceHost(host);
			return;
		} catch (nsoftware.core.CoreException e) {
			throw new IPWorksException(e);
		}
	}
	#endregion
	/// <summary>
	/// The static constructor runs once per type before first use, so all instances share this one
	/// lock object.
	/// </summary>
	static Traceroute() {
		licenseManagerLock = new object();
	}
}

}
