using System;
using System.ComponentModel;

namespace nsoftware.IPWorks {
	/// <summary>
	///   An error event is generated when an exception occurs.
	/// </summary>
	public class FilemailerErrorEventArgs:EventArgs {
		public int ErrorCode { 
			get { 
				return _ErrorCode; 
			} 
		}

		public string Description { 
			get { 
				return _Description; 
			} 
		}

		/// <summary>
		/// These are set internally before the event is raised. Handlers see them only through the
		/// read-only properties.
		/// </summary>
		internal int _ErrorCode;
		internal string _Description;
	}

	/// <summary>
	///   Carries the direction and text of a protocol trace message.
	/// </summary>
	public class FilemailerPITrailEventArgs:EventArgs {
		public int Direction { 
			get { 
				return _Direction; 
			} 
		}

		public string Message { 
			get { 
				return _Message; 
			} 
		}

		/// <summary>
		/// These are set internally before the event is raised. Handlers can only read them.
		/// </summary>
		internal int _Direction;
		internal string _Message;
	}

	/// <summary>
	///   Fired several times during the course of a transfer.
	/// </summary>
	public class FilemailerTransferEventArgs:EventArgs {
		public int BytesTransferred { 
			get { 
				return _BytesTransferred;
			} 
		}

		/// <summary>
		/// This is set internally before the event is raised. Handlers can only read it.
		/// </summary>
		internal int _BytesTransferred;
	}

}
