namespace nsoftware.IPWorks {
	using nsoftware.core.Interop;
	using System;

	/// <summary>
	/// Read-only outside the assembly; internal fields hold MessageId and DN.
	/// </summary>
	public class LdapSearchResultEventArgs : EventArgs {
		public int MessageId {
			get {
				int value = _MessageId;
				return value;
			}
		}
		internal int _MessageId;

		public string DN {
			get {
				string value = _DN;
				return value;
			}
		}
		internal string _DN;

	}
}
