namespace nsoftware.IPWorks {
	using nsoftware.core.Interop;
	using System;

	/// <summary>
	/// MessageId, DN, ResultCode and Description are public read-only. Internal fields let the
	/// assembly fill them before raising.
	/// </summary>
	public class LdapResultEventArgs : EventArgs {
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

		public int ResultCode {
			get {
				int value = _ResultCode;
				return value;
			}
		}
		internal int _ResultCode;

		public string Description {
			get {
				string value = _Description;
				return value;
			}
		}
		internal string _Description;

	}
}
