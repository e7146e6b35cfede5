namespace nsoftware.IPWorks {
/// <summary>The argument type of the <see cref="Snmp.OnTrap" /> event.</summary>
/// <remarks>
///	This is the argument type of the Snmp.OnTrap event.
/// </remarks>
public class SnmpTrapEventArgs : System.EventArgs {
	/// <summary>
	///	Community is the community name supplied in the SNMP PDU.	
	/// </summary>
	public string Community { get { return this._Community; } }
	/// <summary>
	/// This type has no RequestId field. Every field is set by the raiser before handlers run, and
	/// each getter is read-only.
	/// </summary>
	internal string _Community = null;

	/// <summary>
	///	Enterprise is the object identifier that identifies the type of object generating the trap.	
	/// </summary>
	public string Enterprise { get { return this._Enterprise; } }
	internal string _Enterprise = null;

	/// <summary>
	///	AgentAddress is the IP address of the agent generating the SNMP trap.	
	/// </summary>
	public string AgentAddress { get { return this._AgentAddress; } }
	/// <summary>
	/// Stored in its own field, separate from SourceAddress, so each keeps whatever value the
	/// raiser assigns.
	/// </summary>
	internal string _AgentAddress = null;

	/// <summary>
	///	GenericType is the generic type identifier that specifies why the trap was generated.	
	/// </summary>
	public int GenericType { get { return this._GenericType; } }
	/// <summary>
	/// GenericType and SpecificType are plain integers with no mapping or range check here.
	/// </summary>
	internal int _GenericType = 0;

	/// <summary>
	///	SpecificType is the specific trap type identifier that specifies why the trap was generated.	
	/// </summary>
	public int SpecificType { get { return this._SpecificType; } }
	internal int _SpecificType = 0;

	/// <summary>
	///	The timestamp from the device generating the trap.	
	/// </summary>
	public int TimeStamp { get { return this._TimeStamp; } }
	/// <summary>
	/// Stored as an int as given, with no unit conversion in this class.
	/// </summary>
	internal int _TimeStamp = 0;

	/// <summary>
	///	SourceAddress is the IP address of the remote entity sending the PDU (may differ from AgentAddress).	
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
