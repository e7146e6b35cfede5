/*
 * Event argument types carry values from an FTP component's events to its handlers. Each class
 * keeps its data in internal fields, which only code in this assembly can assign, and exposes them
 * through get-only properties, so handlers can read the values but not change them.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using nsoftware.IPWorks;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
  public class FtpDirListEventArgs : EventArgs {
    internal string _DirEntry;
    internal string _FileName;
    internal bool _IsDir;
    internal int _FileSize;
    internal string _FileTime;

    public string DirEntry {
      get {
        return _DirEntry;
      }
    }
    public string FileName {
      get {
        return _FileName;
      }
    }
    public bool IsDir {
      get {
        return _IsDir;
      }
    }
    public int FileSize {
      get {
        return _FileSize;
      }
    }
    public string FileTime {
      get {
        return _FileTime;
      }
    }
  }

  public class FtpErrorEventArgs : EventArgs {
    internal int _ErrorCode;
    internal string _Description;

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
  }

  public class FtpPITrailEventArgs : EventArgs {
    internal int _Direction;
    internal string _Message;

    public int Direction {
      get {
        return _Direction;
      }
    }
    public string Message {
      get {
        return _Message;
      }
    }
  }

  /// <summary>
  /// Transfer data is stored only as raw bytes; the text form is derived from those bytes when
  /// asked for.
  /// </summary>
  public class FtpTransferEventArgs : EventArgs {
    internal int _BytesTransferred;
    internal byte[] _TextB;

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
    /// <summary>
    /// Decodes TextB afresh through the shared text codec on every read, so repeated reads redo the
    /// decoding instead of caching a string.
    /// </summary>
    public string Text {
      get {
        return nsoftware.core.Interop.TextCodec.DecodeText(TextB);
      }
    }
  }
}
