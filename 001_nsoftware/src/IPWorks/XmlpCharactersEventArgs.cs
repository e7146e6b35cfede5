using System;

namespace nsoftware.IPWorks {
  /// <summary>The event arguments class for the OnCharacters event of Xmlp.</summary>
  public class XmlpCharactersEventArgs : EventArgs {
    /// <summary>Returns a byte array representation of the Text parameter.</summary>
    public byte[] TextB {
      // Returns the stored array itself, not a copy, so a handler that changes its bytes changes
      // what every later read of TextB and Text sees.
      get { return _TextB; }
    }

    /// <summary>Returns the text content of the element, text node, or attribute node.</summary>
    public string Text {
      // Decodes TextB again on every read, so read it once into a local when the text is used more
      // than once.
      get { return nsoftware.core.Interop.TextCodec.DecodeText(TextB); }
    }

    internal byte[] _TextB;
  }
}
