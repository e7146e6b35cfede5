/*
 * Pairs a hop number with a status code and a resolved host name; the public getters read fields
 * that only this assembly can set.
 */
using System;

namespace nsoftware.IPWorks {
public class TracerouteHopResolvedEventArgs : EventArgs {
  public int HopNumber {
    get {
      return _HopNumber;
    }
  }

  public int StatusCode {
    get {
      return _StatusCode;
    }
  }

  public string HopHostName {
    get {
      return _HopHostName;
    }
  }

  internal int _HopNumber;
  internal int _StatusCode;
  internal string _HopHostName;

}
}
