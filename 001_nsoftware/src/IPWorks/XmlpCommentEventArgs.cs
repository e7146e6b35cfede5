using System;

namespace nsoftware.IPWorks {
  /// <summary>The event arguments class for the OnComment event of Xmlp.</summary>
  public class XmlpCommentEventArgs : EventArgs {
    /// <summary>Returns a comment in the XML parsed by the component.</summary>
    public string Text {
      get { return _Text; }
    }

    /// <summary>
    /// Set by Xmlp before OnComment is raised; handlers can only read it.
    /// </summary>
    internal string _Text;
  }
}
