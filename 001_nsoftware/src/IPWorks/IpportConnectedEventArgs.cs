namespace nsoftware.IPWorks {
	using nsoftware.core.Interop;
	using System;

	/// <summary>
	/// Filled by Ipport before OnConnected is raised. Its public members are read-only.
	/// </summary>
	public class IpportConnectedEventArgs : EventArgs {
		public int StatusCode {
			get {
				int value = _StatusCode;
				return value;
			}
		}
		internal int _StatusCode;

		public string Description {
			get {
				string value = _Description;
				return value;
			}
		}
		internal string _Description;

	}
}
