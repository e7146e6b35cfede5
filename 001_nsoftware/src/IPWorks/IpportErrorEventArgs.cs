namespace nsoftware.IPWorks {
	using nsoftware.core.Interop;
	using System;

	/// <summary>
	/// Filled by Ipport before OnError is raised. ErrorCode and Description are read-only.
	/// </summary>
	public class IpportErrorEventArgs : EventArgs {
		public int ErrorCode {
			get {
				int value = _ErrorCode;
				return value;
			}
		}
		internal int _ErrorCode;

		public string Description {
			get {
				string value = _Description;
				return value;
			}
		}
		internal string _Description;

	}
}
