using System;

namespace nsoftware.IPWorks {
  /// <summary>The event arguments class for the OnSpecialSection event of Xmlp.</summary>
  public class XmlpSpecialSectionEventArgs : EventArgs {
    /// <summary>Returns the name of the special section element.</summary>
    public string SectionId {
      get { string ret = _SectionId; return ret; }
    }

    /// <summary>Returns the text block within the special section.</summary>
    public string Text {
      get { string ret = _Text; return ret; }
    }

    /// <summary>
    /// Both fields are converted from the parser's values before OnSpecialSection is raised, and
    /// handlers cannot change them.
    /// </summary>
    internal string _SectionId;
    internal string _Text;
  }
}
