namespace nsoftware.core.Interop {
using System;
using System.IO;
using System.Security.Principal;
using System.Security.Cryptography;
internal class SystemHelper{
	static internal TextWriter Writer = null;

	/// <summary>
	/// Milliseconds since 0001-01-01 in local time, not since 1970. There are 10,000 ticks in one
	/// millisecond.
	/// </summary>
	static internal long CurrentTimeMillis() {
		return DateTime.Now.Ticks/10000;
	}

	static internal void CopyArray(Array Base,int Start,Array Target,int TargetStart,int Length) {
		System.Array.Copy(Base,Start,Target,TargetStart,Length);
	}
}; // end of file
}
