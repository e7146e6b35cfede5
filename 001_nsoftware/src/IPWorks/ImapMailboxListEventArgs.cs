/*
 * Holds a mailbox name with its separator and flags as strings for handlers; code inside the
 * assembly sets the internal fields, and handlers read them through get-only properties.
 */
using System;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
public class ImapMailboxListEventArgs : EventArgs {
	internal string _Mailbox;

  public string Mailbox {
    get {
      return _Mailbox;
    }
  }

	internal string _Separator;

  public string Separator {
    get {
      return _Separator;
    }
  }

	internal string _Flags;

  public string Flags {
    get {
      return _Flags;
    }
  }

}
}
