using System;
using nsoftware.core.Interop;
using nsoftware.core;
namespace nsoftware.IPWorks {
	/// <summary>
	/// The HttpConnectedEventArgs type.
	/// </summary>
public class HttpConnectedEventArgs : System.EventArgs {
	/// <summary>
	/// The fields are internal so the component can fill them before raising the event. Handlers
	/// see only read-only getters and cannot change what later handlers receive.
	/// </summary>
	internal int _StatusCode;
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpConnectedEventArgs.StatusCode']/*" />
	public int StatusCode
		{
			get {
				return _StatusCode;
			}
		}

	/// <summary>
	/// The description is stored already converted to a native string, so reading it needs no
	/// conversion.
	/// </summary>
	internal string _Description;
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpConnectedEventArgs.Description']/*" />
	public string Description
		{
			get {
				return _Description;
			}
		}

}

	/// <summary>
	/// The HttpDisconnectedEventArgs type.
	/// </summary>
public class HttpDisconnectedEventArgs : System.EventArgs {
	internal int _StatusCode;
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpDisconnectedEventArgs.StatusCode']/*" />
	public int StatusCode
		{
			get {
				return _StatusCode;
			}
		}

	internal string _Description;
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpDisconnectedEventArgs.Description']/*" />
	public string Description
		{
			get {
				return _Description;
			}
		}

}

	/// <summary>
	/// The HttpEndTransferEventArgs type.
	/// </summary>
public class HttpEndTransferEventArgs : System.EventArgs {
	/// <summary>
	/// Direction is left as the raw int and is not mapped to an enum.
	/// </summary>
	internal int _Direction;
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpEndTransferEventArgs.Direction']/*" />
	public int Direction
		{
			get {
				return _Direction;
			}
		}

}

	/// <summary>
	/// The HttpErrorEventArgs type.
	/// </summary>
public class HttpErrorEventArgs : System.EventArgs {
	internal int _ErrorCode;
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpErrorEventArgs.ErrorCode']/*" />
	public int ErrorCode
		{
			get {
				return _ErrorCode;
			}
		}

	internal string _Description;
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpErrorEventArgs.Description']/*" />
	public string Description
		{
			get {
				return _Description;
			}
		}

}

	/// <summary>
	/// The HttpHeaderEventArgs type.
	/// </summary>
public class HttpHeaderEventArgs : System.EventArgs {
	internal string _Field;
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpHeaderEventArgs.Field']/*" />
	public string Field
		{
			get {
				return _Field;
			}
		}

	internal string _Value;
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpHeaderEventArgs.Value']/*" />
	public string Value
		{
			get {
				return _Value;
			}
		}

}

	/// <summary>
	/// The HttpSetCookieEventArgs type.
	/// </summary>
public class HttpSetCookieEventArgs : System.EventArgs {
	internal string _Name;
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpSetCookieEventArgs.Name']/*" />
	public string Name
		{
			get {
				return _Name;
			}
		}

	internal string _Value;
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpSetCookieEventArgs.Value']/*" />
	public string Value
		{
			get {
				return _Value;
			}
		}

	/// <summary>
	/// Expires is kept as the text sent by the server and is not parsed, so a malformed date
	/// reaches the handler unchanged.
	/// </summary>
	internal string _Expires;
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpSetCookieEventArgs.Expires']/*" />
	public string Expires
		{
			get {
				return _Expires;
			}
		}

	internal string _Domain;
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpSetCookieEventArgs.Domain']/*" />
	public string Domain
		{
			get {
				return _Domain;
			}
		}

	internal string _Path;
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpSetCookieEventArgs.Path']/*" />
	public string Path
		{
			get {
				return _Path;
			}
		}

	/// <summary>
	/// Secure is a plain flag carried over from the cookie as it was received.
	/// </summary>
	internal bool _Secure;
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpSetCookieEventArgs.Secure']/*" />
	public bool Secure
		{
			get {
				return _Secure;
			}
		}

}

	/// <summary>
	/// The HttpStartTransferEventArgs type.
	/// </summary>
public class HttpStartTransferEventArgs : System.EventArgs {
	internal int _Direction;
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpStartTransferEventArgs.Direction']/*" />
	public int Direction
		{
			get {
				return _Direction;
			}
		}

}

	/// <summary>
	/// The HttpTransferEventArgs type.
	/// </summary>
public class HttpTransferEventArgs : System.EventArgs {
	internal int _Direction;
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpTransferEventArgs.Direction']/*" />
	public int Direction
		{
			get {
				return _Direction;
			}
		}

	/// <summary>
	/// This is the byte count for this single notification, reported as an int.
	/// </summary>
	internal int _BytesTransferred;
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpTransferEventArgs.BytesTransferred']/*" />
	public int BytesTransferred
		{
			get {
				return _BytesTransferred;
			}
		}

	/// <summary>
	/// The getter returns the stored array itself, so a handler that changes its contents changes
	/// them for every later reader of this args object.
	/// </summary>
	internal byte[] _TextB;
	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpTransferEventArgs.Text']/*" />
	public byte[] TextB
		{
			get {
				return _TextB;
			}
		}

	/// <include file="IPWorksCF.xml" path="docs/doc[@for='HttpTransferEventArgs.Text']/*" />
	public string Text
		{
			// Each read decodes TextB again with TextCodec and returns a new string. A handler
			// that reads it more than once should cache the result.
			get {
				return TextCodec.DecodeText(TextB);
			}
		}

}
}
