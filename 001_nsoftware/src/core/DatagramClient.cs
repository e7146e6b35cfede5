using System;
using nsoftware.core.Interop;

namespace nsoftware.core
{
	/// <summary>
	/// The TCP client of the r-commands (rexec, rsh, rcp): the start-up exchange, the command's
	/// output, and the optional stderr channel.
	/// </summary>
	internal class DatagramClient : ConnectionBase
	{
		internal static byte[] NullTerminatorBytes = new byte[] { 0 };
		internal static StringValue NullTerminator = StringValue.FromText("\0");

		/// <summary>The error text the server sent on the stderr channel or after its status byte.</summary>
		internal StringValue reply = ComponentBase.EmptyBuffer;
		private StringValue hostname = ComponentBase.EmptyBuffer;
		private StringValue domain = ComponentBase.EmptyBuffer;

		internal StringValue GetHostname() { return hostname; }
		internal void SetHostname(StringValue value) { hostname = value; }
		internal StringValue GetDomain() { return domain; }
		internal void SetDomain(StringValue value) { domain = value; }
		private int port;
		private bool autoPort = true;
		internal int GetPort() { return port; }
		internal void SetPort(int value) { port = value; }
		internal bool IsAutoPort() { return autoPort; }
		internal void SetAutoPort(bool value) { autoPort = value; }

		internal void RunScan(StringValue command, bool stderr)
		{
			throw new CoreException(1);
		}

		internal void ReadFileFrom(int direction)
		{
			throw new CoreException(1);
		}

		public DatagramClient(object context) : base(null, context)
		{
		}

		public virtual void OnPayload(byte[] data, bool lineComplete)
		{
		}

		public virtual void OnReply(byte[] data, bool lineComplete)
		{
		}
	}
}
