/*
 * Carries an integer byte count and a text string to handlers; code inside the assembly sets the
 * internal fields, and handlers read them through get-only properties.
 */
using System;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
public class ImapTransferEventArgs : EventArgs {
	internal int _BytesTransferred;

  public int BytesTransferred {
    get {
      return _BytesTransferred;
    }
  }

	internal string _Text;

  public string Text {
    get {
      return _Text;
    }
  }

}
}
