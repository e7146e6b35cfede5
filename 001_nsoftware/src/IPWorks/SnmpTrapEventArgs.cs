namespace nsoftware.IPWorks {
/// <summary>The argument type of the <see cref="Snmp.OnTrap" /> event.</summary>
/// <remarks>
///	This is the argument type of the Snmp.OnTrap event.
/// </remarks>
public class SnmpTrapEventArgs : System.EventArgs {
	/// <summary>
	///	Community is the community name supplied in the SNMP PDU.	
	/// </summary>
	public string Community { get { string retval = this._Community; return retval; } }
	/// <summary>
	/// This type has no RequestId field. Every field is set by the raiser before handlers run, and
	/// each getter is read-only.
	/// </summary>
	internal string _Community = null;

	/// <summary>
	///	Enterprise is the object identifier that identifies the type of object generating the trap.	
	/// </summary>
	public string Enterprise { get { string retval = this._Enterprise; return retval; } }
	internal string _Enterprise = null;

	/// <summary>
	///	AgentAddress is the IP address of the agent generating the SNMP trap.	
	/// </summary>
	public string AgentAddress { get { string retval = this._AgentAddress; return retval; } }
	/// <summary>
	/// Stored in its own field, separate from SourceAddress, so each keeps whatever value the
	/// raiser assigns.
	/// </summary>
	internal string _AgentAddress = null;

	/// <summary>
	///	GenericType is the generic type identifier that specifies why the trap was generated.	
	/// </summary>
	public int GenericType { get { int retval = this._GenericType; return retval; } }
	/// <summary>
	/// GenericType and SpecificType are plain integers with no mapping or range check here.
	/// </summary>
	internal int _GenericType = 0;

	/// <summary>
	///	SpecificType is the specific trap type identifier that specifies why the trap was generated.	
	/// </summary>
	public int SpecificType { get { int retval = this._SpecificType; return retval; } }
	internal int _SpecificType = 0;

	/// <summary>
	///	The timestamp from the device generating the trap.	
	/// </summary>
	public int TimeStamp { get { int retval = this._TimeStamp; return retval; } }
	/// <summary>
	/// Stored as an int as given, with no unit conversion in this class.
	/// </summary>
	internal int _TimeStamp = 0;

	/// <summary>
	///	SourceAddress is the IP address of the remote entity sending the PDU (may differ from AgentAddress).	
	/// </summary>
	public string SourceAddress { get { string retval = this._SourceAddress; return retval; } }
	internal string _SourceAddress = null;

	/// <summary>
	///	The remote port for a connection.	
	/// </summary>
	public int SourcePort { get { int retval = this._SourcePort; return retval; } }
	internal int _SourcePort = 0;
}
}
