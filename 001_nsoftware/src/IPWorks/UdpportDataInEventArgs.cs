namespace nsoftware.IPWorks {
/// <summary>
/// DatagramB holds the array as delivered. Datagram decodes it with TextCodec on every read, so
/// binary payloads should be read through DatagramB.
/// </summary>
public class UdpportDataInEventArgs : System.EventArgs {
	internal byte[] _DatagramB;
	/// <summary>
	///   The text of the received datagram.
	/// </summary>
	public byte[] DatagramB { get { return _DatagramB; } }

	/// <summary>
	///   The text of the received datagram.
	/// </summary>
	public string Datagram { get { return nsoftware.core.Interop.TextCodec.DecodeText(DatagramB); } }

	internal string _SourceAddress;
	/// <summary>
	///   The source address that the received datagram claims to have originated from.
	/// </summary>
	public string SourceAddress { get { return _SourceAddress; } }
	internal int _SourcePort;
	/// <summary>
	///   The port that the received datagram claims to have originated from.
	/// </summary>
	public int SourcePort { get { return _SourcePort; } }
}
}
