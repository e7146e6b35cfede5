#region

using System.ComponentModel;
using System.Runtime.CompilerServices;

using nsoftware.IPWorks;
using nsoftware.core;
using nsoftware.core.Interop;

#endregion

namespace nsoftware.IPWorks 
{
 public sealed partial class Whois : System.ComponentModel.Component, nsoftware.core.ClientHost
 {

   /// <summary>
   /// The whois client that every property and method forwards to. This wrapper keeps no state of
   /// its own.
   /// </summary>
   internal nsoftware.core.WhoisClient obj;

   private static readonly object licenseManagerLock = new object();

   /// <summary>
   /// Callback from the client. The args object and the description string are built only when a
   /// handler is attached.
   /// </summary>
   void nsoftware.core.ClientHost.FireError(int errorCode, nsoftware.core.Interop.StringValue description)
   {

     if (onError != null)
     {
       WhoisErrorEventArgs e = new WhoisErrorEventArgs();
       e._ErrorCode = errorCode;
       e._Description = nsoftware.core.Interop.StringValue.ToNativeString(description);
       onError(this, e);
     }

   }

   /// <summary>
   /// Parameterless form for designers. It delegates to the one-argument constructor with null.
   /// </summary>
   public Whois() : this(null) {
   }

   public Whois(string runtimeLicense) {
     obj = new nsoftware.core.WhoisClient(this, new object());
     lock (licenseManagerLock) {
       nsoftware.core.EvaluationNotice.ValidateLicenseText(runtimeLicense);
     }
   }

   /// <summary>
   /// Releases the client first. Then Component runs its own cleanup and raises Disposed.
   /// </summary>
   protected override void Dispose(bool disposing)
   {
     this.obj.Dispose();
     base.Dispose(disposing);
   }

   public string About {
     get { 
       return ""; 
     }
     set {
     }
   }

   #region Public Properties


   /// <summary>
   /// Character set used for output. Only used when input is not encoded.
   ///
   /// </summary>
   public int CharsetMode {
     get { 
       return this.obj.GetCharsetMode(); 
     }
     set {
       this.obj.SetCharsetMode(value);
     }
   }


   /// <summary>
   /// Host name or IP address of the NIR or RIR server to initially query.
   ///
   /// </summary>
   [DefaultValue("whois.internic.net")]
   public string DefaultServer {
     // The server a query starts at. Server reports the one being asked at the moment, so the two
     // can differ once a query has begun.
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetDefaultServer()); 
     }
     set {
       try {
         this.obj.SetDefaultServer(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Domain name for which to obtain registration information.
   ///
   /// </summary>
   [DefaultValue("")]
   public string Domain {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetQuery()); 
     }
     set {
       try {
         this.obj.RunQuery(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Domain registration information received from the server.
   ///
   /// </summary>
   [DefaultValue("")]
   public string DomainInfo {
     get { 
       // Read-only. It holds the text of the last response and is fetched from the client on each
       // read.
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetResponse()); 
     }
   }


   /// <summary>
   /// The data sent to or received from the firewall.
   ///
   /// <para> This property includes the actual data sent to or received from the firewall. It can be used to log all communication with the firewall.
   /// </para>
   /// </summary>
   public byte[] FirewallDataB {
     get { 
       return this.obj.GetFirewallData(); 
     }
     set {
       try {
         this.obj.SetFirewallData(value);
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// The data sent to or received from the firewall.
   ///
   /// <para> This property includes the actual data sent to or received from the firewall. It can be used to log all communication with the firewall.
   /// </para>
   /// </summary>
   public string FirewallData {
     get { 
       // Decoded from the same bytes that FirewallDataB returns, so both views share one store.
       return nsoftware.core.Interop.TextCodec.DecodeText(this.obj.GetFirewallData()); 
     }
     set {
       try {
         // Encoded to bytes before storing, so the string and byte forms never diverge.
         this.obj.SetFirewallData(nsoftware.core.Interop.TextCodec.EncodeText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }

   /// <summary>
   /// Stores only value[offset .. offset+length). Callers can pass part of a larger buffer without
   /// slicing it first.
   /// </summary>
   public void SetFirewallData(byte[] value, int offset, int length)
   {
     try {
       this.obj.SetFirewallDataRange(value, offset, length);
     }
     catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
   }

   /// <summary>
   /// Name of the firewall host.
   ///
   /// <para> This property contains the name of the firewall server to connect through. If this property is left blank, a direct connection will be made.
   /// </para>
   /// </summary>
   [DefaultValue("")]
   public string FirewallHost {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetFirewallHost()); 
     }
     set {
       try {
         this.obj.SetFirewallHost(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Password to be used if authentication is to take place with the firewall.
   ///
   /// </summary>
   [DefaultValue("")]
   public string FirewallPassword {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetFirewallPassword()); 
     }
     set {
       try {
         this.obj.SetFirewallPassword(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// The TCP port for the FirewallHost;  default is 0.
   ///
   /// </summary>
   [DefaultValue(0)]
   public int FirewallPort {
     get { 
       return this.obj.GetFirewallPort(); 
     }
     set {
       try {
         this.obj.SetFirewallPort(value);
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Determines the type of firewall to connect through.
   ///
   /// </summary>
   [DefaultValue(0)]
   public WhoisFirewallTypes FirewallType {
     get { 
       return (WhoisFirewallTypes)this.obj.GetFirewallType(); 
     }
     set {
       try {
         // The enum goes over as its integer value. Values outside the defined members are not
         // rejected by the cast.
         this.obj.SetFirewallType((int)value);
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// Username to be used if authentication is to take place with the firewall.
   ///
   /// </summary>
   [DefaultValue("")]
   public string FirewallUser {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetFirewallUser()); 
     }
     set {
       try {
         this.obj.SetFirewallUser(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// IP of the local host, used to force outgoing traffic via a certain adapter.
   ///
   /// <para> On a machine with multiple network interfaces (e.g. a dual-home), this property allows you to indicate the interface for connection. Set this to the desired IP prior to performing the connection. If left unset, the component will choose the default interface.
   /// </para>
   /// </summary>
   [DefaultValue("")]
   public string LocalHost {
     get { 
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetLocalHost()); 
     }
     set {
       try {
         this.obj.SetLocalHost(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   /// <summary>
   /// The hostname or IP address of the NIR or RIR currently being queried.
   ///
   /// </summary>
   [DefaultValue("")]
   public string Server {
     get { 
       // The attribute gives empty as the designer default. A value set here may be replaced by
       // the client while a query runs.
       return nsoftware.core.Interop.StringValue.ToNativeString(this.obj.GetReferralServer()); 
     }
     set {
       try {
         this.obj.SetReferralServer(nsoftware.core.Interop.StringValue.FromText(value));
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   [DefaultValue(null)]
   public object SocketHandle {
     get { 
       return this.obj.GetSocketHandle(); 
     }
   }


   /// <summary>
   /// A timeout for the component.
   ///
   /// <para> If Timeout is set to a positive value, the component will wait for the operation to complete before returning control. The component will fail with a timeout error if the operation does not complete before the Timeout period elapses.
   /// </para>
   /// </summary>
   [DefaultValue(30)]
   public int Timeout {
     get { 
       return this.obj.GetTimeout(); 
     }
     set {
       try {
         this.obj.SetTimeout(value);
       }
       catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
     }
   }


   #endregion

   #region Public Methods


   /// <summary>
   /// Performs any event processing during the request. No operation takes place.
   ///
   /// </summary>
   public void DoEvents() 
   {
     try {
       this.obj.DoEvents();
     }
     catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
   }
 
   /// <summary>
   /// Queries a NIR or RIR for registration information about the specified domain.
   ///
   /// </summary>
   public void Query(string domain)
   {
     try {
       // The domain is passed as given, with no trimming or validation in this wrapper. A
       // CoreException from the query is rethrown as IPWorksException.
       this.obj.Query(nsoftware.core.Interop.StringValue.FromText(domain));
     }
     catch(nsoftware.core.CoreException ex){ throw new IPWorksException(ex); }
   }


   #endregion

   #region Public Events

   /// <summary>
   /// Handlers always receive this component as sender.
   /// </summary>
   public delegate void OnErrorHandler(object sender, WhoisErrorEventArgs e);
   public event OnErrorHandler OnError {
     // Synchronized locks on the component instance, so concurrent add and remove calls are
     // serialized and cannot drop a handler.
     [MethodImpl(MethodImplOptions.Synchronized)]
     add {onError += value;}
     [MethodImpl(MethodImplOptions.Synchronized)]
     remove {onError -= value;}
   }
   Whois.OnErrorHandler onError;


   #endregion

 }
}
