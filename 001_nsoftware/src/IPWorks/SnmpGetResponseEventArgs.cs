namespace nsoftware.IPWorks {
/// <summary>The argument type of the <see cref="Snmp.OnGetResponse" /> event.</summary>
/// <remarks>
///	This is the argument type of the Snmp.OnGetResponse event.
/// </remarks>
public class SnmpGetResponseEventArgs : System.EventArgs {
	/// <summary>
	///	RequestId is the ID of the request (as given by the remote entity).	
	/// </summary>
	public int RequestId { get { int retval = this._RequestId; return retval; } }
	/// <summary>
	/// Filled in before handlers run and exposed read-only. Numbers default to 0 and strings to
	/// null.
	/// </summary>
	internal int _RequestId = 0;

	/// <summary>
	///	Community is the community name supplied in the SNMP PDU.	
	/// </summary>
	public string Community { get { string retval = this._Community; return retval; } }
	internal string _Community = null;

	/// <summary>
	///	ErrorStatus is the status of the response.	
	/// </summary>
	public int ErrorStatus { get { int retval = this._ErrorStatus; return retval; } }
	/// <summary>
	/// ErrorStatus and ErrorIndex are stored as plain integers. Nothing here checks that ErrorIndex
	/// falls within the request.
	/// </summary>
	internal int _ErrorStatus = 0;

	/// <summary>
	///	ErrorIndex is the index of the object in the request causing the error.	
	/// </summary>
	public int ErrorIndex { get { int retval = this._ErrorIndex; return retval; } }
	internal int _ErrorIndex = 0;

	/// <summary>
	///	SourceAddress is the address of the remote entity.	
	/// </summary>
	public string SourceAddress { get { string retval = this._SourceAddress; return retval; } }
	internal string _SourceAddress = null;

	/// <summary>
	///	The remote port for a connection.	
	/// </summary>
	public int SourcePort { get { int retval = this._SourcePort; return retval; } }
	/// <summary>
	/// 0 if the raiser never sets a port.
	/// </summary>
	internal int _SourcePort = 0;
}
}
