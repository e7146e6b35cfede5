/*
 * Error code and description of an error notice; only code in this assembly can set the internal
 * fields.
 */
namespace nsoftware.IPWorks {
	using nsoftware.core.Interop;
	using System;

	public class IpportErrorEventArgs : EventArgs {
		public int ErrorCode {
			get {
				return _ErrorCode;
			}
		}
		internal int _ErrorCode;

		public string Description {
			get {
				return _Description;
			}
		}
		internal string _Description;

	}
}
