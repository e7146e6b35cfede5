namespace nsoftware.IPWorks {
/// <summary>The argument type of the <see cref="Snmp.OnGetResponse" /> event.</summary>
/// <remarks>
///	This is the argument type of the Snmp.OnGetResponse event.
/// </remarks>
public class SnmpGetResponseEventArgs : System.EventArgs {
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
	internal string _Community = null;

	/// <summary>
	///	ErrorStatus is the status of the response.	
	/// </summary>
	public int ErrorStatus { get { return this._ErrorStatus; } }
	/// <summary>
	/// ErrorStatus and ErrorIndex are stored as plain integers. Nothing here checks that ErrorIndex
	/// falls within the request.
	/// </summary>
	internal int _ErrorStatus = 0;

	/// <summary>
	///	ErrorIndex is the index of the object in the request causing the error.	
	/// </summary>
	public int ErrorIndex { get { return this._ErrorIndex; } }
	internal int _ErrorIndex = 0;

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
