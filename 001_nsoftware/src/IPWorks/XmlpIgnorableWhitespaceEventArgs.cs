using System;

namespace nsoftware.IPWorks {
  /// <summary>The event arguments class for the OnIgnorableWhitespace event of Xmlp.</summary>
  public class XmlpIgnorableWhitespaceEventArgs : EventArgs {
    /// <summary>Returns the whitespace content that will be ignored.</summary>
    public string Text {
      get { return _Text; }
    }

    /// <summary>
    /// Set by Xmlp before OnIgnorableWhitespace is raised; handlers can only read it.
    /// </summary>
    internal string _Text;
  }
}
