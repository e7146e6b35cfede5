using System;
using System.Net;
using System.Net.Sockets;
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

		/// <summary>The error text the server sent after its status byte.</summary>
		internal StringValue reply = ComponentBase.EmptyBuffer;
		private StringValue hostname = ComponentBase.EmptyBuffer;
		private StringValue domain = ComponentBase.EmptyBuffer;
		private StringValue command = ComponentBase.EmptyBuffer;
		/// <summary>The line end of the stderr channel.</summary>
		private byte[] payload = ComponentBase.EmptyBytes;
		/// <summary>Whether a stderr channel is asked for, and its local port (0: any).</summary>
		private bool autoPort = true;
		private int port = 0;
		private bool chosenLocalPort = false;

		/// <summary>Start-up state: the status byte is awaited; after it, data is stdout or reply lines.</summary>
		private bool statusPending = false;
		private bool streaming = false;
		private bool streamAfterStatus = false;
		private byte[] savedTerminator = ComponentBase.EmptyBytes;
		private ByteBuffer statusText = new ByteBuffer();

		private TcpListener stderrListener;
		private Socket stderrSocket;
		private ByteBuffer stderrBuffer = new ByteBuffer();

		public DatagramClient(object context) : base(null, context)
		{
		}

		internal StringValue GetHostname() { return hostname; }
		internal void SetHostname(StringValue value) { hostname = value != null ? value : ComponentBase.EmptyBuffer; }
		internal StringValue GetDomain() { return domain; }
		internal void SetDomain(StringValue value) { domain = value != null ? value : ComponentBase.EmptyBuffer; }

		internal byte[] GetErrEol() { return payload; }
		internal void SetErrEol(byte[] value) { payload = value != null ? value : ComponentBase.EmptyBytes; }
		internal void SetErrEolRange(byte[] value, int offset, int length)
		{
			byte[] copy = new byte[length];
			SystemHelper.CopyArray(value, offset, copy, 0, length);
			payload = copy;
		}

		/// <summary>Stdin of the remote command.</summary>
		internal void SendStdin(byte[] data) { WriteBytes(data); }
		internal void SendStdinRange(byte[] data, int offset, int length) { WriteRange(data, offset, length); }

		internal int GetStderrPort() { return port; }
		internal void SetStderrPort(int value) { port = value; }
		internal bool GetEnableStderr() { return autoPort; }
		internal void SetEnableStderr(bool value) { autoPort = value; }

		internal StringValue GetErrorMessage() { return reply; }
		internal StringValue GetCommand() { return command; }

		/// <summary>Sets the command and, when it is not empty, runs it until the server closes.</summary>
		internal void SetCommand(StringValue value)
		{
			command = value != null ? value : ComponentBase.EmptyBuffer;
			if (command.Length() > 0)
			{
				ResetTicks();
				RunScan(command, true);
			}
		}

		internal void Execute(StringValue value)
		{
			SetCommand(value);
		}

		/// <summary>rsh (and rcp over rsh) needs reserved local ports (512-1023).</summary>
		internal virtual bool UsesReservedPorts()
		{
			return false;
		}

		/// <summary>
		/// Connects, opens the stderr channel when asked, sends the start-up (stderr port, user,
		/// password or remote user, command, each ending in a zero byte) and takes the status byte.
		/// A status other than zero ends with error 311 and the server's text in reply. With
		/// wait, the output goes to OnReply until the server closes; otherwise the connection stays
		/// open with reply lines queued for WaitForResponse.
		/// </summary>
		internal void RunScan(StringValue cmd, bool wait)
		{
			CloseStderr();
			reply = ComponentBase.EmptyBuffer;
			statusText.Reset();
			stderrBuffer.Reset();
			streaming = false;
			// A reply line of the last transfer may have left receiving paused (ConnectionBase).
			SetAcceptData(true);
			streamAfterStatus = wait;
			savedTerminator = GetEol();
			SetEol(NullTerminatorBytes);
			statusPending = true;
			try
			{
				Connect();
				int stderrPort = 0;
				if (autoPort)
				{
					stderrListener = Listen();
					stderrPort = ((IPEndPoint)stderrListener.LocalEndpoint).Port;
				}
				ByteBuffer startup = new ByteBuffer();
				if (stderrPort != 0)
				{
					startup.Append(MimeHeaderCodec.ToDefaultBytes(StringValue.FromText(stderrPort.ToString())));
				}
				startup.Append(NullTerminatorBytes);
				startup.Append(MimeHeaderCodec.ToDefaultBytes(hostname)).Append(NullTerminatorBytes);
				startup.Append(MimeHeaderCodec.ToDefaultBytes(domain)).Append(NullTerminatorBytes);
				startup.Append(MimeHeaderCodec.ToDefaultBytes(cmd)).Append(NullTerminatorBytes);
				WriteBytes(startup.ToArray());

				ThreadLockHelper.AcquireLock(LockObject);
				try
				{
					for (;;)
					{
						if (stderrListener != null && stderrListener.Pending())
						{
							stderrSocket = stderrListener.AcceptSocket();
							StopListener();
						}
						if (!statusPending || !IsConnected())
						{
							break;
						}
						ReportElapsedTime(Ticks);
					}
				}
				finally
				{
					ThreadLockHelper.ReleaseLock(LockObject);
				}
				StopListener();
				if (statusPending)
				{
					statusPending = false;
					SetEol(savedTerminator);
					byte[] text = statusText.ToArray();
					if (text.Length > 1)
					{
						reply = MimeHeaderCodec.ToDefaultStringRange(text, 1, text.Length - 1);
						reply = StringValue.FromText(StringValue.ToNativeString(reply).TrimEnd('\r', '\n'));
					}
					if (reply.Length() == 0 && PendingError != null)
					{
						throw PendingError;
					}
					throw new CoreException(311, reply);
				}
				if (wait)
				{
					RunBlockingLoop();
					ThreadLockHelper.AcquireLock(LockObject);
					try
					{
						while (stderrSocket != null)
						{
							ReportElapsedTime(Ticks);
						}
					}
					finally
					{
						ThreadLockHelper.ReleaseLock(LockObject);
					}
				}
			}
			catch (CoreException)
			{
				if (statusPending)
				{
					statusPending = false;
					SetEol(savedTerminator);
				}
				StopListener();
				CloseStderr();
				throw;
			}
		}

		private void Connect()
		{
			if (chosenLocalPort)
			{
				chosenLocalPort = false;
				SetLocalPort(0);
			}
			if (!UsesReservedPorts() || GetLocalPort() != 0)
			{
				RunReceiveLoop();
				return;
			}
			for (int p = 1023; ; p--)
			{
				SetLocalPort(p);
				try
				{
					RunReceiveLoop();
					chosenLocalPort = true;
					return;
				}
				catch (CoreException e)
				{
					if (p <= 512 || e.GetCode() != (int)SocketError.AddressAlreadyInUse)
					{
						SetLocalPort(0);
						throw;
					}
				}
			}
		}

		private TcpListener Listen()
		{
			if (port != 0 || !UsesReservedPorts())
			{
				try
				{
					TcpListener listener = new TcpListener(IPAddress.Any, port);
					listener.Start();
					return listener;
				}
				catch (SocketException e)
				{
					throw new CoreException(e);
				}
			}
			for (int p = 1023; ; p--)
			{
				try
				{
					TcpListener listener = new TcpListener(IPAddress.Any, p);
					listener.Start();
					return listener;
				}
				catch (SocketException e)
				{
					if (p <= 512)
					{
						throw new CoreException(e);
					}
				}
			}
		}

		private void StopListener()
		{
			if (stderrListener != null)
			{
				try
				{
					stderrListener.Stop();
				}
				catch (SocketException)
				{
				}
				stderrListener = null;
			}
		}

		private void CloseStderr()
		{
			if (stderrSocket != null)
			{
				try
				{
					stderrSocket.Close();
				}
				catch (Exception)
				{
				}
				stderrSocket = null;
			}
		}

		/// <summary>
		/// Sends the local file after the rcp header: takes the sink's answer to the header, sends
		/// the bytes and a zero byte, and takes the sink's answer to the data.
		/// </summary>
		internal void ReadFileFrom(int direction)
		{
			WaitForResponse();
			if (receivedData.Length() > 0)
			{
				throw new CoreException(9311, receivedData);
			}
			fileOffset = 0;
			ReadFile(direction, false);
			SendBytes2(NullTerminatorBytes);
			if (receivedData.Length() > 0)
			{
				throw new CoreException(9311, receivedData);
			}
		}

		public override void NotifyData(byte[] data, bool lineComplete)
		{
			if (statusPending)
			{
				if (lineComplete && data.Length == 0 && statusText.Length() == 0)
				{
					statusPending = false;
					streaming = streamAfterStatus;
					SetEol(savedTerminator);
				}
				else
				{
					statusText.Append(data);
				}
				return;
			}
			if (streaming)
			{
				OnReply(data, lineComplete);
				return;
			}
			base.NotifyData(data, lineComplete);
		}

		/// <summary>Also takes what the stderr channel has received, while any wait runs.</summary>
		internal override void ReportProgress(int progress)
		{
			base.ReportProgress(progress);
			ReadStderr();
		}

		private void ReadStderr()
		{
			if (stderrSocket == null)
			{
				return;
			}
			try
			{
				byte[] buffer = new byte[4096];
				while (stderrSocket != null && stderrSocket.Poll(0, SelectMode.SelectRead))
				{
					int count = stderrSocket.Receive(buffer);
					if (count <= 0)
					{
						FlushStderr();
						CloseStderr();
						return;
					}
					stderrBuffer.Append(buffer, 0, count);
					SplitStderr();
				}
			}
			catch (Exception)
			{
				FlushStderr();
				CloseStderr();
			}
		}

		/// <summary>Gives stderr text to OnPayload by lines of the payload line end, like stdout.</summary>
		private void SplitStderr()
		{
			int max = GetMaxLineLength();
			for (;;)
			{
				int end = payload.Length > 0 ? stderrBuffer.IndexOf(payload) : -1;
				if (end >= 0)
				{
					byte[] line = stderrBuffer.Slice(0, end);
					stderrBuffer.Remove(0, end + payload.Length);
					OnPayload(line, true);
				}
				else if (stderrBuffer.Length() > 0 && (payload.Length == 0 || (max > 0 && stderrBuffer.Length() >= max)))
				{
					int count = (payload.Length == 0 || max <= 0) ? stderrBuffer.Length() : max;
					byte[] chunk = stderrBuffer.Slice(0, count);
					stderrBuffer.Remove(0, count);
					OnPayload(chunk, false);
				}
				else
				{
					return;
				}
			}
		}

		private void FlushStderr()
		{
			if (stderrBuffer.Length() > 0)
			{
				byte[] rest = stderrBuffer.ToArray();
				stderrBuffer.Reset();
				OnPayload(rest, false);
			}
		}

		public virtual void OnPayload(byte[] data, bool lineComplete)
		{
		}

		public virtual void OnReply(byte[] data, bool lineComplete)
		{
		}
	}
}
