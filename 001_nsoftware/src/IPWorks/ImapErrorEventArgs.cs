/*
 * Carries an error code and description to handlers; code inside the assembly sets the internal
 * fields, and handlers read them through get-only properties.
 */
using System;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
public class ImapErrorEventArgs : EventArgs {
	internal int _ErrorCode;

  public int ErrorCode {
    get {
      return _ErrorCode;
    }
  }

	internal string _Description;

  public string Description {
    get {
      return _Description;
    }
  }

}
}
