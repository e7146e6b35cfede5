/*
 * Wraps a ByteFrameDecoder in a .NET Component, exposing Telnet connection settings as properties
 * and turning the decoder's listener callbacks into public events. Each property setter and method
 * forwards to obj, converting strings with StringValue.FromText or TextCodec.EncodeText, and
 * re-throws any CoreException as IPWorksException. Data coming back arrives through the
 * IDecoderListener callbacks, which pack their arguments into event-args objects. Several setters
 * cast obj to SocksClient before calling it. The send-style properties (Command, the four option
 * properties, DataToSend, DoSubOption, UrgentData) act when set and read back a fixed 0, empty
 * string or empty array, so reading them never shows what was sent.
 */
using System.ComponentModel;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
public sealed partial class Telnet : Component, IDecoderListener {
 /// <summary>
 /// Static, so every Telnet instance shares this one lock, and license validation in constructors
 /// running at the same time happens one call at a time.
 /// </summary>
 private static readonly object licenseManagerLock = new object();
 /// <summary>
 /// Each delegate pairs with one public event below and with one IDecoderListener callback that
 /// raises it.
 /// </summary>
 public delegate void OnCommandHandler(object sender, TelnetCommandEventArgs e);
 public delegate void OnConnectedHandler(object sender, TelnetConnectedEventArgs e);
 public delegate void OnDataInHandler(object sender, TelnetDataInEventArgs e);
 public delegate void OnDisconnectedHandler(object sender, TelnetDisconnectedEventArgs e);
 public delegate void OnDoHandler(object sender, TelnetDoEventArgs e);
 public delegate void OnDontHandler(object sender, TelnetDontEventArgs e);
 public delegate void OnErrorHandler(object sender, TelnetErrorEventArgs e);
 public delegate void OnReadyToSendHandler(object sender, TelnetReadyToSendEventArgs e);
 public delegate void OnSubOptionHandler(object sender, TelnetSubOptionEventArgs e);
 public delegate void OnWillHandler(object sender, TelnetWillEventArgs e);
 public delegate void OnWontHandler(object sender, TelnetWontEventArgs e);
 public event OnCommandHandler OnCommand;
 public event OnConnectedHandler OnConnected;
 public event OnDataInHandler OnDataIn;
 public event OnDisconnectedHandler OnDisconnected;
 public event OnDoHandler OnDo;
 public event OnDontHandler OnDont;
 public event OnErrorHandler OnError;
 public event OnReadyToSendHandler OnReadyToSend;
 public event OnSubOptionHandler OnSubOption;
 public event OnWillHandler OnWill;
 public event OnWontHandler OnWont;

  /// <summary>
  /// Every listener callback returns early when no handler is attached, so no event arguments are built
  /// for events nobody observes.
  /// </summary>
  void IDecoderListener.OnCommand(int commandCode) {
    if (OnCommand == null) {
      return;
    }

    TelnetCommandEventArgs e = new TelnetCommandEventArgs();
    e._CommandCode = commandCode;
    // Invoke runs every attached handler on the thread that called this listener method, and a
    // handler's exception propagates back to that caller.
    OnCommand.Invoke(this, e);
  }

  void IDecoderListener.OnConnected(int statusCode, StringValue description) {
    if (OnConnected == null) {
      return;
    }

    TelnetConnectedEventArgs e = new TelnetConnectedEventArgs();
    e._StatusCode = statusCode;
    // The StringValue description is converted once here, so handlers receive a plain string.
    e._Description = StringValue.ToNativeString(description);
    OnConnected.Invoke(this, e);
  }

  void IDecoderListener.OnDataIn(byte[] text) {
    if (OnDataIn == null) {
      return;
    }

    TelnetDataInEventArgs e = new TelnetDataInEventArgs();
    // The array is stored by reference, so the handler sees the same array object the decoder
    // passed in.
    e._TextB = text;
    OnDataIn.Invoke(this, e);
  }

  void IDecoderListener.OnDisconnected(int statusCode, StringValue description) {
    if (OnDisconnected == null) {
      return;
    }

    TelnetDisconnectedEventArgs e = new TelnetDisconnectedEventArgs();
    e._StatusCode = statusCode;
    e._Description = StringValue.ToNativeString(description);
    OnDisconnected.Invoke(this, e);
  }

  void IDecoderListener.OnDo(int optionCode) {
    if (OnDo == null) {
      return;
    }

    TelnetDoEventArgs e = new TelnetDoEventArgs();
    e._OptionCode = optionCode;
    OnDo.Invoke(this, e);
  }

  void IDecoderListener.OnDont(int optionCode) {
    if (OnDont == null) {
      return;
    }

    TelnetDontEventArgs e = new TelnetDontEventArgs();
    e._OptionCode = optionCode;
    OnDont.Invoke(this, e);
  }

  /// <summary>
  /// Errors on this path reach the application only as this event, not as exceptions from the
  /// property setters.
  /// </summary>
  void IDecoderListener.OnError(int errorCode, StringValue description) {
    if (OnError == null) {
      return;
    }

    TelnetErrorEventArgs e = new TelnetErrorEventArgs();
    e._ErrorCode = errorCode;
    e._Description = StringValue.ToNativeString(description);
    OnError.Invoke(this, e);
  }

  /// <summary>
  /// The callback has no arguments, so the args object carries nothing beyond the sender.
  /// </summary>
  void IDecoderListener.OnReadyToSend() {
    if (OnReadyToSend == null) {
      return;
    }

    TelnetReadyToSendEventArgs e = new TelnetReadyToSendEventArgs();
    OnReadyToSend.Invoke(this, e);
  }

  void IDecoderListener.OnSubOption(byte[] subOption) {
    if (OnSubOption == null) {
      return;
    }

    TelnetSubOptionEventArgs e = new TelnetSubOptionEventArgs();
    // The array reference passes through unchanged; TelnetSubOptionEventArgs decodes it to text
    // only when SubOption is read.
    e._SubOptionB = subOption;
    OnSubOption.Invoke(this, e);
  }

  void IDecoderListener.OnWill(int optionCode) {
    if (OnWill == null) {
      return;
    }

    TelnetWillEventArgs e = new TelnetWillEventArgs();
    e._OptionCode = optionCode;
    OnWill.Invoke(this, e);
  }

  void IDecoderListener.OnWont(int optionCode) {
    if (OnWont == null) {
      return;
    }

    TelnetWontEventArgs e = new TelnetWontEventArgs();
    e._OptionCode = optionCode;
    OnWont.Invoke(this, e);
  }


 /// <summary>
 /// Disposes obj on every call, whatever the disposing flag, and then lets Component release its
 /// own resources.
 /// </summary>
 protected override void Dispose(bool disposing) {
   obj.Dispose();
   base.Dispose(disposing);
 }


 /// <summary>
 /// The single decoder that every property and method delegates to; the constructor creates it and
 /// Dispose releases it.
 /// </summary>
 internal ByteFrameDecoder obj;

 /// <summary>
 /// obj is created first, with this component as its listener, and only then is the license text
 /// validated under the shared lock.
 /// </summary>
 public Telnet(string runtimeLicense) {
   obj = new ByteFrameDecoder(this, new object());
   lock (licenseManagerLock) {
     nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
   }
 }

 /// <summary>
 /// Passes a null license string to the main constructor.
 /// </summary>
 public Telnet() : this((string)null) {
 }

 /// <summary>
 /// Always reads as an empty string, and the setter discards whatever is assigned.
 /// </summary>
 public string About {
   get { return ""; }
   set {
   }
 }

 /// <summary>
 /// This setter has no try block, so a CoreException from SetCharsetMode reaches the caller as is
 /// instead of as IPWorksException.
 /// </summary>
 public int CharsetMode {
   get {
     return obj.GetCharsetMode();}
   set {
     obj.SetCharsetMode(value);}
 }

 /**
  * Whether to accept data coming in from the server.
  */
 [DefaultValue(true)]
 public bool AcceptData {
   // DefaultValue attributes in this class only tell designers and serializers which value need
   // not be saved; the real starting value comes from obj.
   get {
     return obj.GetAcceptData();}
   set {
     try {
       ((SocksClient)obj).SetAcceptData(value);
     }
     catch(CoreException obje) {
       // Only CoreException is translated; any other exception type passes through unchanged, and
       // every wrapping catch in this class follows this pattern.
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * The number of bytes sent.
  */
 [DefaultValue(0)]
 public int BytesSent {
   get {
     return obj.GetBytesSent();}
 }

 [DefaultValue(0)]
 public int Command {
   // Reading always returns 0, while each assignment calls obj.SendCommand, so assigning the same
   // code twice sends it twice.
   get {
     return 0;}
   set {
     try {
       obj.SendCommand(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * Whether the component is connected.
  */
 [DefaultValue(false)]
 public bool Connected {
   get {
     return obj.IsConnected();}
   // The getter asks obj.IsConnected, so the value read back reflects obj's state, not the value
   // last assigned through OpenOrClose.
   set {
     try {
       ((SocksClient)obj).OpenOrClose(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /// <summary>
 /// The getter returns a new empty array on each read, and the setter hands the assigned bytes to
 /// WriteBytes through the SocksClient cast.
 /// </summary>
 public byte[] DataToSendB {
   get {
     return new byte[0];}
   set {
     try {
       ((SocksClient)obj).WriteBytes(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 public string DataToSend {
   get {
     return "";}
   set {
     // The text is encoded to bytes with TextCodec.EncodeText, then follows the same WriteBytes
     // path as DataToSendB.
     try {
       ((SocksClient)obj).WriteBytes(TextCodec.EncodeText(value));
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /// <summary>
 /// Sends only the slice starting at offset; for example, offset 2 and length 3 on a 10-byte array
 /// covers indexes 2, 3 and 4.
 /// </summary>
 public void SetDataToSend(byte[] value, int offset, int length) {
   try {
     obj.WriteRange(value, offset, length);
   }
   catch(CoreException obje) {
     throw new IPWorksException(obje);
   }
 }

 [DefaultValue(0)]
 public int DontOption {
   // DontOption, DoOption, WillOption and WontOption share one shape: the getter always returns 0,
   // and each assignment sends the code through the matching obj call.
   get {
     return 0;}
   set {
     try {
       obj.SendDontOption(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 [DefaultValue(0)]
 public int DoOption {
   get {
     return 0;}
   set {
     try {
       obj.SendDoOption(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /// <summary>
 /// The byte and string forms both end in SendDoSubOption; the string form is encoded with
 /// TextCodec first.
 /// </summary>
 public byte[] DoSubOptionB {
   get {
     return new byte[0];}
   set {
     try {
       obj.SendDoSubOption(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 public string DoSubOption {
   get {
     return "";}
   set {
     try {
       obj.SendDoSubOption(TextCodec.EncodeText(value));
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /// <summary>
 /// Passes the array, offset and length straight to SendDoSubOptionRange.
 /// </summary>
 public void SetDoSubOption(byte[] value, int offset, int length) {
   try {
     obj.SendDoSubOptionRange(value, offset, length);
   }
   catch(CoreException obje) {
     throw new IPWorksException(obje);
   }
 }

 /**
  * Data that is sent while connecting when a firewall is used.
  */
 public byte[] FirewallDataB {
   // Unlike the send-style properties, this one reads back the stored value through
   // obj.GetFirewallData.
   get {
     return obj.GetFirewallData();}
   set {
     try {
       ((SocksClient)obj).SetFirewallData(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * Data that is sent while connecting when a firewall is used.
  */
 public string FirewallData {
   get {
     // The stored bytes are decoded with TextCodec, so text survives a round trip through this
     // property only if the codec maps it to bytes and back unchanged.
     return TextCodec.DecodeText(obj.GetFirewallData());}
   set {
     try {
       ((SocksClient)obj).SetFirewallData(TextCodec.EncodeText(value));
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * Data that is sent while connecting when a firewall is used.
  */
 public void SetFirewallData(byte[] value, int offset, int length) {
   try {
     obj.SetFirewallDataRange(value, offset, length);
   }
   catch(CoreException obje) {
     throw new IPWorksException(obje);
   }
 }

 /**
  * The name or IP address of the firewall (optional).
  */
 [DefaultValue("")]
 public string FirewallHost {
   get {
     // Host, password and user all convert through StringValue: FromText when set, ToNativeString
     // when read.
     return StringValue.ToNativeString(obj.GetFirewallHost());}
   set {
     try {
       obj.SetFirewallHost(StringValue.FromText(value));
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * A password if authentication is to be used for the firewall.
  */
 [DefaultValue("")]
 public string FirewallPassword {
   get {
     return StringValue.ToNativeString(obj.GetFirewallPassword());}
   set {
     try {
       obj.SetFirewallPassword(StringValue.FromText(value));
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * The TCP port for the firewall (optional).
  */
 [DefaultValue(0)]
 public int FirewallPort {
   get {
     return obj.GetFirewallPort();}
   set {
     try {
       obj.SetFirewallPort(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * The type of firewall to connect through.
  */
 [DefaultValue(0)]
 public TelnetFirewallTypes FirewallType {
   get {
     // Casting between int and the enum does no range check, so an int from obj that matches no
     // TelnetFirewallTypes member still comes back as that number.
     return (TelnetFirewallTypes)obj.GetFirewallType();}
   set {
     try {
       obj.SetFirewallType((int)value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * A user name if authentication is to be used for the firewall.
  */
 [DefaultValue("")]
 public string FirewallUser {
   get {
     return StringValue.ToNativeString(obj.GetFirewallUser());}
   set {
     try {
       obj.SetFirewallUser(StringValue.FromText(value));
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * If set to true, KeepAlive packets will be sent periodically during a session.
  */
 [DefaultValue(false)]
 public bool KeepAlive {
   // The KeepAlive, Linger and AcceptData setters go through the SocksClient cast, while their
   // getters call obj directly.
   get {
     return obj.GetKeepAlive();}
   set {
     try {
       ((SocksClient)obj).SetKeepAlive(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * Whether linger is active on the socket.
  */
 [DefaultValue(true)]
 public bool Linger {
   get {
     return obj.GetLinger();}
   set {
     try {
       ((SocksClient)obj).SetLinger(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * The local host name or IP address.
  */
 [DefaultValue("")]
 public string LocalHost {
   get {
     return StringValue.ToNativeString(obj.GetLocalHost());}
   set {
     try {
       obj.SetLocalHost(StringValue.FromText(value));
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * The local port number.
  */
 [DefaultValue(0)]
 public int LocalPort {
   get {
     return obj.GetLocalPort();}
   set {
     try {
       obj.SetLocalPort(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * The name or IP address of the server.
  */
 [DefaultValue("")]
 public string RemoteHost {
   get {
     // RemoteHost and RemotePort read and write obj's destination host and port.
     return StringValue.ToNativeString(obj.GetDestinationHost());}
   set {
     try {
       obj.SetDestinationHost(StringValue.FromText(value));
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * The TCP port in the remote host to connect to.
  */
 [DefaultValue(23)]
 public int RemotePort {
   get {
     return obj.GetDestinationPort();}
   set {
     try {
       obj.SetDestinationPort(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /// <summary>
 /// Read-only; the handle is returned as a plain object, and its designer default is null.
 /// </summary>
 [DefaultValue((string)null)]
 public object SocketHandle {
   get {
     return obj.GetSocketHandle();}
 }

 /**
  * A timeout for the component.
  */
 [DefaultValue(0)]
 public int Timeout {
   get {
     return obj.GetTimeout();}
   set {
     try {
       obj.SetTimeout(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * Whether the component is being used in transparent mode.
  */
 [DefaultValue(false)]
 public bool Transparent {
   get {
     // Maps to obj's pass-through flag.
     return obj.IsPassThrough();}
   set {
     try {
       obj.SetPassThrough(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /// <summary>
 /// Follows the DataToSend pattern, but sends through SendUrgentData and SendUrgentDataRange.
 /// </summary>
 public byte[] UrgentDataB {
   get {
     return new byte[0];}
   set {
     try {
       obj.SendUrgentData(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 public string UrgentData {
   get {
     return "";}
   set {
     try {
       obj.SendUrgentData(TextCodec.EncodeText(value));
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 public void SetUrgentData(byte[] value, int offset, int length) {
   try {
     obj.SendUrgentDataRange(value, offset, length);
   }
   catch(CoreException obje) {
     throw new IPWorksException(obje);
   }
 }

 /**
  * The Telnet option offers sent to the Telnet server in transparent mode.
  */
 [DefaultValue(0)]
 public int WillOption {
   get {
     return 0;}
   set {
     try {
       obj.SendWillOption(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * The Telnet option refusals sent to the Telnet server in transparent mode.
  */
 [DefaultValue(0)]
 public int WontOption {
   get {
     return 0;}
   set {
     try {
       obj.SendWontOption(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * Connects to a Telnet server.
  */
 public void Connect(string host) {
   try {
     // The host argument is converted to a StringValue and passed straight to obj.Connect.
     obj.Connect(StringValue.FromText(host));
   }
   catch(CoreException obje) {
     throw new IPWorksException(obje);
   }
 }

 /**
  * Disconnects from the Telnet server.
  */
 public void Disconnect() {
   try {
     obj.Disconnect();
   }
   catch(CoreException obje) {
     throw new IPWorksException(obje);
   }
 }

 /**
  * Processes events from the internal event queue.
  */
 public void DoEvents() {
   try {
     obj.DoEvents();
   }
   catch(CoreException obje) {
     throw new IPWorksException(obje);
   }
 }

 /**
  * Sends the given string of data to the other side of a connection.
  */
 public void Send(byte[] text) {
   // Sends through SocksClient.SendBytes, a different call from the WriteBytes used by the
   // DataToSend setters.
   try {
     ((SocksClient)obj).SendBytes(text);
   }
   catch(CoreException obje) {
     throw new IPWorksException(obje);
   }
 }

}  // End of Telnet class.
}  // End of namespace.
