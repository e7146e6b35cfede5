namespace nsoftware.IPWorks {
	/// <summary>
	/// In all the event data classes below, the fields are internal, so only code in this assembly
	/// fills them in. Handlers see read-only properties holding whatever values were set before the
	/// event was raised. Nothing is validated here.
	/// </summary>
	public class SoapConnectedEventArgs : System.EventArgs {
		public int StatusCode {
			get {
				int retVal = _StatusCode;
				return retVal;
			}
		}
		internal int _StatusCode;
		public string Description {
			get {
				string retVal = _Description;
				return retVal;
			}
		}
		internal string _Description;
	}
	/// <summary>
	/// Has the same shape as SoapConnectedEventArgs: a status code and a description.
	/// </summary>
	public class SoapDisconnectedEventArgs : System.EventArgs {
		public int StatusCode {
			get {
				int retVal = _StatusCode;
				return retVal;
			}
		}
		internal int _StatusCode;
		public string Description {
			get {
				string retVal = _Description;
				return retVal;
			}
		}
		internal string _Description;
	}

	/// <summary>
	/// Error code and description as supplied by the code that raises the event. They are not
	/// checked or mapped here.
	/// </summary>
	public class SoapErrorEventArgs : System.EventArgs {
		public int ErrorCode {
			get {
				int retVal = _ErrorCode;
				return retVal;
			}
		}
		internal int _ErrorCode;
		public string Description {
			get {
				string retVal = _Description;
				return retVal;
			}
		}
		internal string _Description;
	}

	/// <summary>
	/// Holds one header as a separate field name and value.
	/// </summary>
	public class SoapHeaderEventArgs : System.EventArgs {
		public string Field {
			get {
				string retVal = _Field;
				return retVal;
			}
		}
		internal string _Field;
		public string Value {
			get {
				string retVal = _Value;
				return retVal;
			}
		}
		internal string _Value;
	}

	/// <summary>
	/// Each cookie attribute is kept as given. Expires is a string, not a parsed date, so no date
	/// conversion happens here.
	/// </summary>
	public class SoapSetCookieEventArgs : System.EventArgs {
		public string Name {
			get {
				string retVal = _Name;
				return retVal;
			}
		}
		internal string _Name;
		public string Value {
			get {
				string retVal = _Value;
				return retVal;
			}
		}
		internal string _Value;
		public string Expires {
			get {
				string retVal = _Expires;
				return retVal;
			}
		}
		internal string _Expires;
		public string Domain {
			get {
				string retVal = _Domain;
				return retVal;
			}
		}
		internal string _Domain;
		public string Path {
			get {
				string retVal = _Path;
				return retVal;
			}
		}
		internal string _Path;
		public bool Secure {
			get {
				bool retVal = _Secure;
				return retVal;
			}
		}
		internal bool _Secure;
	}

	/// <summary>
	/// Holds a byte count as an int.
	/// </summary>
	public class SoapTransferEventArgs : System.EventArgs {
		public int BytesTransferred {
			get {
				int retVal = _BytesTransferred;
				return retVal;
			}
		}
		internal int _BytesTransferred;
	}

}
