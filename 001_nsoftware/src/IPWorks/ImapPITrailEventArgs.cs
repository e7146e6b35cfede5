/*
 * Carries an integer Direction and a Message string to handlers; code inside the assembly sets the
 * internal fields, and handlers read them through get-only properties.
 */
using System;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
public class ImapPITrailEventArgs : EventArgs {
	internal int _Direction;

  public int Direction {
    get {
      return _Direction;
    }
  }

	internal string _Message;

  public string Message {
    get {
      return _Message;
    }
  }

}
}
