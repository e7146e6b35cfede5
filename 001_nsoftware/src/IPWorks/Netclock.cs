/*
 * Wraps a core TimeClient held in obj; GetTime and GetAndSetTime forward to the matching obj
 * methods, and failures come back as OnError events. TimeServer, TimePort, Timeout and LocalHost
 * configure obj, and ServerTime and LocalTime read back obj's UTC and local time text. Action is
 * written through obj.SetAction and read from obj.GetAction. Most setters and methods rethrow
 * CoreException as IPWorksException.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace nsoftware.IPWorks {
	/// <summary>The NetClock component is used to synchronize the system clock and get the time from the specified Time Server.</summary>
	public sealed partial class Netclock : System.ComponentModel.Component, nsoftware.core.IErrorListener {
		public delegate void OnErrorHandler (object sender, NetclockErrorEventArgs e);

		internal nsoftware.core.TimeClient obj;

		private OnErrorHandler errorHandler;

		private static readonly object licenseManagerLock = new object();

		public Netclock(string runtimeLicense) {
			// this is passed as the IErrorListener that obj reports errors to.
			obj = new nsoftware.core.TimeClient(this, new object());
			lock (licenseManagerLock) {
				nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
			}
		}

		public Netclock() : this((string)null) {
		}

		protected override void Dispose(bool disposing) {
			obj.Dispose();
			base.Dispose(disposing);
		}

		public string About {
			get { return ""; }
			set { }
		}

		public event OnErrorHandler OnError {
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { errorHandler += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { errorHandler -= value; }
		}

		/// <summary>
		/// Converts the code and the StringValue description into NetclockErrorEventArgs; with no
		/// subscribers, this class passes the error on to no one.
		/// </summary>
		void nsoftware.core.IErrorListener.OnError(int errorCode, nsoftware.core.Interop.StringValue description) {
			if (errorHandler != null) {
				NetclockErrorEventArgs args = new NetclockErrorEventArgs();
				args._ErrorCode = errorCode;
				args._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
				errorHandler(this, args);
			}
		}

		public int CharsetMode {
			get { return obj.GetCharsetMode(); }
			set { obj.SetCharsetMode(value); }
		}

		[DefaultValue(0)]
		public NetclockActions Action {
			get { return (NetclockActions) obj.GetAction(); }
			// Unlike in Mime and Netcode, the value is stored through obj.SetAction rather than
			// run through obj.Run.
			set {
				try {
					obj.SetAction((int) value);
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		[DefaultValue("")]
		public string LocalHost {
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
		public string LocalTime {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetLocalText()); }
		}

		[DefaultValue("")]
		public string ServerTime {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetUtcText()); }
		}

		[DefaultValue((string)null)]
		public object SocketHandle {
			get { return obj.GetSocket(); }
		}

		/// <summary>
		/// The DefaultValue of 10 is designer metadata; the actual value is whatever obj returns.
		/// </summary>
		[DefaultValue(10)]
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

		/// <summary>
		/// 37 is the port assigned to the Time Protocol; the attribute only guides designers and
		/// does not set obj's port.
		/// </summary>
		[DefaultValue(37)]
		public int TimePort {
			get { return obj.GetTimePort(); }
			set {
				try {
					obj.SetTimePort(value);
				} catch (nsoftware.core.CoreException ex) {
					throw new IPWorksException(ex);
				}
			}
		}

		[DefaultValue("128.118.25.3")]
		public string TimeServer {
			get { return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetHost()); }
			set {
				try {
					obj.SetHost(nsoftware.core.Interop.StringValue.FromText(value));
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

		public void GetAndSetTime() {
			try {
				obj.GetAndSetTime();
			} catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}

		public void GetTime() {
			try {
				obj.GetTime();
			} catch (nsoftware.core.CoreException ex) {
				throw new IPWorksException(ex);
			}
		}
	}
}
