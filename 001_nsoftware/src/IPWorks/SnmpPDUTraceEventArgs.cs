namespace nsoftware.IPWorks {
/// <summary>The argument type of the <see cref="Snmp.OnPDUTrace" /> event.</summary>
/// <remarks>
///	This is the argument type of the Snmp.OnPDUTrace event.
/// </remarks>
public class SnmpPDUTraceEventArgs : System.EventArgs {
	/// <summary>
	///	PDUB contains the PDU (protocol data unit) as received.	
	/// </summary>
	public byte[] PDUB { get { return this._PDUB; } }
	/// <summary>
	/// Holds the raw bytes. The PDU property decodes them through TextCodec on every read, so the
	/// string form is rebuilt each time and never cached.
	/// </summary>
	internal byte[] _PDUB = null;

	/// <summary>
	///	PDU contains the PDU (protocol data unit) as received.	
	/// </summary>
	public string PDU { get { return nsoftware.core.Interop.TextCodec.DecodeText(this.PDUB); } }

	/// <summary>
	///	SourceAddress is the address of the remote entity.	
	/// </summary>
	public string SourceAddress { get { return this._SourceAddress; } }
	/// <summary>
	/// Null until the raiser assigns it.
	/// </summary>
	internal string _SourceAddress = null;
}
}
