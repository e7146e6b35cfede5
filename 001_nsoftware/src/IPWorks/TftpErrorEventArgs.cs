/*
 * Read-only event data holding the error code and description that Tftp's ITftpEventSink.OnError
 * fills in before raising OnError.
 */
using System;

namespace nsoftware.IPWorks {
public class TftpErrorEventArgs : EventArgs {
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
