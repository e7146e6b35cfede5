/*
 * Carries the option code that Telnet's OnWill callback writes into the internal field before
 * raising the event.
 */
using System;

namespace nsoftware.IPWorks {
public class TelnetWillEventArgs : EventArgs {
  public int OptionCode {
    get {
      return _OptionCode;
    }
  }

  internal int _OptionCode;

}
}
