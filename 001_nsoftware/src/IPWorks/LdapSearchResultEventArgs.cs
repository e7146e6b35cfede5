/*
 * Message id and DN of one search result, stored in internal fields and exposed through read-only
 * properties.
 */
namespace nsoftware.IPWorks {
	using nsoftware.core.Interop;
	using System;

	public class LdapSearchResultEventArgs : EventArgs {
		public int MessageId {
			get {
				return _MessageId;
			}
		}
		internal int _MessageId;

		public string DN {
			get {
				return _DN;
			}
		}
		internal string _DN;

	}
}
