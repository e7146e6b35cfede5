/*
 * Carries the Error, PITrail and Transfer event data for the Htmlmailer component. Each value sits
 * in an internal field that code in this assembly sets before raising the event, and handlers can
 * only read it through a getter.
 */
using System;

namespace nsoftware.IPWorks {
	/* Htmlmailer Error Event */
	public class HtmlmailerErrorEventArgs : System.EventArgs {

		internal int _ErrorCode;
		public int ErrorCode { get {
			return _ErrorCode; } }

		internal string _Description;
		public string Description { get {
			return _Description; } }
	}

	/* Htmlmailer PITrail Event */
	public class HtmlmailerPITrailEventArgs : System.EventArgs {

		internal int _Direction;
		public int Direction { get {
			return _Direction; } }

		internal string _Message;
		public string Message { get {
			return _Message; } }
	}

	/* Htmlmailer Transfer Event */
	public class HtmlmailerTransferEventArgs : System.EventArgs {

		/// <summary>
		/// Holds only the byte count; no data buffer is carried, unlike the text bytes passed to
		/// the Ftp transfer handler.
		/// </summary>
		internal int _BytesTransferred;
		public int BytesTransferred { get {
			return _BytesTransferred; } }
	}

}
