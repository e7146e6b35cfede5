/*
 * Carries a byte count and a data chunk from a transfer callback; Text decodes the bytes with
 * TextCodec on every read instead of caching the result.
 */
using System;
using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
public class TftpTransferEventArgs : EventArgs {
  public int BytesTransferred {
    get {
      return _BytesTransferred;
    }
  }

  public byte[] TextB {
    get {
      return _TextB;
    }
  }

  public string Text {
    get {
      return TextCodec.DecodeText(TextB);
    }
  }

  internal int _BytesTransferred;
  internal byte[] _TextB;

}
}
