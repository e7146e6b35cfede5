using System;

namespace nsoftware.core.Interop {
	/// <summary>A value could not be converted (for example an address that does not parse).</summary>
	internal class ConversionException : Exception {
	}

	/// <summary>No connection arrived on a listening socket in time.</summary>
	internal class AcceptTimeoutException : Exception {
	}
}
