/*
 * Read-only event data for one message part: identifier, integer size, content type, file name,
 * content encoding, parameters and multipart mode. Structured values such as Parameters stay plain
 * strings, so handlers must parse them themselves; code inside the assembly sets the internal
 * fields, and handlers read them through get-only properties.
 */
using System;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
public class ImapMessagePartEventArgs : EventArgs {
	internal string _PartId;

  public string PartId {
    get {
      return _PartId;
    }
  }

	internal int _Size;

  public int Size {
    get {
      return _Size;
    }
  }

	internal string _ContentType;

  public string ContentType {
    get {
      return _ContentType;
    }
  }

	internal string _Filename;

  public string Filename {
    get {
      return _Filename;
    }
  }

	internal string _ContentEncoding;

  public string ContentEncoding {
    get {
      return _ContentEncoding;
    }
  }

	internal string _Parameters;

  public string Parameters {
    get {
      return _Parameters;
    }
  }

	internal string _MultipartMode;

  public string MultipartMode {
    get {
      return _MultipartMode;
    }
  }

}
}
