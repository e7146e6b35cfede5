using System;

namespace nsoftware.IPWorks {
	/// <summary>Information about errors during a response from the server.</summary>
	public class NntpErrorEventArgs : System.EventArgs {
		/// <summary>The error code.</summary>
		public int ErrorCode { get { return _ErrorCode; } }

		/// <summary>A description of the error.</summary>
		public string Description { get { return _Description; } }

		/// <summary>
		/// Filled in before the error event is raised; handlers can only read them.
		/// </summary>
		internal int _ErrorCode;
		internal string _Description;
	}
}
