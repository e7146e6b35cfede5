namespace nsoftware.IPWorks {
/// <summary>The argument type of the <see cref="Snmp.OnError" /> event.</summary>
/// <remarks>
///	This is the argument type of the Snmp.OnError event.
/// </remarks>
public class SnmpErrorEventArgs : System.EventArgs {
	/// <summary>
	///	ErrorCode contains the error code reported through the Snmp.OnError event.	
	/// </summary>
	public int ErrorCode { get { return this._ErrorCode; } }
	/// <summary>
	/// Set by the raising code inside the assembly. The public property is read-only, so handlers
	/// cannot alter it. Stays 0 until assigned.
	/// </summary>
	internal int _ErrorCode = 0;

	/// <summary>
	///	Description contains the error description reported through the Snmp.OnError event.	
	/// </summary>
	public string Description { get { return this._Description; } }
	/// <summary>
	/// Null, not an empty string, until the raiser assigns it.
	/// </summary>
	internal string _Description = null;
}
}
