/*
 * Wraps a single SmtpMailer engine in a .NET Component and forwards every public property and
 * method to it. Strings cross the boundary through StringValue.FromText on the way in and
 * StringValue.ToNativeString on the way out. Every setter and method rethrows a CoreException as
 * an IPWorksException that keeps the original inside. The component hands itself to the mailer at
 * construction and implements IProtocolEvents; its Fire* callbacks build an args object and invoke
 * the matching delegate field, and subscribers are added through synchronized accessors.
 * Construction creates the mailer and then checks the license text under a static lock; Dispose
 * releases the mailer before the base component.
 */
using System;
using System.ComponentModel;
using nsoftware.core.Interop;
using nsoftware.core;
namespace nsoftware.IPWorks {
    /// <include file='DocTags.xml' path='DocTags/class[@name="Smtp"]/section[@name="doc"]/*' />
    public sealed partial class Smtp : System.ComponentModel.Component, IProtocolEvents {
        /// <summary>
        /// The single engine behind all properties and methods. It is created in the constructor
        /// with this component as its first argument and disposed in Dispose, and nothing here
        /// reassigns it. Every value a caller sets is therefore held by the mailer, not by fields
        /// of this class.
        /// </summary>
        internal SmtpMailer obj;
        /// <summary>
        /// Backing delegate for OnEndTransfer, which stays null until a handler is added. The Fire*
        /// methods test for null first, so no args object is built when nobody listens. The five
        /// delegate fields that follow work the same way for their own events.
        /// </summary>
        private OnEndTransferHandler endTransferHandler;
        private OnErrorHandler errorHandler;
        private OnExpandHandler expandHandler;
        private OnPITrailHandler piTrailHandler;
        private OnStartTransferHandler startTransferHandler;
        private OnTransferHandler transferHandler;
        /// <include file='DocTags.xml' path='DocTags/method[@name="P:Smtp.Smtp"]/section[@name="doc"]/*' />
        public Smtp(string runtimeLicense) {
          // The mailer is created before the license text is checked, and it receives this
          // instance plus a new plain object.
          obj = new SmtpMailer(this, new object());
          // licenseManagerLock is static, so license checks from all Smtp instances in the process
          // run one at a time, even when components are built on several threads.
          lock (licenseManagerLock) {
            // runtimeLicense may be null, because the parameterless constructor passes exactly
            // that.
            nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
          }
        }

        /// <summary>
        /// Chains to the license constructor with null, so both construction paths build the mailer
        /// and run the same license check.
        /// </summary>
        public Smtp() : this(null) {
        }
        /// <include file='DocTags.xml' path='DocTags/method[@name="M:Smtp.Dispose"]/section[@name="doc"]/*' />
        protected override void Dispose(bool disposing) {
            // The mailer is disposed whatever the value of disposing. That means it runs on the
            // explicit Dispose path and on the finalizer path from Component alike, and always
            // before the base class releases its own resources.
            obj.Dispose();
            base.Dispose(disposing);
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.About"]/section[@name="doc"]/*' />
        public string About {
            // About is inert: the getter returns a constant and the setter drops whatever is
            // assigned to it.
            get {
                return "";
            }
            set { }
        }
        /// <include file='DocTags.xml' path='DocTags/event[@name="E:Smtp.OnEndTransfer"]/section[@name="doc"]/*' />
        public event OnEndTransferHandler OnEndTransfer {
            // Synchronized on an instance accessor locks this object, so concurrent add and remove
            // calls on the same component cannot lose a delegate while combining. The same
            // attribute guards every event accessor below.
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                endTransferHandler += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                endTransferHandler -= value;
            }
        }

        /// <include file='DocTags.xml' path='DocTags/event[@name="E:Smtp.OnError"]/section[@name="doc"]/*' />
        public event OnErrorHandler OnError {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                errorHandler += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                errorHandler -= value;
            }
        }

        /// <include file='DocTags.xml' path='DocTags/event[@name="E:Smtp.OnExpand"]/section[@name="doc"]/*' />
        public event OnExpandHandler OnExpand {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                expandHandler += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                expandHandler -= value;
            }
        }

        /// <include file='DocTags.xml' path='DocTags/event[@name="E:Smtp.OnPITrail"]/section[@name="doc"]/*' />
        public event OnPITrailHandler OnPITrail {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                piTrailHandler += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                piTrailHandler -= value;
            }
        }

        /// <include file='DocTags.xml' path='DocTags/event[@name="E:Smtp.OnStartTransfer"]/section[@name="doc"]/*' />
        public event OnStartTransferHandler OnStartTransfer {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                startTransferHandler += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                startTransferHandler -= value;
            }
        }

        /// <include file='DocTags.xml' path='DocTags/event[@name="E:Smtp.OnTransfer"]/section[@name="doc"]/*' />
        public event OnTransferHandler OnTransfer {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            add {
                transferHandler += value;
            }
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            remove {
                transferHandler -= value;
            }
        }

        /// <summary>
        /// Each IProtocolEvents callback raises the event of its name; FireResponse raises
        /// OnExpand and FireTrail raises OnPITrail.
        /// </summary>
        void IProtocolEvents.FireEndTransfer() {
            if (endTransferHandler != null) {
                SmtpEndTransferEventArgs e = new SmtpEndTransferEventArgs();
                endTransferHandler(this, e);
            }
        }

        /// <summary>
        /// Copies the numeric code unchanged and converts the description from StringValue into a
        /// .NET string before the handler sees it. The args fields are internal, so handlers can
        /// read them but not change them.
        /// </summary>
        void IProtocolEvents.FireError(int errorCode, StringValue description) {
            if (errorHandler != null) {
                SmtpErrorEventArgs e = new SmtpErrorEventArgs();
                e._ErrorCode = errorCode;
                e._Description = StringValue.ToNativeString(description);
                errorHandler(this, e);
            }
        }

        /// <summary>
        /// Each call carries one address string, which is converted to a .NET string before the
        /// handler runs.
        /// </summary>
        void IProtocolEvents.FireResponse(StringValue address) {
            if (expandHandler != null) {
                SmtpExpandEventArgs e = new SmtpExpandEventArgs();
                e._Address = StringValue.ToNativeString(address);
                expandHandler(this, e);
            }
        }

        /// <summary>
        /// direction is passed through as a raw integer with no mapping to a named value, so
        /// OnPITrail handlers see exactly the code the mailer reports. message is converted like
        /// the other strings.
        /// </summary>
        void IProtocolEvents.FireTrail(int direction, StringValue message) {
            if (piTrailHandler != null) {
                SmtpPITrailEventArgs e = new SmtpPITrailEventArgs();
                e._Direction = direction;
                e._Message = StringValue.ToNativeString(message);
                piTrailHandler(this, e);
            }
        }

        /// <summary>
        /// Like FireEndTransfer, this event carries no data.
        /// </summary>
        void IProtocolEvents.FireStartTransfer() {
            if (startTransferHandler != null) {
                SmtpStartTransferEventArgs e = new SmtpStartTransferEventArgs();
                startTransferHandler(this, e);
            }
        }

        /// <summary>
        /// bytesTransferred is copied unchanged. This class does no accumulation, so any running
        /// total comes from the mailer.
        /// </summary>
        void IProtocolEvents.FireTransfer(int bytesTransferred) {
            if (transferHandler != null) {
                SmtpTransferEventArgs e = new SmtpTransferEventArgs();
                e._BytesTransferred = bytesTransferred;
                transferHandler(this, e);
            }
        }
        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.CharsetMode"]/section[@name="doc"]/*' />
        public int CharsetMode {
            get {
                return obj.GetCharsetMode();
            }
            // This is the one settable property whose setter has no try/catch, so a CoreException
            // from SetCharsetMode reaches callers unconverted rather than as an IPWorksException.
            set {
                obj.SetCharsetMode(value);
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.Action"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue(0)]
        public SmtpActions Action {
            // Reads come from CurrentState, while writes go to ExecuteCommand. Assigning Action
            // therefore triggers a command by its integer code, and a later read returns whatever
            // CurrentState reports; this class does not tie that to the last value assigned.
            get {
                return (SmtpActions)obj.CurrentState();
            }
            set {
                try {
                    // The enum is cast straight to int, so an undefined SmtpActions value passes
                    // through unchecked and only the mailer can reject it.
                    obj.ExecuteCommand((int)value);
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.AllowExtensions"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue(true)]
        public bool AllowExtensions {
            // Maps to the mailer's UseEhlo get and set overloads, with true as the designer
            // default.
            get {
                return obj.UseEhlo();
            }
            set {
                try {
                    obj.UseEhlo(value);
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.AttachedFile"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string AttachedFile {
            // The attachment is held by the mailer as one path string, through
            // GetSecondaryFilePath and SetSecondaryFilePath.
            get {
                return StringValue.ToNativeString(obj.GetSecondaryFilePath());
            }
            set {
                try {
                    // Every string setter converts through StringValue.FromText before the mailer
                    // sees the value, and every string getter converts back with ToNativeString.
                    obj.SetSecondaryFilePath(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.BCc"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string BCc {
            get {
                // BCc, Cc and SendTo each map to their own address getter and setter pair on the
                // mailer, and each is passed as one string.
                return StringValue.ToNativeString(obj.BccAddresses());
            }
            set {
                try {
                    obj.BccAddresses(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.Cc"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string Cc {
            get {
                return StringValue.ToNativeString(obj.CcAddresses());
            }
            set {
                try {
                    obj.CcAddresses(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.Command"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string Command {
            get {
                // Command works as write-only. Reads return a constant, while a write hands the
                // text to SetCustomCommand at once, so the assignment acts at that moment instead
                // of being kept here.
                return "";
            }
            set {
                try {
                    obj.SetCustomCommand(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.Connected"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue(false)]
        public bool Connected {
            // Read-only, and read live from the mailer on each access; this class keeps no
            // connection flag of its own.
            get {
                return obj.IsConnected();
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.Date"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string Date {
            get {
                // Date is backed by obj.DateValue, while MessageDate is backed by obj.Date, so the
                // two properties hold separate values. Keep this pairing straight when editing
                // either one.
                return StringValue.ToNativeString(obj.DateValue());
            }
            set {
                try {
                    obj.DateValue(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.FirewallData"]/section[@name="doc"]/*' />
        public byte[] FirewallDataB {
            // FirewallDataB and FirewallData share the mailer's one firewall data buffer. The byte
            // form passes bytes through as they are, while the string form runs them through
            // TextCodec, so a write through either is visible through the other.
            get {
                return obj.GetFirewallData();
            }
            set {
                try {
                    obj.SetFirewallData(value);
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.FirewallData"]/section[@name="doc"]/*' />
        public string FirewallData {
            get {
                // Decodes whatever bytes are stored, with TextCodec, including bytes written
                // through FirewallDataB or SetFirewallData.
                return TextCodec.DecodeText(obj.GetFirewallData());
            }
            set {
                try {
                    obj.SetFirewallData(TextCodec.EncodeText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/method[@name="M:Smtp.SetFirewallData(byte[],int,int)"]/section[@name="doc"]/*' />
        public void SetFirewallData(byte[] value, int offset, int length) {
            // Writes a slice of value, starting at offset for length bytes, through
            // SetFirewallDataRange. For example, offset 2 and length 3 on a 10-byte array stores
            // bytes 2, 3 and 4. This method checks no bounds itself.
            try {
                obj.SetFirewallDataRange(value, offset, length);
            } catch (CoreException e) {
                throw new IPWorksException(e);
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.FirewallHost"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string FirewallHost {
            get {
                return StringValue.ToNativeString(obj.GetFirewallHost());
            }
            set {
                try {
                    obj.SetFirewallHost(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.FirewallPassword"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string FirewallPassword {
            get {
                // User and Password use obj.Username and obj.Password, so the two pairs are
                // separate values.
                return StringValue.ToNativeString(obj.GetFirewallPassword());
            }
            set {
                try {
                    obj.SetFirewallPassword(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.FirewallPort"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue(0)]
        public int FirewallPort {
            get {
                return obj.GetFirewallPort();
            }
            set {
                try {
                    obj.SetFirewallPort(value);
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.FirewallType"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue(0)]
        public SmtpFirewallTypes FirewallType {
            get {
                // Casts the stored integer to SmtpFirewallTypes, and the setter casts back the
                // other way, so both directions rely on the enum's numeric values.
                return (SmtpFirewallTypes)obj.GetFirewallType();
            }
            set {
                try {
                    obj.SetFirewallType((int)value);
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.FirewallUser"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string FirewallUser {
            get {
                return StringValue.ToNativeString(obj.GetFirewallUser());
            }
            set {
                try {
                    obj.SetFirewallUser(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.From"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string From {
            get {
                return StringValue.ToNativeString(obj.From());
            }
            set {
                try {
                    obj.From(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.Hello"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("<local host name>")]
        public string Hello {
            get {
                // The DefaultValue text is a descriptive placeholder for designers, not a value
                // the getter returns, so a designer will treat any real host name as non-default.
                return StringValue.ToNativeString(obj.GetHello());
            }
            set {
                try {
                    obj.SetHello(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.LastReply"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string LastReply {
            get {
                // Read-only. It returns the mailer's received data as a string, read fresh on each
                // access.
                return StringValue.ToNativeString(obj.GetReceivedData());
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.LocalHost"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string LocalHost {
            get {
                return StringValue.ToNativeString(obj.GetLocalHost());
            }
            set {
                try {
                    obj.SetLocalHost(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.MailPort"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue(25)]
        public int MailPort {
            get {
                // The getter and setter use different mailer calls, GetMailPort and SetPort. Keep
                // them paired if either one changes.
                return obj.GetMailPort();
            }
            set {
                try {
                    obj.SetPort(value);
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.MailServer"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string MailServer {
            get {
                return StringValue.ToNativeString(obj.GetMailServer());
            }
            set {
                try {
                    obj.SetMailServer(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.MaxHeaderLength"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue(72)]
        public int MaxHeaderLength {
            get {
                // MaxHeaderLength is stored as the mailer's LineLength, with 72 as the designer
                // default.
                return obj.LineLength();
            }
            set {
                try {
                    obj.LineLength(value);
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.MessageDate"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string MessageDate {
            get {
                return StringValue.ToNativeString(obj.Date());
            }
            set {
                try {
                    obj.Date(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.MessageText"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string MessageText {
            get {
                // Reads come from BodyText, while writes go to SetText, another asymmetric pair to
                // keep in step.
                return StringValue.ToNativeString(obj.BodyText());
            }
            set {
                try {
                    obj.SetText(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.OtherHeaders"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string OtherHeaders {
            get {
                // OtherHeaders maps to the mailer's CustomHeaders getter and setter pair.
                return StringValue.ToNativeString(obj.CustomHeaders());
            }
            set {
                try {
                    obj.CustomHeaders(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.Password"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string Password {
            get {
                return StringValue.ToNativeString(obj.Password());
            }
            set {
                try {
                    obj.Password(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.ReplyTo"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string ReplyTo {
            get {
                return StringValue.ToNativeString(obj.ReplyTo());
            }
            set {
                try {
                    obj.ReplyTo(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.SendTo"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string SendTo {
            get {
                return StringValue.ToNativeString(obj.ToAddresses());
            }
            set {
                try {
                    obj.ToAddresses(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.SocketHandle"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue(null)]
        public object SocketHandle {
            get {
                // Exposes the mailer's socket handle as a plain object, with no type or lifetime
                // rules added here; null is the designer default.
                return obj.GetSocketHandle();
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.Subject"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string Subject {
            get {
                return StringValue.ToNativeString(obj.Subject());
            }
            set {
                try {
                    obj.Subject(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.Timeout"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue(0)]
        public int Timeout {
            get {
                return obj.GetTimeout();
            }
            set {
                try {
                    obj.SetTimeout(value);
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }

        /// <include file='DocTags.xml' path='DocTags/property[@name="P:Smtp.User"]/section[@name="doc"]/*' />
        [System.ComponentModel.DefaultValue("")]
        public string User {
            get {
                return StringValue.ToNativeString(obj.Username());
            }
            set {
                try {
                    obj.Username(StringValue.FromText(value));
                } catch (CoreException e) {
                    throw new IPWorksException(e);
                }
            }
        }
        /// <include file='DocTags.xml' path='DocTags/method[@name="M:Smtp.Connect"]/section[@name="doc"]/*' />
        public void Connect() {
            try {
                // Connect, Disconnect and the other public methods each forward to exactly one
                // mailer call. This class keeps no connection state and checks no call order of
                // its own.
                obj.Connect();
            } catch (CoreException e) {
                throw new IPWorksException(e);
            }
        }

        /// <include file='DocTags.xml' path='DocTags/method[@name="M:Smtp.Disconnect"]/section[@name="doc"]/*' />
        public void Disconnect() {
            try {
                obj.Disconnect();
            } catch (CoreException e) {
                throw new IPWorksException(e);
            }
        }

        /// <include file='DocTags.xml' path='DocTags/method[@name="M:Smtp.DoEvents"]/section[@name="doc"]/*' />
        public void DoEvents() {
            try {
                // Forwards to the mailer's own DoEvents; no event processing happens in this
                // class.
                obj.DoEvents();
            } catch (CoreException e) {
                throw new IPWorksException(e);
            }
        }

        /// <include file='DocTags.xml' path='DocTags/method[@name="M:Smtp.Expand(System.String)"]/section[@name="doc"]/*' />
        public void Expand(string emailAddress) {
            try {
                // The address is converted with FromText before ExpandList sees it. The method
                // itself returns nothing.
                obj.ExpandList(StringValue.FromText(emailAddress));
            } catch (CoreException e) {
                throw new IPWorksException(e);
            }
        }

        /// <include file='DocTags.xml' path='DocTags/method[@name="M:Smtp.Interrupt"]/section[@name="doc"]/*' />
        public void Interrupt() {
            try {
                // Forwards directly to the mailer's Interrupt.
                obj.Interrupt();
            } catch (CoreException e) {
                throw new IPWorksException(e);
            }
        }

        /// <include file='DocTags.xml' path='DocTags/method[@name="M:Smtp.ResetHeaders"]/section[@name="doc"]/*' />
        public void ResetHeaders() {
            try {
                // ResetHeaders maps to ResetFields, so which properties it clears is decided by
                // that call, not here.
                obj.ResetFields();
            } catch (CoreException e) {
                throw new IPWorksException(e);
            }
        }

        /// <include file='DocTags.xml' path='DocTags/method[@name="M:Smtp.Send"]/section[@name="doc"]/*' />
        public void Send() {
            try {
                // Send maps to SendMail. Together with assigning Action, it is one of the routes
                // by which this class starts a mailer operation.
                obj.SendMail();
            } catch (CoreException e) {
                throw new IPWorksException(e);
            }
        }

        /// <include file='DocTags.xml' path='DocTags/method[@name="M:Smtp.SendToTerminalAndEmail"]/section[@name="doc"]/*' />
        public void SendToTerminalAndEmail() {
            try {
                // The three SendToTerminal methods call SendAndMail, SendToTerminal and SendOrMail
                // respectively. Keep this pairing if any of them is renamed.
                obj.SendAndMail();
            } catch (CoreException e) {
                throw new IPWorksException(e);
            }
        }

        /// <include file='DocTags.xml' path='DocTags/method[@name="M:Smtp.SendToTerminalOnly"]/section[@name="doc"]/*' />
        public void SendToTerminalOnly() {
            try {
                obj.SendToTerminal();
            } catch (CoreException e) {
                throw new IPWorksException(e);
            }
        }

        /// <include file='DocTags.xml' path='DocTags/method[@name="M:Smtp.SendToTerminalOrEmail"]/section[@name="doc"]/*' />
        public void SendToTerminalOrEmail() {
            try {
                obj.SendOrMail();
            } catch (CoreException e) {
                throw new IPWorksException(e);
            }
        }

        /// <include file='DocTags.xml' path='DocTags/method[@name="M:Smtp.Verify(System.String)"]/section[@name="doc"]/*' />
        public void Verify(string emailAddress) {
            try {
                // Verify maps to VerifyAddress, with the address converted first.
                obj.VerifyAddress(StringValue.FromText(emailAddress));
            } catch (CoreException e) {
                throw new IPWorksException(e);
            }
        }

        /// <summary>
        /// Static and shared by all instances; only the license check in the instance constructor
        /// takes this lock.
        /// </summary>
        private static readonly object licenseManagerLock;
        static Smtp() {
            // The static constructor runs before any instance constructor, so the lock already
            // exists the first time a license check uses it.
            licenseManagerLock = new object();
        }

        /// <include file='DocTags.xml' path='DocTags/event[@name="E:Smtp.OnEndTransfer"]/section[@name="doc"]/*' />
        public delegate void OnEndTransferHandler(object sender, SmtpEndTransferEventArgs e);
        /// <include file='DocTags.xml' path='DocTags/event[@name="E:Smtp.OnError"]/section[@name="doc"]/*' />
        public delegate void OnErrorHandler(object sender, SmtpErrorEventArgs e);
        /// <include file='DocTags.xml' path='DocTags/event[@name="E:Smtp.OnExpand"]/section[@name="doc"]/*' />
        public delegate void OnExpandHandler(object sender, SmtpExpandEventArgs e);
        /// <include file='DocTags.xml' path='DocTags/event[@name="E:Smtp.OnPITrail"]/section[@name="doc"]/*' />
        public delegate void OnPITrailHandler(object sender, SmtpPITrailEventArgs e);
        /// <include file='DocTags.xml' path='DocTags/event[@name="E:Smtp.OnStartTransfer"]/section[@name="doc"]/*' />
        public delegate void OnStartTransferHandler(object sender, SmtpStartTransferEventArgs e);
        /// <include file='DocTags.xml' path='DocTags/event[@name="E:Smtp.OnTransfer"]/section[@name="doc"]/*' />
        public delegate void OnTransferHandler(object sender, SmtpTransferEventArgs e);

    } // class Smtp
} // namespace nsoftware.IPWorks
