using System;

namespace nsoftware.IPWorks {
  /// <summary>The event arguments class for the OnStartPrefixMapping event of Xmlp.</summary>
  public class XmlpStartPrefixMappingEventArgs : EventArgs {
    /// <summary>Returns the namespace prefix used in the XML data.</summary>
    public string Prefix {
      get { return _Prefix; }
    }

    /// <summary>Returns the URI of the namespace.</summary>
    public string URI {
      get { return _URI; }
    }

    /// <summary>
    /// Prefix and URI arrive together in one callback, so a handler always sees the pair that was
    /// declared.
    /// </summary>
    internal string _Prefix;
    internal string _URI;
  }
}
