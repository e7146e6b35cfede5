/*
 * Error code and description of an error notice; the internal fields are set within the assembly
 * and only read outside it.
 */
namespace nsoftware.IPWorks {
	using nsoftware.core.Interop;
	using System;

	public class LdapErrorEventArgs : EventArgs {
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
