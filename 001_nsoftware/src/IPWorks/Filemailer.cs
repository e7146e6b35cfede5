using System;
using System.Runtime.CompilerServices;
using System.ComponentModel;
using System.Threading;
using System.Windows.Forms;
using nsoftware.IPWorks;
using nsoftware.core;
using nsoftware.core.Interop;

namespace nsoftware.IPWorks {
public sealed partial class Filemailer : System.ComponentModel.Component, nsoftware.core.IMailerEvents {

    /// <summary>
    /// The lock is created once per type by the static constructor, before any instance exists.
    /// </summary>
    static private object licenseManagerLock;
    static Filemailer() { licenseManagerLock = new object(); }


    internal nsoftware.core.MimeMailer obj;

    private Filemailer.AttachmentsIndexer _Attachments;

    public Filemailer(string runtimeLicense) {
      obj = new nsoftware.core.MimeMailer(this, new object());
      _Attachments = new AttachmentsIndexer(obj);
      lock (licenseManagerLock) {
        nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
      }
    }

    /// <summary>
    /// The cast to string picks the string-taking constructor overload, since a bare null would
    /// match any reference-typed parameter.
    /// </summary>
    public Filemailer() : this((string)null) {}

    /// <summary>
    /// The wrapped mailer is released first, then the base component, on every call whatever the
    /// disposing flag says.
    /// </summary>
    protected override void Dispose(bool disposing) {
        obj.Dispose();
        base.Dispose(disposing);
    }

    public string About {
      get {
        return "";
      }
      set {}
    }

    // events

    public delegate void OnEndTransferHandler(object sender, FilemailerEndTransferEventArgs e);
    public delegate void OnErrorHandler(object sender, FilemailerErrorEventArgs e);
    public delegate void OnPITrailHandler(object sender, FilemailerPITrailEventArgs e);
    public delegate void OnStartTransferHandler(object sender, FilemailerStartTransferEventArgs e);
    public delegate void OnTransferHandler(object sender, FilemailerTransferEventArgs e);

    private OnEndTransferHandler onEndTransfer;
    private OnErrorHandler onError;
    private OnPITrailHandler onPITrail;
    private OnStartTransferHandler onStartTransfer; 
    private OnTransferHandler onTransfer; 

    /// <summary>
    /// Synchronized add and remove lock on this instance, because delegate += and -= read and then
    /// replace the field, so two threads subscribing at once could otherwise drop a handler.
    /// </summary>
    public event OnEndTransferHandler OnEndTransfer { [MethodImpl(MethodImplOptions.Synchronized)] add { onEndTransfer += value; } [MethodImpl(MethodImplOptions.Synchronized)]  remove { onEndTransfer -= value; } }

    public event OnErrorHandler OnError { [MethodImpl(MethodImplOptions.Synchronized)] add { onError += value; } [MethodImpl(MethodImplOptions.Synchronized)]  remove { onError -= value; } }

    public event OnPITrailHandler OnPITrail { [MethodImpl(MethodImplOptions.Synchronized)] add { onPITrail += value; } [MethodImpl(MethodImplOptions.Synchronized)]  remove { onPITrail -= value; } }

    public event OnStartTransferHandler OnStartTransfer { [MethodImpl(MethodImplOptions.Synchronized)] add { onStartTransfer += value; } [MethodImpl(MethodImplOptions.Synchronized)]  remove { onStartTransfer -= value; } }

    public event OnTransferHandler OnTransfer { [MethodImpl(MethodImplOptions.Synchronized)] add { onTransfer += value; } [MethodImpl(MethodImplOptions.Synchronized)]  remove { onTransfer -= value; } }

    /// <summary>
    /// Each Fire method builds its event args only when a handler is subscribed, so native strings
    /// are converted only when someone will read them.
    /// </summary>
    void nsoftware.core.IMailerEvents.FireEndTransfer() {
      if (onEndTransfer != null) {
        FilemailerEndTransferEventArgs e = new FilemailerEndTransferEventArgs();
        onEndTransfer(this, e);
      }
    }
    void nsoftware.core.IMailerEvents.FireError(int errorCode, nsoftware.core.Interop.StringValue description) {
      if (onError != null) {
        FilemailerErrorEventArgs e = new FilemailerErrorEventArgs();
        e._ErrorCode = errorCode;
        // The native description is turned into a .NET string here, so handlers never see the
        // interop type.
        e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
        onError(this, e);
      }
    }
    void nsoftware.core.IMailerEvents.FirePITrail(int direction, nsoftware.core.Interop.StringValue message) {
      if (onPITrail != null) {
        FilemailerPITrailEventArgs e = new FilemailerPITrailEventArgs();
        // Direction is passed through as the raw integer the mailer reports; no mapping is
        // applied.
        e._Direction = direction;
        e._Message = nsoftware.core.Interop.StringValue.ToNativeString(message);
        onPITrail(this, e);
      }
    }
    void nsoftware.core.IMailerEvents.FireStartTransfer() {
      if (onStartTransfer != null) {
        FilemailerStartTransferEventArgs e = new FilemailerStartTransferEventArgs();
        onStartTransfer(this, e);
      }
    }
    void nsoftware.core.IMailerEvents.FireTransfer(int bytesTransferred) {
      if (onTransfer != null) {
        FilemailerTransferEventArgs e = new FilemailerTransferEventArgs();
        // The byte count is passed through exactly as the mailer reports it.
        e._BytesTransferred = bytesTransferred;
        onTransfer(this, e);
      }
    }

    public int CharsetMode {
      get {
        return obj.GetCharsetMode();
      }
      set {
        obj.SetCharsetMode(value);
      }
    }

    /// <summary>
    /// The delivery action that will take place during the next Send call.
    /// </summary>
    [DefaultValue(0)]
    public FilemailerActions Action {
      get {
        // A C# enum cast does no range check, so a state number with no named member comes back as
        // an unnamed FilemailerActions value.
        return (FilemailerActions)(obj.CurrentState());
      }
      set {
        // Setting the property runs the command at once rather than storing it.
        try {
          obj.ExecuteCommand((int)value);
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// The number of attachments queued for delivery by calls to the AddAttachment method.
    /// </summary>
    [DefaultValue(0)]
    public int AttachmentCount {
      get {
        return obj.GetAttachmentCount();
      }
      set {
        try {
          obj.SetAttachmentCount(value);
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// The setter accepts any indexer, including null, and later reads through Attachments use
    /// whatever was stored.
    /// </summary>
    public AttachmentsIndexer Attachments {
      get {
        return _Attachments;
      }
      set {
        _Attachments = value;
      }
    }

    /// <summary>
    /// The email addresses of the additional message recipients (those who are to receive a 'blind' carbon copy).
    /// </summary>
    [DefaultValue("")]
    public string BCc {
      get {
        // Addresses cross the interop boundary as StringValue: ToNativeString on the way out,
        // FromText on the way in.
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.BccAddresses());
      }
      set {
        try {
          obj.BccAddresses(nsoftware.core.Interop.StringValue.FromText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// The email addresses of the additional message recipients (those who are to receive a carbon copy).
    /// </summary>
    [DefaultValue("")]
    public string Cc {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.CcAddresses());
      }
      set {
        try {
          obj.CcAddresses(nsoftware.core.Interop.StringValue.FromText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    [DefaultValue("")]
    public string Date {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.DateValue());
      }
      set {
        try {
          obj.DateValue(nsoftware.core.Interop.StringValue.FromText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// Raw data that is sent when connecting to the firewall.
    /// </summary>
    public byte[] FirewallDataB {
      // This and FirewallData read and write the same stored bytes, so setting one changes what
      // the other returns.
      get {
        return obj.GetFirewallData();
      }
      set {
        try {
          obj.SetFirewallData(value);
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }
    /// <summary>
    /// Raw data that is sent when connecting to the firewall.
    /// </summary>
    public string FirewallData {
      get {
        // The string form is the same bytes run through TextCodec, so text that the codec cannot
        // represent does not come back unchanged.
        return nsoftware.core.Interop.TextCodec.DecodeText(obj.GetFirewallData());
      }
      set {
        try {
          obj.SetFirewallData(nsoftware.core.Interop.TextCodec.EncodeText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// Raw data that is sent when connecting to the firewall.
    /// </summary>
    public void SetFirewallData(byte[] value, int offset, int length) {
      // Only length bytes of value, starting at offset, are passed on; the rest of the array is
      // ignored.
      try {
        obj.SetFirewallDataRange(value, offset, length);
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }

    /// <summary>
    /// The address of the firewall machine.
    /// </summary>
    [DefaultValue("")]
    public string FirewallHost {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallHost());
      }
      set {
        try {
          obj.SetFirewallHost(nsoftware.core.Interop.StringValue.FromText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// A password if authentication is to be used when connecting through the firewall.
    /// </summary>
    [DefaultValue("")]
    public string FirewallPassword {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallPassword());
      }
      set {
        try {
          obj.SetFirewallPassword(nsoftware.core.Interop.StringValue.FromText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// The TCP port for the firewall Host.
    /// </summary>
    [DefaultValue(0)]
    public int FirewallPort {
      get {
        return obj.GetFirewallPort();
      }
      set {
        try {
          obj.SetFirewallPort(value);
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// The type of firewall to connect through.
    /// </summary>
    [DefaultValue(0)]
    public FilemailerFirewallTypes FirewallType {
      get {
        // As with Action, an out-of-range number from the mailer is cast without any check.
        return (FilemailerFirewallTypes)(obj.GetFirewallType());
      }
      set {
        try {
          obj.SetFirewallType((int)value);
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// A username if authentication is to be used when connecting through the firewall.
    /// </summary>
    [DefaultValue("")]
    public string FirewallUser {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetFirewallUser());
      }
      set {
        try {
          obj.SetFirewallUser(nsoftware.core.Interop.StringValue.FromText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// The sender of the message to be sent.
    /// </summary>
    [DefaultValue("")]
    public string From {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.From());
      }
      set {
        try {
          obj.From(nsoftware.core.Interop.StringValue.FromText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// The last response received from the mail server.
    /// </summary>
    [DefaultValue("")]
    public string LastReply {
      // Read-only, because the value comes from the server side of the conversation.
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetReceivedData());
      }
    }

    /// <summary>
    /// The name of the local host or user.
    /// </summary>
    [DefaultValue("")]
    public string LocalHost {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetLocalHost());
      }
      set {
        try {
          obj.SetLocalHost(nsoftware.core.Interop.StringValue.FromText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    [DefaultValue(25)]
    public int MailPort {
      get {
        return obj.GetMailPort();
      }
      set {
        try {
          obj.SetPort(value);
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// The name or IP address of the mail server to be used.
    /// </summary>
    [DefaultValue("")]
    public string MailServer {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetMailServer());
      }
      set {
        try {
          obj.SetMailServer(nsoftware.core.Interop.StringValue.FromText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// The maximum line length allowed within the email header.
    /// </summary>
    [DefaultValue(72)]
    public int MaxHeaderLength {
      get {
        return obj.LineLength();
      }
      set {
        try {
          // The limit is handed to the mailer unchanged; any range check happens there, and a
          // rejection surfaces as IPWorksException.
          obj.LineLength(value);
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// The date of the current message sent or received.
    /// </summary>
    [DefaultValue("")]
    public string MessageDate {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.Date());
      }
      set {
        try {
          obj.Date(nsoftware.core.Interop.StringValue.FromText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// The text body of the outgoing message.
    /// </summary>
    [DefaultValue("")]
    public string MessageText {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.BodyText());
      }
      set {
        try {
          // The getter reads the body text, while the setter stores it through SetText.
          obj.SetText(nsoftware.core.Interop.StringValue.FromText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// A CRLF-delimited list of additional message headers that are to be sent or have been read.
    /// </summary>
    [DefaultValue("")]
    public string OtherHeaders {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.CustomHeaders());
      }
      set {
        try {
          obj.CustomHeaders(nsoftware.core.Interop.StringValue.FromText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// The return email address.
    /// </summary>
    [DefaultValue("")]
    public string ReplyTo {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.ReplyTo());
      }
      set {
        try {
          obj.ReplyTo(nsoftware.core.Interop.StringValue.FromText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// The email addresses of the message recipients.
    /// </summary>
    [DefaultValue("")]
    public string SendTo {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.ToAddresses());
      }
      set {
        try {
          obj.ToAddresses(nsoftware.core.Interop.StringValue.FromText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    /// <summary>
    /// The socket handle that this class is currently using.
    /// </summary>
    [DefaultValue(null)]
    public object SocketHandle {
      // Read-only and typed as object, so callers must cast to whatever handle type they expect.
      get {
        return obj.GetSocketHandle();
      }
    }

    /// <summary>
    /// The subject of the message sent or retrieved.
    /// </summary>
    [DefaultValue("")]
    public string Subject {
      get {
        return nsoftware.core.Interop.StringValue.ToNativeString(obj.Subject());
      }
      set {
        try {
          obj.Subject(nsoftware.core.Interop.StringValue.FromText(value));
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }

    [DefaultValue(0)]
    public int Timeout {
      get {
        return obj.GetTimeout();
      }
      set {
        try {
          obj.SetTimeout(value);
        }
        catch (nsoftware.core.CoreException e) {
          throw new IPWorksException(e);
        }
      }
    }


    public void AddAttachment(string fileName) {
      try {
        // Only the file name is handed over; this method does not open or read the file.
        obj.AddAttachment(nsoftware.core.Interop.StringValue.FromText(fileName));
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }

    public void DoEvents() {
      try {
        obj.DoEvents();
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }

    public void Interrupt() {
      try {
        obj.Interrupt();
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }

    /// <summary>
    /// Anything the mailer throws while sending comes back as IPWorksException; the transfer events
    /// are raised through the IMailerEvents methods above.
    /// </summary>
    public void Send() {
      try {
        obj.SendMail();
      }
      catch (nsoftware.core.CoreException e) {
        throw new IPWorksException(e);
      }
    }

    /// <summary>
    /// Each get and set goes straight to the wrapped mailer by position, so the indexer itself
    /// keeps no copy of attachment names. Index 0 is the first attachment (the mailer's part 1;
    /// its part 0 is the body).
    /// </summary>
    public class AttachmentsIndexer {
      private nsoftware.core.MimeMailer obj;
      internal AttachmentsIndexer(nsoftware.core.MimeMailer obj) { this.obj = obj; }
      public string this[int index] {
        get {
          try {
            return nsoftware.core.Interop.StringValue.ToNativeString(obj.GetAttachment(index + 1));
          }
          catch (nsoftware.core.CoreException e) {
            throw new IPWorksException(e);
          }
        }
        set {
          try {
            obj.SetAttachment(index + 1, nsoftware.core.Interop.StringValue.FromText(value));
          }
          catch (nsoftware.core.CoreException e) {
            throw new IPWorksException(e);
          }
        }
      }
    }

}
}
