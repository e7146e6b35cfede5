namespace nsoftware.IPWorks {
/// <summary>
/// Filled by Udpport's error callback before handlers run. The fields are read-only outside this
/// assembly.
/// </summary>
public class UdpportErrorEventArgs : System.EventArgs {
	internal int _ErrorCode;
	/// <summary>
	///   The error code is posted here.
	/// </summary>
	public int ErrorCode { get { return _ErrorCode; } }
	internal string _Description;
	/// <summary>
	///   A description of the error.
	/// </summary>
	public string Description { get { return _Description; } }
}
}
