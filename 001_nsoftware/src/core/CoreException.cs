using System;
using System.Net.Sockets;
using nsoftware.core.Interop;

namespace nsoftware.core {
	/// <summary>
	/// The error every engine throws and reports: a numeric code and a description.
	/// </summary>
	internal class CoreException : Exception {
		private readonly int code;
		private readonly StringValue description;

		internal CoreException() : this(0) {}

		internal CoreException(int code) : this(code, StringValue.FromText("Error " + code + ".")) {}

		internal CoreException(int code, StringValue description) : base(StringValue.ToNativeString(description)) {
			this.code = code;
			this.description = description;
		}

		internal CoreException(StringValue description) : this(0, description) {}

		/// <summary>Socket errors keep their system code; another CoreException keeps its own.</summary>
		internal CoreException(Exception e) : this(CodeOf(e), StringValue.FromText(e.Message)) {}

		private static int CodeOf(Exception e) {
			if (e is CoreException) return ((CoreException) e).code;
			if (e is SocketException) return ((SocketException) e).ErrorCode;
			return 0;
		}

		internal int GetCode() { return code; }
		internal int GetMessageType() { return code; }
		internal StringValue GetDescription() { return description; }
		internal StringValue GetMessage() { return description; }
	}
}
