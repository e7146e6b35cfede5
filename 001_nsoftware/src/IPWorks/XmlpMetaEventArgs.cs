using System;

namespace nsoftware.IPWorks {
  /// <summary>The event arguments class for the OnMeta event of Xmlp.</summary>
  public class XmlpMetaEventArgs : EventArgs {
    /// <summary>Returns the text reported with the OnMeta event.</summary>
    public string Text {
      get { return _Text; }
    }

    /// <summary>
    /// Set by Xmlp before OnMeta is raised; handlers can only read it.
    /// </summary>
    internal string _Text;
  }
}
