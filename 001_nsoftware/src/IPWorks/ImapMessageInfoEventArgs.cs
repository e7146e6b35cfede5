/*
 * Read-only event data for one message: identifier, subject, date, sender and flags as strings,
 * plus an integer size. Only code inside the assembly can assign the internal fields; handlers
 * read them through get-only properties.
 */
using System;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
public class ImapMessageInfoEventArgs : EventArgs {
	internal string _MessageId;

  public string MessageId {
    get {
      return _MessageId;
    }
  }

	internal string _Subject;

  public string Subject {
    get {
      return _Subject;
    }
  }

	internal string _MessageDate;

  public string MessageDate {
    get {
      return _MessageDate;
    }
  }

	internal string _From;

  public string From {
    get {
      return _From;
    }
  }

	internal string _Flags;

  public string Flags {
    get {
      return _Flags;
    }
  }

	internal int _Size;

  public int Size {
    get {
      return _Size;
    }
  }

}
}
