/*
 * Read-only event data holding the error code and description that Telnet's
 * IDecoderListener.OnError fills in before raising OnError.
 */
using System;

namespace nsoftware.IPWorks {
public class TelnetErrorEventArgs : EventArgs {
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
