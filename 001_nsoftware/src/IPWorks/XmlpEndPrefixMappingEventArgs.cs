using System;

namespace nsoftware.IPWorks {
  /// <summary>The event arguments class for the OnEndPrefixMapping event of Xmlp.</summary>
  public class XmlpEndPrefixMappingEventArgs : EventArgs {
    /// <summary>Returns the namespace prefix used in the XML parsed by the component.</summary>
    public string Prefix {
      get { return _Prefix; }
    }

    /// <summary>
    /// Set by Xmlp before OnEndPrefixMapping is raised; handlers can only read it.
    /// </summary>
    internal string _Prefix;
  }
}
