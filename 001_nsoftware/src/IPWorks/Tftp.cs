/*
 * Wraps a TftpClient in a .NET Component. Its properties and methods forward to obj and re-throw
 * CoreException as IPWorksException, while the ITftpEventSink callbacks raise the four public
 * events and skip building arguments when no handler is attached. File names, server, port and
 * retry settings are read from and written to obj directly. GetFile, PutFile and Interrupt call
 * obj.Get, obj.Put and obj.Cancel, and assigning Action calls obj.Transfer with the enum's numeric
 * value.
 */
using System;
using System.ComponentModel;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
public sealed partial class Tftp : Component, ITftpEventSink {
 /// <summary>
 /// Static and shared by all Tftp instances, so license validation in their constructors runs one
 /// call at a time; it is a separate lock from Telnet's.
 /// </summary>
 private static readonly object licenseManagerLock = new object();
 public delegate void OnEndTransferHandler(object sender, TftpEndTransferEventArgs e);
 public delegate void OnErrorHandler(object sender, TftpErrorEventArgs e);
 public delegate void OnStartTransferHandler(object sender, TftpStartTransferEventArgs e);
 public delegate void OnTransferHandler(object sender, TftpTransferEventArgs e);
 public event OnEndTransferHandler OnEndTransfer;
 public event OnErrorHandler OnError;
 public event OnStartTransferHandler OnStartTransfer;
 public event OnTransferHandler OnTransfer;

  /// <summary>
  /// The start and end callbacks carry no data, so their args objects hold nothing beyond the
  /// sender.
  /// </summary>
  void ITftpEventSink.OnEndTransfer() {
    if (OnEndTransfer == null) {
      return;
    }

    TftpEndTransferEventArgs e = new TftpEndTransferEventArgs();
    OnEndTransfer.Invoke(this, e);
  }

  void ITftpEventSink.OnError(int errorCode, StringValue description) {
    if (OnError == null) {
      return;
    }

    TftpErrorEventArgs e = new TftpErrorEventArgs();
    e._ErrorCode = errorCode;
    // The StringValue description is converted once here, so handlers receive a plain string.
    e._Description = StringValue.ToNativeString(description);
    OnError.Invoke(this, e);
  }

  void ITftpEventSink.OnStartTransfer() {
    if (OnStartTransfer == null) {
      return;
    }

    TftpStartTransferEventArgs e = new TftpStartTransferEventArgs();
    OnStartTransfer.Invoke(this, e);
  }

  /// <summary>
  /// The count and array are stored as received; the array reference passes through, and
  /// TftpTransferEventArgs decodes it only when Text is read.
  /// </summary>
  void ITftpEventSink.OnTransfer(int bytesTransferred, byte[] text) {
    if (OnTransfer == null) {
      return;
    }

    TftpTransferEventArgs e = new TftpTransferEventArgs();
    e._BytesTransferred = bytesTransferred;
    e._TextB = text;
    OnTransfer.Invoke(this, e);
  }


 /// <summary>
 /// Disposes obj on every call, whatever the disposing flag, before Component's own cleanup.
 /// </summary>
 protected override void Dispose(bool disposing) {
   obj.Dispose();
   base.Dispose(disposing);
 }


 internal TftpClient obj;

 /// <summary>
 /// obj is created first, with this component as its event sink, and then the license is validated
 /// under the shared lock.
 /// </summary>
 public Tftp(string runtimeLicense) {
   obj = new TftpClient(this, new object());
   lock (licenseManagerLock) {
     nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
   }
 }

 public Tftp() : this((string)null) {
 }

 public string About {
   get { return ""; }
   set {
   }
 }

 /// <summary>
 /// This setter has no try block, so a CoreException from SetCharsetMode is not wrapped as
 /// IPWorksException.
 /// </summary>
 public int CharsetMode {
   get {
     return obj.GetCharsetMode();}
   set {
     obj.SetCharsetMode(value);}
 }

 /**
  * The current action taking place.
  */
 [DefaultValue(0)]
 public TftpActions Action {
   get {
     // The getter reads obj.CurrentMode while the setter calls obj.Transfer, so the value read
     // back comes from obj and need not equal the value last assigned.
     return (TftpActions)obj.CurrentMode();}
   set {
     try {
       obj.Transfer((int)value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * The local file.
  */
 [DefaultValue("")]
 public string LocalFile {
   get {
     return StringValue.ToNativeString(obj.GetLocalFileName());}
   set {
     try {
       obj.SetLocalFileName(StringValue.FromText(value));
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * The local interface information.
  */
 [DefaultValue("")]
 public string LocalHost {
   get {
     // Unlike the other string properties here, LocalHost passes the raw string to obj with no
     // StringValue conversion.
     return obj.GetLocalHost();}
   set {
     try {
       obj.SetLocalHost(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * The maximum number of retransmits to allow before generating an error.
  */
 [DefaultValue(3)]
 public int MaxRetransmits {
   get {
     // Maps to obj's retry count.
     return obj.GetRetries();}
   set {
     try {
       obj.SetRetries(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * The remote file.
  */
 [DefaultValue("")]
 public string RemoteFile {
   get {
     return StringValue.ToNativeString(obj.GetRemoteFileName());}
   set {
     try {
       obj.SetRemoteFileName(StringValue.FromText(value));
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * The time between retransmits.
  */
 [DefaultValue(5)]
 public int RetransmitTimeout {
   get {
     return obj.GetRetransmitTimeout();}
   set {
     try {
       obj.SetRetransmitTimeout(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 [DefaultValue((string)null)]
 public object SocketHandle {
   get {
     // Read-only; returns obj.GetSocket as a plain object, with a designer default of null.
     return obj.GetSocket();}
 }

 /**
  * Port to connect to at the remote host.
  */
 [DefaultValue(69)]
 public int TFTPPort {
   get {
     return obj.GetPort();}
   set {
     try {
       obj.SetPort(value);
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
 }

 /**
  * The TFTP server address.
  */
 [DefaultValue("")]
 public string TFTPServer {
   get {
     return StringValue.ToNativeString(obj.GetTftpServer());}
   set {
     try {
       obj.SetTftpServer(StringValue.FromText(value));
     }
     catch(CoreException obje) {
       throw new IPWorksException(obje);
     }
   }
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
  * Retrieves a file from the server.
  */
 public void GetFile() {
   // Calls obj.Get; like PutFile and Interrupt, it surfaces a CoreException as IPWorksException.
   try {
     obj.Get();
   }
   catch(CoreException obje) {
     throw new IPWorksException(obje);
   }
 }

 /**
  * Interrupts current action.
  */
 public void Interrupt() {
   try {
     obj.Cancel();
   }
   catch(CoreException obje) {
     throw new IPWorksException(obje);
   }
 }

 /**
  * Uploads a file to the server.
  */
 public void PutFile() {
   try {
     obj.Put();
   }
   catch(CoreException obje) {
     throw new IPWorksException(obje);
   }
 }

}  // End of Tftp class.
}  // End of namespace.
