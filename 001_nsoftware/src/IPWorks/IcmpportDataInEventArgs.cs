/*
 * Carries one received ICMP message to event handlers: type, subtype, payload bytes, checksum and
 * source address. Each is read-only outside the assembly.
 */
using System;

namespace nsoftware.IPWorks {
  public class IcmpportDataInEventArgs : EventArgs {
    public int MessageType {
      get { return _MessageType; } 
    }
    internal int _MessageType;
    public int MessageSubType {
      get { return _MessageSubType; } 
    }
    internal int _MessageSubType;
    public byte[] MessageDataB {
      get { return _MessageDataB; } 
    }
    internal byte[] _MessageDataB;

    /// <summary>
    /// Decodes MessageDataB through TextCodec on every read; the result is not cached.
    /// </summary>
    public string MessageData {
      get { return nsoftware.core.Interop.TextCodec.DecodeText(MessageDataB); } 
    }
    public int Checksum {
      get { return _Checksum; } 
    }
    internal int _Checksum;

    public string SourceAddress {
      get { return _SourceAddress; } 
    }
    internal string _SourceAddress;

  }
}
