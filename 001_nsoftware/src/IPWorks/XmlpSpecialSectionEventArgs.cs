using System;

namespace nsoftware.IPWorks {
  /// <summary>The event arguments class for the OnSpecialSection event of Xmlp.</summary>
  public class XmlpSpecialSectionEventArgs : EventArgs {
    /// <summary>Returns the name of the special section element.</summary>
    public string SectionId {
      get { return _SectionId; }
    }

    /// <summary>Returns the text block within the special section.</summary>
    public string Text {
      get { return _Text; }
    }

    /// <summary>
    /// Both fields are converted from the parser's values before OnSpecialSection is raised, and
    /// handlers cannot change them.
    /// </summary>
    internal string _SectionId;
    internal string _Text;
  }
}
