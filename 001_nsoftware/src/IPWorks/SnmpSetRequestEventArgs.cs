namespace nsoftware.IPWorks {
/// <summary>The argument type of the <see cref="Snmp.OnSetRequest" /> event.</summary>
/// <remarks>
///	This is the argument type of the Snmp.OnSetRequest event.
/// </remarks>
public class SnmpSetRequestEventArgs : System.EventArgs {
	/// <summary>
	///	RequestId is the ID of the request (as given by the remote entity).	
	/// </summary>
	public int RequestId { get { return this._RequestId; } }
	/// <summary>
	/// Filled in before handlers run and exposed read-only. Numbers default to 0 and strings to
	/// null.
	/// </summary>
	internal int _RequestId = 0;

	/// <summary>
	///	Community is the community name supplied in the SNMP PDU.	
	/// </summary>
	public string Community { get { return this._Community; } }
	/// <summary>
	/// Null, not empty, when no community was assigned.
	/// </summary>
	internal string _Community = null;

	/// <summary>
	///	SourceAddress is the address of the remote entity.	
	/// </summary>
	public string SourceAddress { get { return this._SourceAddress; } }
	internal string _SourceAddress = null;

	/// <summary>
	///	The remote port for a connection.	
	/// </summary>
	public int SourcePort { get { return this._SourcePort; } }
	internal int _SourcePort = 0;
}
}
