/*
 * Read-only error code and description for ICMP error handlers, set from within the assembly.
 */
using System;

namespace nsoftware.IPWorks {
  public class IcmpportErrorEventArgs : EventArgs {
    public int ErrorCode {
      get { return _ErrorCode; } 
    }
    internal int _ErrorCode;

    public string Description {
      get { return _Description; } 
    }
    internal string _Description;

  }
}
