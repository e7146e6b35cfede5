using System;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
/// <summary>
/// Describes one part of a message. PartId identifies it, Size is an int count, and Parameters
/// carries the content parameters as a single string.
/// </summary>
public class ImapMessagePartEventArgs : EventArgs {
	internal string _PartId;

  public string PartId {
    get {
      string retval = _PartId;
      return retval;
    }
  }

	internal int _Size;

  public int Size {
    get {
      int retval = _Size;
      return retval;
    }
  }

	internal string _ContentType;

  public string ContentType {
    get {
      string retval = _ContentType;
      return retval;
    }
  }

	internal string _Filename;

  public string Filename {
    get {
      string retval = _Filename;
      return retval;
    }
  }

	internal string _ContentEncoding;

  public string ContentEncoding {
    get {
      string retval = _ContentEncoding;
      return retval;
    }
  }

	internal string _Parameters;

  public string Parameters {
    get {
      string retval = _Parameters;
      return retval;
    }
  }

	internal string _MultipartMode;

  public string MultipartMode {
    get {
      string retval = _MultipartMode;
      return retval;
    }
  }

}
}
