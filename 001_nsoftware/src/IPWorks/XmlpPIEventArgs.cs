using System;

namespace nsoftware.IPWorks {
  /// <summary>The event arguments class for the OnPI event of Xmlp.</summary>
  public class XmlpPIEventArgs : EventArgs {
    /// <summary>Returns the processing instruction in the XML parsed by the component.</summary>
    public string Text {
      get { return _Text; }
    }

    /// <summary>
    /// Set by Xmlp before OnPI is raised; handlers can only read it.
    /// </summary>
    internal string _Text;
  }
}
