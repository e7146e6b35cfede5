using System;

namespace nsoftware.IPWorks {
  /// <summary>The event arguments class for the OnError event of Xmlp.</summary>
  public class XmlpErrorEventArgs : EventArgs {
    /// <summary>Returns the error code.</summary>
    public int ErrorCode {
      get { return _ErrorCode; }
    }

    /// <summary>Returns a description of the reported error.</summary>
    public string Description {
      get { return _Description; }
    }

    /// <summary>
    /// The error code is passed through from the parser unchanged. Only the description is
    /// converted to a string.
    /// </summary>
    internal int _ErrorCode;
    internal string _Description;
  }
}
