/*
 * Message id, DN, result code and description of one result; the internal fields are written
 * inside the assembly and the properties only read them.
 */
namespace nsoftware.IPWorks {
	using nsoftware.core.Interop;
	using System;

	public class LdapResultEventArgs : EventArgs {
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

		public int ResultCode {
			get {
				return _ResultCode;
			}
		}
		internal int _ResultCode;

		public string Description {
			get {
				return _Description;
			}
		}
		internal string _Description;

	}
}
