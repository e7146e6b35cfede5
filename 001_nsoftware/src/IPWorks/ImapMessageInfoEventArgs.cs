using System;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
/// <summary>
/// Summary of one message. Every field is read-only to handlers and is set inside the assembly
/// before the event is raised; Size is held as an int.
/// </summary>
public class ImapMessageInfoEventArgs : EventArgs {
	internal string _MessageId;

  public string MessageId {
    get {
      string retval = _MessageId;
      return retval;
    }
  }

	internal string _Subject;

  public string Subject {
    get {
      string retval = _Subject;
      return retval;
    }
  }

	internal string _MessageDate;

  public string MessageDate {
    get {
      string retval = _MessageDate;
      return retval;
    }
  }

	internal string _From;

  public string From {
    get {
      string retval = _From;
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

	internal int _Size;

  public int Size {
    get {
      int retval = _Size;
      return retval;
    }
  }

}
}
