namespace nsoftware.IPWorks {
/// <summary>
/// Event arguments of the start and end of a transfer and of the socket components' ready-to-send
/// notice, which carry no data, and of the upload progress and the SNPP error and PI trail.
/// </summary>
public class FilemailerStartTransferEventArgs : System.EventArgs {}
public class FilemailerEndTransferEventArgs : System.EventArgs {}
public class FtpStartTransferEventArgs : System.EventArgs {}
public class FtpEndTransferEventArgs : System.EventArgs {}
public class HtmlmailerStartTransferEventArgs : System.EventArgs {}
public class HtmlmailerEndTransferEventArgs : System.EventArgs {}
public class NntpStartTransferEventArgs : System.EventArgs {}
public class NntpEndTransferEventArgs : System.EventArgs {}
public class PopStartTransferEventArgs : System.EventArgs {}
public class PopEndTransferEventArgs : System.EventArgs {}
public class SmtpStartTransferEventArgs : System.EventArgs {}
public class SmtpEndTransferEventArgs : System.EventArgs {}
public class SoapStartTransferEventArgs : System.EventArgs {}
public class SoapEndTransferEventArgs : System.EventArgs {}
public class TftpStartTransferEventArgs : System.EventArgs {}
public class TftpEndTransferEventArgs : System.EventArgs {}
public class WebuploadStartTransferEventArgs : System.EventArgs {}
public class WebuploadEndTransferEventArgs : System.EventArgs {}
public class IcmpportReadyToSendEventArgs : System.EventArgs {}
public class IpportReadyToSendEventArgs : System.EventArgs {}
public class McastReadyToSendEventArgs : System.EventArgs {}
public class TelnetReadyToSendEventArgs : System.EventArgs {}
public class UdpportReadyToSendEventArgs : System.EventArgs {}

public class WebuploadUploadProgressEventArgs : System.EventArgs {
	internal int _PercentDone;
	/// <summary>The part of the upload sent so far, in percent.</summary>
	public int PercentDone { get { return _PercentDone; } }
}

public class SnppErrorEventArgs : System.EventArgs {
	internal int _ErrorCode;
	/// <summary>The error code.</summary>
	public int ErrorCode { get { return _ErrorCode; } }
	internal string _Description;
	/// <summary>A description of the error.</summary>
	public string Description { get { return _Description; } }
}

public class SnppPITrailEventArgs : System.EventArgs {
	internal int _Direction;
	/// <summary>Who sent the line: 0 the client, 1 the server, 2 an informative line.</summary>
	public int Direction { get { return _Direction; } }
	internal string _Message;
	/// <summary>The protocol line.</summary>
	public string Message { get { return _Message; } }
}
}
