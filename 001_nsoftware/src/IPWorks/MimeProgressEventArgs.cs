/*
 * Carries a completion percentage to progress event handlers; only this assembly sets it.
 */
using System;

namespace nsoftware.IPWorks {
public class MimeProgressEventArgs : System.EventArgs {
	
	internal int _PercentDone;
	public int PercentDone {
		get {
			return _PercentDone;
			}
	}
}
}
