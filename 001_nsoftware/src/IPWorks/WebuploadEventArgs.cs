namespace nsoftware.IPWorks {
/// <summary>
/// Fields are internal, so only this assembly fills them before the event is raised. Handlers get
/// read-only properties.
/// </summary>
public class WebuploadConnectedEventArgs : System.EventArgs {
	internal int _StatusCode;
	/// <summary>
	///   The status code to be returned by the destination HTTP server.
	/// </summary>
	public int StatusCode { get { return _StatusCode; } }
	internal string _Description;
	/// <summary>
	///   The description of the server response.
	/// </summary>
	public string Description { get { return _Description; } }
}

public class WebuploadDisconnectedEventArgs : System.EventArgs {
	internal int _StatusCode;
	/// <summary>
	///   The status code returned by the remote host.
	/// </summary>
	public int StatusCode { get { return _StatusCode; } }
	internal string _Description;
	/// <summary>
	///   The description of the disconnection.
	/// </summary>
	public string Description { get { return _Description; } }
}

public class WebuploadErrorEventArgs : System.EventArgs {
	internal int _ErrorCode;
	/// <summary>
	///   The error code.
	/// </summary>
	public int ErrorCode { get { return _ErrorCode; } }
	internal string _Description;
	/// <summary>
	///   A description of the error.
	/// </summary>
	public string Description { get { return _Description; } }
}

public class WebuploadHeaderEventArgs : System.EventArgs {
	internal string _Field;
	/// <summary>
	///   The name of the header field being returned.
	/// </summary>
	public string Field { get { return _Field; } }
	internal string _Value;
	/// <summary>
	///   The data for the corresponding header field.
	/// </summary>
	public string Value { get { return _Value; } }
}

/// <summary>
/// Expires is kept as a string rather than a DateTime, so no date parsing happens here. Secure is
/// the only field that is not a string.
/// </summary>
public class WebuploadSetCookieEventArgs : System.EventArgs {
	internal string _Name;
	/// <summary>
	///   The name of the cookie to be set.
	/// </summary>
	public string Name { get { return _Name; } }
	internal string _Value;
	/// <summary>
	///   The value to be stored for the cookie.
	/// </summary>
	public string Value { get { return _Value; } }
	internal string _Expires;
	/// <summary>
	///   The expiration date for this cookie.
	/// </summary>
	public string Expires { get { return _Expires; } }
	internal string _Domain;
	/// <summary>
	///   The domain from which this cookie can be returned.
	/// </summary>
	public string Domain { get { return _Domain; } }
	internal string _Path;
	/// <summary>
	///   The path within the specified domain for which this cookie is valid.
	/// </summary>
	public string Path { get { return _Path; } }
	internal bool _Secure;
	/// <summary>
	///   The secure flag of the cookie.
	/// </summary>
	public bool Secure { get { return _Secure; } }
}

/// <summary>
/// BytesTransferred is a separate field; nothing here ties it to the length of TextB.
/// </summary>
public class WebuploadTransferEventArgs : System.EventArgs {
	internal int _BytesTransferred;
	/// <summary>
	///   The number of bytes transferred from the service provider.
	/// </summary>
	public int BytesTransferred { get { return _BytesTransferred; } }
	/// <summary>
	/// TextB returns the stored array itself, not a copy, so a handler that changes its bytes also
	/// changes what Text decodes. Text runs TextCodec on every read, so cache it if you need it
	/// more than once.
	/// </summary>
	internal byte[] _TextB;
	/// <summary>
	///   The bytes of the segment just retrieved from the server.
	/// </summary>
	public byte[] TextB { get { return _TextB; } }

	/// <summary>
	///   The text of the segment just retrieved from the server.
	/// </summary>
	public string Text { get { return nsoftware.core.Interop.TextCodec.DecodeText(TextB); } }
}
}
