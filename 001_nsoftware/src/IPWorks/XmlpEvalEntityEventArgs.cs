using System;

namespace nsoftware.IPWorks {
  /// <summary>The event arguments class for the OnEvalEntity event of Xmlp.</summary>
  public class XmlpEvalEntityEventArgs : EventArgs {
    /// <summary>Returns the entity expression present in the XML data.</summary>
    public string Entity {
      get { return _Entity; }
    }

    /// <summary>The value to substitute in place of the specified expression.</summary>
    public string Value {
      // Holds the parser's proposed value when the handler starts.
      get { return _Value; }
      // This is the only writable event field. Whatever a handler leaves here goes back to the
      // parser as the substitution.
      set { _Value = value; }
    }

    internal string _Entity;
    internal string _Value;
  }
}
