using System;

namespace nsoftware.IPWorks {
	/// <summary>Information about a server's response to the resolution of an email address.</summary>
	public class MxResponseEventArgs : System.EventArgs {
		/// <summary>Id of the outgoing request.</summary>
		public int RequestId { get { return _RequestId; } }

		/// <summary>The domain in the resolved email address.</summary>
		public string Domain { get { return _Domain; } }

		/// <summary>The server name.</summary>
		public string MailServer { get { return _MailServer; } }

		/// <summary>The server priority for the domain.</summary>
		public int Precedence { get { return _Precedence; } }

		/// <summary>Seconds the server information should be cached.</summary>
		public int TimeToLive { get { return _TimeToLive; } }

		/// <summary>The Status Line code returned by the server.</summary>
		public int StatusCode { get { return _StatusCode; } }

		/// <summary>The Status Line description returned by the server.</summary>
		public string Description { get { return _Description; } }

		/// <summary>
		/// Copied from the core callback, with strings already converted, just before OnResponse is
		/// raised.
		/// </summary>
		internal int _RequestId;
		internal string _Domain;
		internal string _MailServer;
		internal int _Precedence;
		internal int _TimeToLive;
		internal int _StatusCode;
		internal string _Description;
	}
}
