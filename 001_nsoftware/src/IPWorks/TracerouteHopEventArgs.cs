/*
 * Per-hop data (hop number, host address and duration) exposed through read-only getters over
 * fields that only this assembly can set.
 */
using System;

namespace nsoftware.IPWorks {
public class TracerouteHopEventArgs : EventArgs {
  public int HopNumber {
    get {
      return _HopNumber;
    }
  }

  public string HostAddress {
    get {
      return _HostAddress;
    }
  }

  public int Duration {
    get {
      return _Duration;
    }
  }

  internal int _HopNumber;
  internal string _HostAddress;
  internal int _Duration;

}
}
