/*
 * Status code and description of a connect notice; internal fields filled in this assembly,
 * read-only to consumers.
 */
namespace nsoftware.IPWorks {
	using nsoftware.core.Interop;
	using System;

	public class IpportConnectedEventArgs : EventArgs {
		public int StatusCode {
			get {
				return _StatusCode;
			}
		}
		internal int _StatusCode;

		public string Description {
			get {
				return _Description;
			}
		}
		internal string _Description;

	}
}
