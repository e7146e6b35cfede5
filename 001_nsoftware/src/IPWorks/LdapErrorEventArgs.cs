namespace nsoftware.IPWorks {
	using nsoftware.core.Interop;
	using System;

	/// <summary>
	/// Read-only outside the assembly; internal fields are filled in before raising.
	/// </summary>
	public class LdapErrorEventArgs : EventArgs {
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
