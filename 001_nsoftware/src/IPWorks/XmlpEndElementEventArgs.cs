using System;

namespace nsoftware.IPWorks {
  /// <summary>The event arguments class for the OnEndElement event of Xmlp.</summary>
  public class XmlpEndElementEventArgs : EventArgs {
    /// <summary>Returns the namespace URI of the element.</summary>
    public string Namespace {
      get { return _Namespace; }
    }

    /// <summary>Returns the local name of the element.</summary>
    public string Element {
      get { return _Element; }
    }

    /// <summary>Returns the qualified name of the element.</summary>
    public string QName {
      get { return _QName; }
    }

    /// <summary>Returns true if the element is empty.</summary>
    public bool IsEmpty {
      // Copied from the flag the parser passes with the end-element callback.
      get { return _IsEmpty; }
    }

    /// <summary>
    /// All four fields are filled by Xmlp before OnEndElement is raised, and handlers cannot change
    /// them.
    /// </summary>
    internal string _Namespace;
    internal string _Element;
    internal string _QName;
    internal bool _IsEmpty;
  }
}
