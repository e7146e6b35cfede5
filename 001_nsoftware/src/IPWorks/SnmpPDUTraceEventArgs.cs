namespace nsoftware.IPWorks {
/// <summary>The argument type of the <see cref="Snmp.OnPDUTrace" /> event.</summary>
/// <remarks>
///	This is the argument type of the Snmp.OnPDUTrace event.
/// </remarks>
public class SnmpPDUTraceEventArgs : System.EventArgs {
	/// <summary>
	///	PDUB contains the PDU (protocol data unit) as received.	
	/// </summary>
	public byte[] PDUB { get { byte[] retval = this._PDUB; return retval; } }
	/// <summary>
	/// Holds the raw bytes. The PDU property decodes them through TextCodec on every read, so the
	/// string form is rebuilt each time and never cached.
	/// </summary>
	internal byte[] _PDUB = null;

	/// <summary>
	///	PDU contains the PDU (protocol data unit) as received.	
	/// </summary>
	public string PDU { get { string retval = nsoftware.core.Interop.TextCodec.DecodeText(this.PDUB); return retval; } }

	/// <summary>
	///	SourceAddress is the address of the remote entity.	
	/// </summary>
	public string SourceAddress { get { string retval = this._SourceAddress; return retval; } }
	/// <summary>
	/// Null until the raiser assigns it.
	/// </summary>
	internal string _SourceAddress = null;
}
}
