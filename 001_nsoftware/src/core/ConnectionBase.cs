using System;
using System.Collections;
using System.IO;
using System.Net.Sockets;
using nsoftware.core.Interop;

namespace nsoftware.core
{
	/// <summary>
	/// The base of the TCP protocol engines: a SocksClient that reads the server's replies line by
	/// line, waits for them under the operation's timeout, and moves data between the connection
	/// and a local file.
	/// </summary>
	internal class ConnectionBase : SocksClient
	{
		/// <summary>First argument of ReadSecondary: send the file as it is, or dot-stuffed.</summary>
		internal const int UseTempFiles = 0;
		internal const int DebugMode = 1;

		private const int ChunkSize = 8192;

		/// <summary>The last reply line taken by WaitForResponse, without its line end.</summary>
		internal StringValue receivedData = ComponentBase.EmptyBuffer;
		/// <summary>The local file that a download is written to or an upload read from.</summary>
		internal StringValue filePath = ComponentBase.EmptyBuffer;
		/// <summary>A file sent after the in-memory data of a request.</summary>
		internal StringValue secondaryFilePath = ComponentBase.EmptyBuffer;
		/// <summary>The start of the running operation, for its timeout.</summary>
		internal long Ticks;
		/// <summary>Bytes of the current upload source sent so far (or the offset to start from).</summary>
		internal int fileOffset;

		private readonly Queue lines = new Queue();
		private readonly ByteBuffer partialLine = new ByteBuffer();
		private FileStream file;

		public ConnectionBase(object owner, object context) : this(owner, null, context)
		{
		}

		public ConnectionBase(object owner, Socket socket, object context) : base(owner, socket, context)
		{
			SetTimeout(60);
		}

		/// <summary>Progress of a transfer: the bytes counted so far and the last block.</summary>
		public virtual void OnPacket(int count, byte[] data)
		{
		}

		/// <summary>
		/// Collects reply lines. A line ends where the socket found its terminator; the lines
		/// wait in order until WaitForResponse takes them. Receiving pauses after each line, so
		/// that an engine can switch its own NotifyData state (e.g. to a listing) before the
		/// data that follows the reply is delivered; WaitForResponse resumes it.
		/// </summary>
		public override void NotifyData(byte[] data, bool lineComplete)
		{
			partialLine.Append(data);
			// With no terminator, a block of BufferSize bytes counts as the line (an IMAP literal).
			if (lineComplete || GetEol().Length == 0 && partialLine.Length() >= GetMaxLineLength())
			{
				lines.Enqueue(MimeHeaderCodec.ToDefaultString(partialLine.ToArray()));
				partialLine.Reset();
				SetAcceptData(false);
			}
		}

		internal void ResetTicks()
		{
			Ticks = SystemHelper.CurrentTimeMillis();
			PendingError = null;
		}

		/// <summary>Stops the running operation: it ends with error 301 and the connection closes.</summary>
		internal void CancelOperation()
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (PendingError == null)
				{
					PendingError = new CoreException(301);
				}
				try
				{
					StartConnection(false, 0L);
				}
				catch (CoreException)
				{
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		/// <summary>Connects to the destination unless already connected, and clears old replies.</summary>
		internal void RunReceiveLoop()
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (IsConnected())
				{
					return;
				}
				lines.Clear();
				partialLine.Reset();
				receivedData = ComponentBase.EmptyBuffer;
				OpenOrClose(true);
				if (PendingError != null)
				{
					throw PendingError;
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		/// <summary>
		/// Takes the next reply line into receivedData, waiting for it until the timeout. When the
		/// server has closed the connection, the rest of an unfinished line is the last reply, and
		/// after it error 32000 tells that the connection is closed.
		/// </summary>
		internal void WaitForResponse()
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				for (;;)
				{
					if (lines.Count > 0)
					{
						receivedData = (StringValue) lines.Dequeue();
						return;
					}
					if (!GetAcceptData())
					{
						SetAcceptData(true);
						continue;
					}
					if (PendingError != null)
					{
						throw PendingError;
					}
					if (!IsConnected())
					{
						if (partialLine.Length() > 0)
						{
							receivedData = MimeHeaderCodec.ToDefaultString(partialLine.ToArray());
							partialLine.Reset();
							return;
						}
						throw new CoreException(32000);
					}
					ReportElapsedTime(Ticks);
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		/// <summary>Lets the engine's NotifyData take the incoming data until the server closes.</summary>
		internal void RunBlockingLoop()
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				while (IsConnected())
				{
					ReportElapsedTime(Ticks);
				}
				if (PendingError != null)
				{
					throw PendingError;
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		/// <summary>Sends the text as it is.</summary>
		internal void SendLine(StringValue text)
		{
			WriteBytes(MimeHeaderCodec.ToDefaultBytes(text));
		}

		internal void SendData(byte[] data)
		{
			WriteBytes(data);
		}

		/// <summary>Sends a command with its line end, when there is one, and waits for the reply.</summary>
		internal void SendPrefixed(StringValue command, StringValue lineEnd)
		{
			if (command != null)
			{
				WriteBytes(MimeHeaderCodec.ToDefaultBytes(StringValue.Concat(command, lineEnd)));
			}
			WaitForResponse();
		}

		/// <summary>Sends the bytes and waits for the reply.</summary>
		internal void SendBytes2(byte[] data)
		{
			WriteBytes(data);
			WaitForResponse();
		}

		/// <summary>Sends data in blocks, telling OnPacket the running count in fileOffset.</summary>
		internal void SendChunk(byte[] data, int direction)
		{
			for (int offset = 0; offset < data.Length; offset += ChunkSize)
			{
				int count = Math.Min(ChunkSize, data.Length - offset);
				WriteRange(data, offset, count);
				fileOffset += count;
				byte[] block = new byte[count];
				Array.Copy(data, offset, block, 0, count);
				OnPacket(fileOffset, block);
			}
		}

		/// <summary>Sends the secondary file, dot-stuffed in DebugMode (mail text).</summary>
		internal void ReadSecondary(int mode, int direction)
		{
			byte[] data = ReadWholeFile(secondaryFilePath);
			if (mode == DebugMode)
			{
				data = MimeHeaderCodec.DotStuff(new ByteBuffer().SetBuffer(data)).ToArray();
			}
			SendChunk(data, direction);
		}

		/// <summary>Sends the local file from fileOffset; in text mode bare LFs go as CRLF.</summary>
		internal void ReadFile(int direction, bool text)
		{
			byte[] data = ReadWholeFile(filePath);
			int start = Math.Min(Math.Max(fileOffset, 0), data.Length);
			byte[] rest = new byte[data.Length - start];
			Array.Copy(data, start, rest, 0, rest.Length);
			if (text)
			{
				rest = MimeHeaderCodec.ToDefaultBytes(StringValue.FromText(MimeHeaderCodec.ToDefaultString(rest).ToString().Replace("\r\n", "\n").Replace("\n", "\r\n")));
			}
			SendChunk(rest, direction);
		}

		private static byte[] ReadWholeFile(StringValue path)
		{
			try
			{
				return File.ReadAllBytes(StringValue.ToNativeString(path));
			}
			catch (Exception e)
			{
				throw new CoreException(e);
			}
		}

		/// <summary>
		/// Opens filePath for writing from its start; SeekFile moves on to resume after the bytes
		/// already there. CloseFile cuts the file where the writing ended.
		/// </summary>
		internal void OpenFile()
		{
			CloseFile();
			try
			{
				file = new FileStream(StringValue.ToNativeString(filePath), FileMode.OpenOrCreate, FileAccess.Write);
			}
			catch (Exception e)
			{
				throw new CoreException(e);
			}
		}

		internal void SeekFile(long offset)
		{
			if (file != null)
			{
				file.Seek(Math.Min(Math.Max(offset, 0), file.Length), SeekOrigin.Begin);
			}
		}

		internal void WriteToFile(byte[] data, byte[] lineEnd)
		{
			if (file == null)
			{
				return;
			}
			try
			{
				file.Write(data, 0, data.Length);
				file.Write(lineEnd, 0, lineEnd.Length);
			}
			catch (Exception e)
			{
				throw new CoreException(e);
			}
		}

		internal void CloseFile()
		{
			if (file != null)
			{
				try
				{
					file.SetLength(file.Position);
					file.Close();
				}
				catch (Exception)
				{
				}
				file = null;
			}
		}

		internal StringValue GetReceivedData()
		{
			return receivedData;
		}

		internal StringValue GetFilePath()
		{
			return filePath;
		}

		internal void SetFilePath(StringValue value)
		{
			filePath = value != null ? value : ComponentBase.EmptyBuffer;
		}

		internal StringValue GetSecondaryFilePath()
		{
			return secondaryFilePath;
		}

		internal void SetSecondaryFilePath(StringValue value)
		{
			secondaryFilePath = value != null ? value : ComponentBase.EmptyBuffer;
		}

		/// <summary>The line end that splits the server's replies.</summary>
		internal void SetLineTerminator(byte[] terminator)
		{
			SetEol(terminator);
		}

		/// <summary>User header text as it goes into a message: ending in one CRLF, or empty.</summary>
		internal static StringValue ExtractBody(StringValue value)
		{
			return MimeMessage.NormalizeHeader(value != null ? value : ComponentBase.EmptyBuffer);
		}
	}
}
