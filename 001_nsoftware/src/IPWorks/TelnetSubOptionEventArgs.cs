/*
 * Holds a sub-option's raw bytes; SubOption decodes them with TextCodec on every read instead of
 * caching the text.
 */
using System;
using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
public class TelnetSubOptionEventArgs : EventArgs {
  public byte[] SubOptionB {
    get {
      return _SubOptionB;
    }
  }

  public string SubOption {
    get {
      return TextCodec.DecodeText(SubOptionB);
    }
  }

  internal byte[] _SubOptionB;

}
}
