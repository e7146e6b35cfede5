namespace nsoftware.IPWorks {
/// <summary>The argument type of the <see cref="Snmp.OnGetBulkRequest" /> event.</summary>
/// <remarks>
///	This is the argument type of the Snmp.OnGetBulkRequest event.
/// </remarks>
public class SnmpGetBulkRequestEventArgs : System.EventArgs {
	/// <summary>
	///	RequestId is the ID of the request (as given by the remote entity).	
	/// </summary>
	public int RequestId { get { return this._RequestId; } }
	/// <summary>
	/// The internal fields are filled in before handlers run, and the getters give handlers
	/// read-only access. Numbers stay 0 and strings null until assigned.
	/// </summary>
	internal int _RequestId = 0;

	/// <summary>
	///	Community is the community name supplied in the SNMP PDU.	
	/// </summary>
	public string Community { get { return this._Community; } }
	internal string _Community = null;

	/// <summary>
	///	NonRepeaters is the first part of the request.	
	/// </summary>
	public int NonRepeaters { get { return this._NonRepeaters; } }
	/// <summary>
	/// NonRepeaters and MaxRepetitions are kept as received; nothing here checks that either value
	/// is non-negative.
	/// </summary>
	internal int _NonRepeaters = 0;

	/// <summary>
	///	MaxRepetitions is the second part of the request.	
	/// </summary>
	public int MaxRepetitions { get { return this._MaxRepetitions; } }
	internal int _MaxRepetitions = 0;

	/// <summary>
	///	SourceAddress is the address of the remote entity.	
	/// </summary>
	public string SourceAddress { get { return this._SourceAddress; } }
	internal string _SourceAddress = null;

	/// <summary>
	///	The remote port for a connection.	
	/// </summary>
	public int SourcePort { get { return this._SourcePort; } }
	/// <summary>
	/// 0 if the raiser never sets a port.
	/// </summary>
	internal int _SourcePort = 0;
}
}
