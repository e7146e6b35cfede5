using System;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
/// <summary>
/// One mailbox from a listing; Separator is the hierarchy delimiter reported with it, and Flags its
/// attribute text.
/// </summary>
public class ImapMailboxListEventArgs : EventArgs {
	internal string _Mailbox;

  public string Mailbox {
    get {
      string retval = _Mailbox;
      return retval;
    }
  }

	internal string _Separator;

  public string Separator {
    get {
      string retval = _Separator;
      return retval;
    }
  }

	internal string _Flags;

  public string Flags {
    get {
      string retval = _Flags;
      return retval;
    }
  }

}
}
