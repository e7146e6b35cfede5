namespace nsoftware.core.Interop {
/// <summary>
/// The base class acts as an empty sequence: Next gives null and HasMore gives false.
/// </summary>
internal class TokenEnumerator {
	public virtual object Next() {
		object s=null;

		return s;
	}

	public virtual bool HasMore() {
		return false;
	}
}; // end of file
}
