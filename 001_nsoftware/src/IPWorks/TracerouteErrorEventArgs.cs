/*
 * Read-only error code and description; because the fields are internal, only code in this
 * assembly can fill them.
 */
using System;

namespace nsoftware.IPWorks {
public class TracerouteErrorEventArgs : EventArgs {
  public int ErrorCode {
    get {
      return _ErrorCode;
    }
  }

  public string Description {
    get {
      return _Description;
    }
  }

  internal int _ErrorCode;
  internal string _Description;

}
}
