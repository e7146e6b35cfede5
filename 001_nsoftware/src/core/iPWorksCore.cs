/*
 * Implements a POP3 mail client, a remote file copy client and two relays for remote command
 * output, plus the header-line parsing the mail client uses. Pop3Client and RemoteFileUploader
 * share one pattern. A public call goes through Run, which admits one action at a time under
 * LockObject. Run stores the first CoreException in PendingError and throws it from its finally
 * block after clearing the active action. Incoming bytes reach NotifyData, which either hands
 * command replies to the base class (filling receivedData) or treats them as message or file
 * content, depending on a state field. Callbacks go to the owner only when it implements the
 * matching events interface.
 */
using System;
using System.IO;
using System.Threading;
using nsoftware.core.Interop;

namespace nsoftware.core
{
	/// <summary>
	/// POP3 client. receiveState switches NotifyData between command replies, header lines and body
	/// lines, and RetrieveCore waits for that state to return to StateCommand.
	/// </summary>
	internal class Pop3Client : ConnectionBase
	{
		internal const int DefaultPort = 110;

		internal const int DefaultSslPort = 995;

		private const int StateCommand = 0;

		private const int StateHeaders = 1;

		private const int StateBody = 2;

		internal const int ActionNone = 0;

		internal const int ActionLogin = 1;

		internal const int ActionQuit = 2;

		internal const int ActionRetrieve = 3;

		internal const int ActionDelete = 4;

		internal const int ActionReset = 5;

		internal const int ActionCustomCommand = 6;

		internal const int ActionStat = 7;

		internal const int ActionList = 8;

		internal const int ActionUidl = 9;

		/// <summary>
		/// Line count for TOP; zero or less means a full RETR. SetTopLines stores negatives as 0.
		/// </summary>
		private int topLines;

		/// <summary>
		/// Body bytes counted during a retrieve after dot removal, plus 2 per completed line for
		/// the CRLF, reported with each data block.
		/// </summary>
		private int bytesRead;

		/// <summary>
		/// Rebuilt header text of the current message; null when CreateBuffers found Ticks at zero
		/// or SetMessageNumber cleared it.
		/// </summary>
		private ByteBuilder messageBuffer;

		/// <summary>
		/// Raw body bytes of the current message, kept under the same rules as messageBuffer.
		/// </summary>
		private ByteBuffer bodyBuffer;

		/// <summary>
		/// True when the next body chunk begins a new line, so a leading dot is only examined at
		/// line starts.
		/// </summary>
		private bool atLineStart;

		private bool loginFlag;

		private IPop3Events pop3Events;

		private int currentAction = ActionNone;

		private int receiveState = StateCommand;

		private int messageCount = 0;

		private int mailboxSize = 0;

		private int messageNumber = 1;

		private StringValue customCommand = StringValue.FromText("");

		private StringValue userName = StringValue.FromText("");

		private StringValue password = StringValue.FromText("");

		/// <summary>
		/// Name of the last header line that had one, so folded continuation lines are handled as
		/// part of that header.
		/// </summary>
		private StringValue lastHeaderName = StringValue.FromText("");

		public Pop3Client(object owner, object context) : base(owner, context)
		{
			if (owner is IPop3Events)
			{
				this.pop3Events = (IPop3Events)owner;
			}

			// Replies and message lines are split on CRLF. Buffer and line limits of 20000 bound a
			// single received line.
			this.SetEol(ComponentBase.CrLfPattern);

			try
			{
				this.SetInBufferSize(20000);
				this.SetMaxLineLength(20000);
				// Port 995 when the owner is a MessageSource, otherwise 110. Setup errors here are
				// swallowed so construction cannot fail.
				SetDestinationPort(owner is MessageSource ? DefaultSslPort : DefaultPort);
			}
			catch (CoreException)
			{
			}
		}

		public void Login()
		{
			this.ExecuteAction(ActionLogin);
		}

		public void Delete()
		{
			this.ExecuteAction(ActionDelete);
		}

		public void Disconnect()
		{
			this.ExecuteAction(ActionQuit);
		}

		public void Cancel()
		{
			this.ExecuteAction(ActionNone);
		}

		public void Reset()
		{
			this.ExecuteAction(ActionReset);
		}

		public void Retrieve()
		{
			this.ExecuteAction(ActionRetrieve);
		}

		/// <summary>
		/// Sends one command and requires the reply in receivedData to start with '+', otherwise it
		/// throws code 171 carrying the reply text. PASS commands are masked in the status trace,
		/// so the password never reaches the trace event.
		/// </summary>
		private void SendCommand(StringValue command)
		{
			if (command != null)
			{
				// A null command is not traced, but its reply still goes through the '+' check
				// below.
				RaiseStatus(0, command.StartsWithText("PASS ") ? StringValue.FromText("PASS ********") : command);
			}
			SendPrefixed(command, ComponentBase.NewLine);
			RaiseStatus(1, receivedData);
			if (!receivedData.StartsWithText("+"))
			{
				throw new CoreException(171, receivedData);
			}
		}

		/// <summary>
		/// Does nothing when already connected. Otherwise it zeroes the STAT results, starts
		/// receiving, resets the message number to 1, and checks the first reply, USER and PASS in
		/// that order.
		/// </summary>
		private void LoginCore()
		{
			if (IsConnected())
			{
				return;
			}
			messageCount = mailboxSize = 0;
			RaiseStatus(2, StringValue.FromText("Connecting to mail server."));

			loginFlag = false;
			RunReceiveLoop();
			SetMessageNumber(1);

			try
			{
				SendCommand((StringValue)null);
				SendCommand(StringValue.Concat(StringValue.FromText("USER "), userName));
				SendCommand(StringValue.Concat(StringValue.FromText("PASS "), password));
			}
			catch (CoreException e)
			{
				// Any failed step closes the session before the original error is rethrown. An
				// error from the logout itself is dropped so it cannot hide the login error.
				try
				{
					LogoutCore();
				}
				catch (CoreException)
				{
				}
				throw e;
			}
		}

		private void LogoutCore()
		{
			if (!IsConnected()) return;
			try
			{
				RaiseStatus(2, StringValue.FromText("Forcing disconnection from POP server."));

				SendCommand(StringValue.FromText("QUIT"));
			}
			finally
			{
				// Runs even if QUIT fails, so the connection is closed on either outcome.
				OpenOrClose(false);
			}
		}

		/// <summary>
		/// With Ticks at zero no buffers are kept, and GetMessageHeaders and GetMessageText then
		/// return empty values. Otherwise each retrieve starts with fresh, empty buffers.
		/// </summary>
		private void CreateBuffers()
		{
			if (Ticks == 0L)
			{
				messageBuffer = null;
				bodyBuffer = null;
			}
			else
			{
				messageBuffer = new ByteBuilder();
				bodyBuffer = new ByteBuffer();
			}
		}

		/// <summary>
		/// Builds the command under the lock, for example "RETR 3", or "TOP 3 10" when topLines is
		/// 10. It then sends the command outside the lock and switches NotifyData into header mode.
		/// </summary>
		private void RetrieveCore()
		{
			StringValue command;
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				CreateBuffers();

				string text;
				if (topLines <= 0)
				{
					text = string.Concat("RETR ", messageNumber);
				}
				else
				{
					text = string.Concat(new object[] { "TOP ", messageNumber, " ", topLines });
				}
				command = StringValue.FromText(text);
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}

			SendCommand(command);

			// Set only after the '+' reply, so the status line itself is handled as a command
			// reply and not as a header.
			receiveState = StateHeaders;
			bytesRead = 0;
			SetAcceptData(true);
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				SetWorker(Thread.CurrentThread);
				// NotifyData sets receiveState back to StateCommand when it sees the lone "."
				// line. A dropped connection ends the wait with code 32000.
				while (receiveState != StateCommand)
				{
					if (!IsConnected())
					{
						throw new CoreException(32000);
					}

					ReportElapsedTime(Ticks);
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
			SetAcceptData(false);
		}

		private void StatCore()
		{
			SendCommand(StringValue.FromText("STAT"));
			// Parses a reply such as "+OK 12 5000". The count starts at index 4, and a search for
			// the next space from index 5 finds index 6, giving count 12 and size 5000.
			int loc1 = receivedData.IndexOfCharFrom(' ', 5);
			StringValue temp = StringValue.FromText(receivedData.SubstringRange(4, loc1));
			messageCount = int.Parse(StringValue.ToNativeString(temp));
			temp = StringValue.FromText(receivedData.SubstringFrom(loc1 + 1));
			mailboxSize = int.Parse(StringValue.ToNativeString(temp));
		}

		private void ListCore()
		{
			SendCommand(StringValue.FromText(string.Concat("LIST ", messageNumber)));
		}

		private void UidlCore()
		{
			SendCommand(StringValue.FromText(string.Concat("UIDL ", messageNumber)));
		}

		/// <summary>
		/// Also resets HeaderCodec, whose charset state, taken from Content-Type headers, drives
		/// body decoding in NotifyData. Run calls this before every action.
		/// </summary>
		internal void ResetTicks()
		{
			base.ResetTicks();
			HeaderCodec.ResetMode();
		}

		public void ExecuteAction(int action)
		{
			Run(action);
		}

		/// <summary>
		/// ActionNone cancels whatever is running and does not take the action slot. Any other
		/// action throws code 174 while another one is active.
		/// </summary>
		private void Run(int action)
		{
			if (action == ActionNone)
			{
				CancelOperation();
				return;
			}
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (currentAction != ActionNone) throw new CoreException(174);
				ResetTicks();
				currentAction = action;
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}

			try
			{
				try
				{
					int keyCondition = action;
					switch (keyCondition)
					{
						case ActionLogin:
						{
							this.LoginCore();
						}
						break;
						case ActionQuit:
						{
							this.LogoutCore();
						}
						break;
						case ActionReset:
						{
							SendCommand(StringValue.FromText("RSET"));
						}
						break;
						case ActionDelete:
						{
							SendCommand(StringValue.FromText(string.Concat("DELE ", messageNumber)));
						}
						break;
						case ActionRetrieve:
						{
							this.RetrieveCore();
						}
						break;
						case ActionStat:
						{
							this.StatCore();
						}
						break;
						case ActionList:
						{
							this.ListCore();
						}
						break;
						case ActionUidl:
						{
							this.UidlCore();
						}
						break;
						case ActionCustomCommand:
						{
							if (customCommand.Length() > 0)
							{
								SendCommand(customCommand);
							}
						}
						break;
					}
				}
				catch (CoreException z)
				{
					// Keeps the first error recorded, whether set here or earlier through
					// PendingError, so later failures do not replace it.
					if (PendingError == null)
					{
						PendingError = z;
					}
				}
			}
			finally
			{
				ThreadLockHelper.AcquireLock(LockObject);
				try
				{
					// The slot is freed before any error is thrown, so a failed action does not
					// block the next one.
					currentAction = ActionNone;
					if (PendingError != null)
					{
						// For code 201 a StartConnection(false, 0) call is attempted first and its
						// own failure is ignored. The pending error is thrown either way.
						if (PendingError.GetCode() == 201)
						{
							try
							{
								StartConnection(false, 0L);
							}
							catch (CoreException)
							{
							}
						}

						throw PendingError;
					}
				}
				finally
				{
					ThreadLockHelper.ReleaseLock(LockObject);
				}
			}
		}

		public int GetCurrentAction()
		{
			return currentAction;
		}

		public StringValue GetMailServer()
		{
			return GetDestinationHost();
		}

		public void SetMailServer(StringValue value)
		{
			SetDestinationHost(value);
		}

		public int GetMailPort()
		{
			return GetDestinationPort();
		}

		public void SetMailPort(int value)
		{
			SetDestinationPort(value);
		}

		public StringValue GetUser()
		{
			return userName;
		}

		public void SetUser(StringValue value)
		{
			userName = (value != null) ? value : ComponentBase.EmptyBuffer;
		}

		public StringValue GetPassword()
		{
			return password;
		}

		public void SetPassword(StringValue value)
		{
			password = (value != null) ? value : ComponentBase.EmptyBuffer;
		}

		/// <summary>
		/// Returns the UIDL id, or an empty value when disconnected or on any failure. For "+OK 2
		/// abc123" the space after index 4 is at index 5, giving "abc123".
		/// </summary>
		public StringValue GetUniqueId()
		{
			StringValue retVal;
			if (!IsConnected())
			{
				retVal = StringValue.FromText("");
			}
			else
			{
				try
				{
					Run(ActionUidl);
					retVal = StringValue.FromText(receivedData.SubstringFrom(receivedData.IndexOfCharFrom(' ', 4) + 1));
				}
				catch (Exception)
				{
					retVal = StringValue.FromText("");
				}
			}
			return retVal;
		}

		/// <summary>
		/// Each call sends STAT. Failures are swallowed, and the last stored count is returned,
		/// which is 0 after a fresh login.
		/// </summary>
		public int GetMessageCount()
		{
			try
			{
				Run(ActionStat);
			}
			catch (Exception)
			{
			}
			return messageCount;
		}

		public int GetMailboxSize()
		{
			try
			{
				Run(ActionStat);
			}
			catch (Exception)
			{
			}
			return mailboxSize;
		}

		public int GetMessageNumber()
		{
			return messageNumber;
		}

		/// <summary>
		/// Values below 1 become 1. The kept headers and body are discarded, so they describe only
		/// the message most recently retrieved by number.
		/// </summary>
		public void SetMessageNumber(int value)
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				messageNumber = (value < 1) ? 1 : value;
				messageBuffer = null;
				bodyBuffer = null;
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		/// <summary>
		/// Sends LIST for the current number and parses the size after the second space, for
		/// example 320 from "+OK 2 320". Returns 0 when disconnected or on any failure.
		/// </summary>
		public int GetMessageSize()
		{
			int retVal;
			if (!IsConnected())
			{
				retVal = 0;
			}
			else
			{
				try
				{
					Run(ActionList);
					retVal = int.Parse(receivedData.SubstringFrom(receivedData.IndexOfCharFrom(' ', 4) + 1));
				}
				catch (Exception)
				{
					retVal = 0;
				}
			}
			return retVal;
		}

		public int GetTopLines()
		{
			return topLines;
		}

		public void SetTopLines(int value)
		{
			topLines = (value > 0) ? value : 0;
		}

		/// <summary>
		/// A null command becomes empty, and Run then sends nothing for it but still runs the busy
		/// check and error handling.
		/// </summary>
		public void SendCustomCommand(StringValue command)
		{
			customCommand = (command != null) ? command : ComponentBase.EmptyBuffer;
			Run(ActionCustomCommand);
		}

		public StringValue GetMessageHeaders()
		{
			StringValue retVal;
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				retVal = (messageBuffer != null) ? messageBuffer.ToByteString() : ComponentBase.EmptyBuffer;
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}

			return retVal;
		}

		/// <summary>
		/// Decodes the body with the charset set from Content-Type. If decoding throws a
		/// CoreException, the raw bytes are returned as text.
		/// </summary>
		public StringValue GetMessageText()
		{
			StringValue retVal;
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (bodyBuffer == null)
				{
					retVal = ComponentBase.EmptyBuffer;
				}
				else
				{
					try
					{
						retVal = bodyBuffer.DecodeString();
					}
					catch (CoreException)
					{
						retVal = bodyBuffer.ToStringValue();
					}
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}

			return retVal;
		}

		/// <summary>
		/// Replaces messageBuffer, the same buffer that GetMessageHeaders and GetBodyText return.
		/// </summary>
		internal void SetMessageText(StringValue text)
		{
			messageBuffer = new ByteBuilder(StringValue.ToNativeString(text));
		}

		internal StringValue GetBodyText()
		{
			return GetMessageHeaders();
		}

		internal void SetMessageBytes(byte[] data)
		{
			bodyBuffer = new ByteBuffer().SetBuffer(data);
		}

		internal byte[] GetMessageBytes()
		{
			return (bodyBuffer == null) ? ComponentBase.EmptyBytes : bodyBuffer.ToArray();
		}

		public override void NotifyConnectResult(CoreException error)
		{
			base.NotifyConnectResult(error);
			if (error == null)
			{
				RaiseStatus(2, StringValue.FromText("Connected."));
			}
			else
			{
				// Any connect error is reported as code 172, not as the original code.
				NotifyError(new CoreException(172));
			}
		}

		public override void NotifyDisconnect(CoreException error)
		{
			base.NotifyDisconnect(error);
			if (error == null)
			{
				RaiseStatus(2, StringValue.FromText("Disonnected."));
			}
			else
			{
				NotifyError(new CoreException(172));
			}
		}

		/// <summary>
		/// Routes incoming data by receiveState. Header lines are only handled once complete, while
		/// body data may arrive as partial chunks with lineComplete false.
		/// </summary>
		public override void NotifyData(byte[] data, bool lineComplete)
		{
			switch (receiveState)
			{
				case StateCommand:
				{
					base.NotifyData(data, lineComplete);
				}
				break;
				case StateHeaders:
				{
					if (lineComplete)
					{
						// The empty line ends the headers. The output file is opened now, if a
						// path is set, so it receives only body bytes. An open failure is
						// reported, not thrown.
						if (data.Length == 0)
						{
							if (filePath.Length() > 0)
							{
								try
								{
									this.OpenFile();
								}
								catch (CoreException e)
								{
									NotifyError(e);
								}
							}

							atLineStart = true;
							receiveState = StateBody;
							this.RaiseHeadersEnd();
						}
						else
						{
							StringValue line = MimeHeaderCodec.ToAsciiString(data);
							StringValue name = HeaderParser.ExtractHeaderName(line);
							StringValue value = HeaderParser.ExtractHeaderValue(line);
							// Folded continuation lines have an empty name, so lastHeaderName
							// keeps the previous header. A continued Content-Type or Subject is
							// then still treated as that header.
							if (name.Length() > 0)
							{
								lastHeaderName = name;
							}
							if (lastHeaderName.EqualsIgnoreCase("Content-Type"))
							{
								HeaderCodec.ExtractCharset(value);

								if (bodyBuffer != null)
								{
									bodyBuffer.SetEncoding(HeaderCodec.GetEncodingCharset());
								}
							}
							else if (lastHeaderName.EqualsIgnoreCase("Subject") || lastHeaderName.EqualsIgnoreCase("From") || lastHeaderName.EqualsIgnoreCase("Reply-To"))
							{
								value = HeaderCodec.DecodeHeader(value);
							}

							if (messageBuffer != null)
							{
								if (name.Length() > 0)
								{
									messageBuffer.Append(StringValue.ToNativeString(name)).Append(":");
								}
								// Rebuilds each line as "Name: value" plus a newline. A
								// continuation line keeps no name and is stored as " value".
								messageBuffer.Append(" ").Append(StringValue.ToNativeString(value)).Append(StringValue.ToNativeString(ComponentBase.NewLine));
							}
							this.RaiseHeaderField(name, value);
						}
					}
				}
				break;
				case StateBody:
				{
					int length = data.Length;
					// Byte 46 is '.'. At a line start one dot is stripped, so "..abc" becomes
					// ".abc". A line that held only "." marks the end of the message.
					if (atLineStart && length > 0 && data[0] == 46)
					{
						length--;
						if (length == 0)
						{
							CloseFile();

							this.RaiseMessageEnd();
							receiveState = StateCommand;
							// The state change back to StateCommand is what ends RetrieveCore's
							// wait loop.
							ThreadLockHelper.Pause(LockObject);

							break;
						}
						byte[] original = data;
						data = new byte[length];
						SystemHelper.CopyArray(original, 1, data, 0, length);
					}
					// A chunk without a line end means the next chunk continues the same line, so
					// its first byte is not a line start.
					atLineStart = lineComplete;

					bytesRead += length;
					if (lineComplete)
					{
						bytesRead += 2;
					}

					try
					{
						// The file and bodyBuffer get raw bytes with CRLF restored. A file write
						// error is reported and the transfer continues.
						base.WriteToFile(data, lineComplete ? ComponentBase.CrLfPattern : ComponentBase.EmptyBytes);
					}
					catch (CoreException e)
					{
						NotifyError(e);
					}

					if (bodyBuffer != null)
					{
						bodyBuffer.Append(data).Append(lineComplete ? ComponentBase.CrLfPattern : ComponentBase.EmptyBytes);
					}

					// Only the DataBlock event receives charset-decoded bytes. The file and buffer
					// keep the original encoding.
					if (HeaderCodec.GetEncodingCharset().Length() > 0)
					{
						data = MimeHeaderCodec.ToDefaultBytes(HeaderCodec.DecodeBytes(data));
					}
					this.RaiseDataBlock(bytesRead, data, lineComplete);
				}
				break;
			}
		}

		/// <summary>
		/// Direction 0 is a sent command, 1 a server reply and 2 a connection note, as used in this
		/// class. Like the other event raisers, it stays silent once PendingError is set.
		/// </summary>
		public virtual void RaiseStatus(int direction, StringValue message)
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (PendingError == null && pop3Events != null)
				{
					pop3Events.OnPITrail(direction, message);
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		public virtual void RaiseHeaderField(StringValue field, StringValue value)
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (PendingError == null && pop3Events != null)
				{
					pop3Events.OnHeader(field, value);
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		public virtual void RaiseHeadersEnd()
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (PendingError == null && pop3Events != null)
				{
					pop3Events.OnStartTransfer();
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		/// <summary>
		/// Unlike the other raisers it takes no lock, because it is called once per body chunk from
		/// NotifyData.
		/// </summary>
		public virtual void RaiseDataBlock(int bytesTransferred, byte[] data, bool lineComplete)
		{
			if (PendingError == null && pop3Events != null)
			{
				pop3Events.OnTransfer(bytesTransferred, data, lineComplete);
			}
		}

		public virtual void RaiseMessageEnd()
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (PendingError == null && pop3Events != null)
				{
					pop3Events.OnEndTransfer();
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		public override void NotifyError(CoreException error)
		{
			if (PendingError == null && pop3Events != null)
			{
				pop3Events.OnError(error.GetCode(), error.GetDescription());
			}
		}
	}

	/// <summary>
	/// Copies a file to or from a remote host by running "rcp" on it. Transfer lines are split on
	/// LF, then on NUL, then read raw, depending on the phase.
	/// </summary>
	internal class RemoteFileUploader : DatagramClient
	{
		internal const int ActionNone = 0;

		internal const int ActionUpload = 1;

		internal const int ActionDownload = 2;

		internal const int TransferModeText = 0;

		internal const int TransferModeBinary = 1;

		private WriteFileStream outputFile;

		private IRcpEvents transferSink;

		/// <summary>
		/// Mode string sent in the upload header, for example "C0600 2048 /tmp/x".
		/// </summary>
		private StringValue permissions = StringValue.FromText("0600");

		/// <summary>
		/// Bytes still expected from the remote side during a download; -1 means NotifyData is
		/// still in the command phase.
		/// </summary>
		private int remaining = 0;

		private int size = 0;

		private StringValue remotePath = StringValue.FromText("");

		/// <summary>
		/// Collects text from OnPayload, used as the error message when a download does not start
		/// as expected.
		/// </summary>
		private ByteBuffer errorBuffer = new ByteBuffer();

		private int mode = 0;

		private int activeAction = ActionNone;

		public RemoteFileUploader(object owner, object context) : base(context)
		{
			if (owner is IRcpEvents)
			{
				transferSink = (IRcpEvents)owner;
			}
		}

		/// <summary>
		/// Runs action 1, the branch that sends "rcp -f" and writes the remote data to the local
		/// file path.
		/// </summary>
		public void GetFile()
		{
			ExecuteAction(1);
		}

		public void CancelTransfer()
		{
			ExecuteAction(ActionNone);
		}

		/// <summary>
		/// Runs action 2, the branch that sends "rcp -t" and sends the local file.
		/// </summary>
		public void PutFile()
		{
			ExecuteAction(2);
		}

		public int GetActiveAction()
		{
			return activeAction;
		}

		public StringValue GetPermissions()
		{
			return permissions;
		}

		public void SetPermissions(StringValue value)
		{
			permissions = (value != null) ? value : ComponentBase.EmptyBuffer;
		}

		public StringValue GetRemotePath()
		{
			return remotePath;
		}

		public void SetRemotePath(StringValue value)
		{
			remotePath = (value != null) ? value : ComponentBase.EmptyBuffer;
		}

		/// <summary>
		/// The user name is stored in the base class's Hostname field and the password in its
		/// Domain field.
		/// </summary>
		public StringValue GetUser()
		{
			return GetHostname();
		}

		public void SetUser(StringValue value)
		{
			SetHostname(value);
		}

		public StringValue GetPassword()
		{
			return GetDomain();
		}

		public void SetPassword(StringValue value)
		{
			SetDomain(value);
		}

		public int GetProtocol()
		{
			return mode;
		}

		/// <summary>
		/// 0 selects port 512 and 1 selects port 514. Any other value throws 345 before mode
		/// changes. Mode 1 also makes UsesReservedPorts return true.
		/// </summary>
		public void SetProtocol(int value)
		{
			switch (value)
			{
				case 0:
				{
					SetDestinationPort(512);
				}
				break;
				case 1:
				{
					SetDestinationPort(514);
				}
				break;
				default:
				{
					throw new CoreException(345);
				}
			}
			mode = value;
		}

		public void ExecuteAction(int action)
		{
			Run(action);
		}

		/// <summary>
		/// One action at a time, as in Pop3Client, with busy code 9305. Both a local file path and
		/// a remote path are required, giving codes 306 and 307.
		/// </summary>
		private void Run(int action)
		{
			if (action == ActionNone)
			{
				CancelOperation();
				return;
			}
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (activeAction != ActionNone) throw new CoreException(9305);
				ResetTicks();
				activeAction = action;
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}

			try
			{
				try
				{
					if (GetFilePath().Length() == 0)
					{
						throw new CoreException(306);
					}
					if (remotePath.Length() == 0)
					{
						throw new CoreException(307);
					}

					errorBuffer.Reset();
					SetEol(ComponentBase.LfByte);
					remaining = -1;

					switch (action)
					{
						case 1:
						{
							RunScan(StringValue.Concat(StringValue.FromText("rcp -f "), remotePath), false);
							SendBytes2(DatagramClient.NullTerminatorBytes);
							// A reply starting with "D" gets one more NUL acknowledgment before
							// the "C" line is expected.
							if (receivedData.StartsWithText("D"))
							{
								SendBytes2(DatagramClient.NullTerminatorBytes);
							}
							if (!receivedData.StartsWithText("C"))
							{
								// Uses the reply itself when it starts with a NUL, otherwise the
								// text collected on OnPayload.
								throw new CoreException(9311, receivedData.StartsWithText(StringValue.ToNativeString(DatagramClient.NullTerminator)) ? receivedData : errorBuffer.DecodeString());
							}
							// For "C0644 1024 name" the number between the first and second spaces
							// gives 1024 bytes.
							int start = receivedData.IndexOfChar(' ') + 1;
							int end = receivedData.IndexOfCharFrom(' ', start);
							try
							{
								remaining = int.Parse(receivedData.SubstringRange(start, end));
								size = remaining;
							}
							catch (Exception)
							{
								throw new CoreException(9311, StringValue.FromText("Invalid server response"));
							}

							try
							{
								outputFile = new WriteFileStream(StringValue.ToNativeString(GetFilePath()));
							}
							catch (IOException)
							{
								throw new CoreException(304);
							}
							// Line splitting is turned off so file content arrives unchanged. The
							// NUL sent next asks for the file data, which NotifyData writes until
							// remaining reaches 0.
							SetEol(ComponentBase.EmptyBytes);
							WriteBytes(DatagramClient.NullTerminatorBytes);
							SetAcceptData(true);
							RunBlockingLoop();
						}
						break;
						case 2:
						{
							RunScan(StringValue.Concat(StringValue.FromText("rcp -t "), remotePath), false);
							FileEntry file = new FileEntry(StringValue.ToNativeString(filePath));
							size = (int)file.Length();
							SetEol(DatagramClient.NullTerminatorBytes);
							// The header is "C", then the permissions, the local file length and
							// the remote path, ending in a line feed.
							StringValue header = StringValue.Concat(StringValue.FromText("C"), permissions);
							header = StringValue.Concat(header, StringValue.FromText(" "));
							header = StringValue.Concat(header, StringValue.FromText(StringValue.ObjectToString(file.Length())));
							header = StringValue.Concat(header, StringValue.FromText(" "));
							header = StringValue.Concat(header, remotePath);
							header = StringValue.Concat(header, ComponentBase.LineFeed);
							SendBytes2(MimeHeaderCodec.ToDefaultBytes(header));
							// Any reply text after the header is treated as a refusal, code 9311.
							if (receivedData.Length() > 0)
							{
								throw new CoreException(9311, receivedData);
							}
							ReadFileFrom(1);
							OpenOrClose(false);
						}
						break;
					}
				}
				catch (CoreException)
				{
					// Every CoreException from the steps above is reported as the same general
					// message, unless an error was already pending.
					if (PendingError == null)
					{
						PendingError = new CoreException(StringValue.FromText("Operation not successful. Check permissions."));
					}
				}
			}
			finally
			{
				// A non-empty reply after the action replaces any pending error with code 311
				// carrying that text.
				if (reply.Length() > 0)
				{
					PendingError = new CoreException(311, reply);
				}
				ThreadLockHelper.AcquireLock(LockObject);
				try
				{
					activeAction = ActionNone;
					if (outputFile != null)
					{
						try
						{
							outputFile.Close();
						}
						catch (IOException e)
						{
							if (PendingError == null)
							{
								PendingError = new CoreException(310, StringValue.FromText(e.Message));
							}
						}
					}

					// Captured before CancelOperation, so the error thrown is the one recorded
					// here.
					CoreException error = PendingError;
					CancelOperation();
					if (error != null)
					{
						throw error;
					}
				}
				finally
				{
					ThreadLockHelper.ReleaseLock(LockObject);
				}
			}
		}

		public override void NotifyData(byte[] data, bool lineComplete)
		{
			if (remaining == -1)
			{
				base.NotifyData(data, lineComplete);
				return;
			}

			// A chunk may go past the file's end, for example 150 bytes with 100 remaining. Only
			// the first 100 are written.
			if (data.Length > remaining)
			{
				byte[] part = new byte[remaining];
				SystemHelper.CopyArray(data, 0, part, 0, remaining);
				data = part;
			}
			try
			{
				outputFile.Write(data);
			}
			catch (IOException)
			{
				if (PendingError == null)
				{
					PendingError = new CoreException(310);
				}
				// After a write failure the connection is ended with StartConnection(false, 0).
				// Its errors are ignored, and the remaining data is dropped.
				try
				{
					StartConnection(false, 0L);
				}
				catch (CoreException)
				{
				}
				return;
			}

			remaining -= data.Length;
			if (transferSink != null && size > 0)
			{
				// Percent done, computed in long to avoid overflow. For size 1000 and remaining
				// 250 this is 75.
				transferSink.OnProgress((int)((long)(size - remaining) * 100 / size));
			}
			// Once all bytes are in, a NUL acknowledgment is sent and the connection is closed.
			// Errors from either step are ignored.
			if (remaining <= 0)
			{
				try
				{
					WriteBytes(DatagramClient.NullTerminatorBytes);
				}
				catch (CoreException)
				{
				}
				try
				{
					OpenOrClose(false);
				}
				catch (CoreException)
				{
				}
			}
		}

		public override void OnPayload(byte[] data, bool lineComplete)
		{
			errorBuffer.Append(data);
		}

		internal override bool UsesReservedPorts()
		{
			return mode == 1;
		}

		/// <summary>
		/// Progress from a running byte count against size, for example 512 of 2048 gives 25.
		/// </summary>
		public override void OnPacket(int count, byte[] data)
		{
			if (transferSink != null && size > 0)
			{
				transferSink.OnProgress((int)((long)count * 100 / size));
			}
		}

		public override void NotifyConnectResult(CoreException error)
		{
			base.NotifyConnectResult(error);
			if (transferSink != null)
			{
				if (error != null)
				{
					transferSink.OnConnected(error.GetCode(), error.GetDescription());
				}
				else
				{
					transferSink.OnConnected(0, StringValue.FromText("OK"));
				}
			}
		}

		public override void NotifyDisconnect(CoreException error)
		{
			base.NotifyDisconnect(error);
			if (transferSink != null)
			{
				if (error != null)
				{
					transferSink.OnDisconnected(error.GetCode(), error.GetDescription());
				}
				else
				{
					transferSink.OnDisconnected(0, StringValue.FromText("OK"));
				}
			}
		}

		public override void NotifyError(CoreException error)
		{
			if (transferSink != null)
			{
				transferSink.OnError(error.GetCode(), error.GetDescription());
			}
		}
	}

	/// <summary>
	/// A file reader that doubles every '.' found at the start of a line. atLineStart carries over
	/// between calls, so a dot split across calls is still doubled.
	/// </summary>
	internal class DotUnstuffingStream : RandomAccessStream
	{
		private byte[] buffer = new byte[0];

		private int position = 0;

		private int count = 0;

		private bool atLineStart = true;

		private static byte Dot = 46;

		private static byte LineFeed = 10;

		internal DotUnstuffingStream(string path) : base(StringValue.FromText(path), StringValue.FromText("r"))
		{
		}

		/// <summary>
		/// Refills when the caller asks for more than is buffered. Unread bytes are moved to the
		/// front, and the base stream fills the rest. Returns -1 only when the stream has ended and
		/// nothing is left over.
		/// </summary>
		public override int Read2(byte[] destination, int offset, int length)
		{
			if (length > count)
			{
				byte[] previous = buffer;
				buffer = new byte[length];
				SystemHelper.CopyArray(previous, position, buffer, 0, count);
				int read = base.Read2(buffer, count, length - count);
				if (read == -1)
				{
					if (count == 0)
					{
						return -1;
					}
				}
				else
				{
					count += read;
				}
				position = 0;
			}

			int written = 0;
			int end = position + count;
			while (written < length && position < end)
			{
				// A line-start dot is written once without advancing position. The next pass sees
				// atLineStart false and writes it again, so "." at a line start becomes "..".
				if (buffer[position] == Dot && atLineStart)
				{
					destination[written++] = Dot;
					atLineStart = false;
				}
				else
				{
					atLineStart = buffer[position] == LineFeed;
					destination[written++] = buffer[position++];
				}
			}
			// Bytes not yet copied stay buffered for the next call.
			count = end - position;
			return written;
		}
	}

	/// <summary>
	/// Connects to port 512 and forwards connection events and the two output channels to an
	/// IRexecEvents owner. User and password are kept in the base Hostname and Domain fields.
	/// </summary>
	internal class ClientEventRelay : DatagramClient
	{
		internal const int TransferModeAscii = 512;

		private IRexecEvents rexecEvents = null;

		public ClientEventRelay(object owner, object context) : base(context)
		{
			if (owner is IRexecEvents)
			{
				rexecEvents = (IRexecEvents)owner;
			}

			try
			{
				SetDestinationPort(512);
			}
			catch (CoreException)
			{
			}
		}

		public StringValue GetRemoteUser()
		{
			return GetHostname();
		}

		public void SetRemoteUser(StringValue value)
		{
			SetHostname(value);
		}

		public StringValue GetRemotePassword()
		{
			return GetDomain();
		}

		public void SetRemotePassword(StringValue value)
		{
			SetDomain(value);
		}

		public override void NotifyConnectResult(CoreException error)
		{
			base.NotifyConnectResult(error);
			if (rexecEvents != null)
			{
				if (error != null)
				{
					rexecEvents.OnConnected(error.GetCode(), error.GetDescription());
				}
				else
				{
					rexecEvents.OnConnected(0, StringValue.FromText("OK"));
				}
			}
		}

		public override void NotifyDisconnect(CoreException error)
		{
			base.NotifyDisconnect(error);
			if (rexecEvents != null)
			{
				if (error != null)
				{
					rexecEvents.OnDisconnected(error.GetCode(), error.GetDescription());
				}
				else
				{
					rexecEvents.OnDisconnected(0, StringValue.FromText("OK"));
				}
			}
		}

		public override void OnReply(byte[] data, bool lineComplete)
		{
			if (rexecEvents != null)
			{
				rexecEvents.OnStdout(data, lineComplete);
			}
		}

		public override void OnPayload(byte[] data, bool lineComplete)
		{
			if (rexecEvents != null)
			{
				rexecEvents.OnStderr(data, lineComplete);
			}
		}

		public override void NotifyError(CoreException error)
		{
			if (rexecEvents != null)
			{
				rexecEvents.OnError(error.GetCode(), error.GetDescription());
			}
		}
	}

	/// <summary>
	/// Splits CRLF header text into name and value pairs, joining folded lines. The arrays hold at
	/// most 500 entries.
	/// </summary>
	internal class HeaderParser
	{
		private static int MaxHeaders = 500;

		private StringValue headerText;

		private int position;

		private StringValue[] headerNames = new StringValue[MaxHeaders];

		private StringValue[] headerValues = new StringValue[MaxHeaders];

		private int headerCount;

		private static bool IsWhitespace(char c)
		{
			return c == ' ' || c == '\t';
		}

		public void SetHeaderText(StringValue value)
		{
			headerText = value;
		}

		public int GetHeaderCount()
		{
			return headerCount;
		}

		public StringValue GetHeaderName(int index)
		{
			return headerNames[index];
		}

		public StringValue GetHeaderValue(int index)
		{
			return headerValues[index];
		}

		/// <summary>
		/// Reads one header line starting at position and appends following lines that begin with a
		/// space or tab, dropping the CRLFs. "Subject: a\r\n b\r\nTo: x" gives "Subject: a b" and
		/// leaves position at "To".
		/// </summary>
		private StringValue ReadFoldedLine()
		{
			StringValue line = StringValue.FromText("");
			while (position < headerText.Length())
			{
				int end = headerText.IndexOfTextFrom("\r\n", position);
				if (end == -1)
				{
					line = StringValue.Concat(line, StringValue.FromText(headerText.SubstringFrom(position)));
				}
				else
				{
					line = StringValue.Concat(line, StringValue.FromText(headerText.SubstringRange(position, end)));
				}
				position = (end == -1) ? headerText.Length() : end + 2;
				if (position == headerText.Length() || !IsWhitespace(headerText.CharAt(position)))
				{
					return line;
				}
			}
			return line;
		}

		/// <summary>
		/// Restarts from the beginning, so calling it again replaces earlier results.
		/// </summary>
		public void ParseHeaders()
		{
			headerCount = 0;
			position = 0;
			while (position < headerText.Length())
			{
				StringValue line = ReadFoldedLine();
				headerNames[headerCount] = ExtractHeaderName(line);
				headerValues[headerCount] = ExtractHeaderValue(line);
				headerCount++;
			}
		}

		/// <summary>
		/// Same folding as ReadFoldedLine, but it reads from a given offset and keeps no state.
		/// </summary>
		internal static StringValue ReadFoldedLineAt(StringValue text, int offset)
		{
			StringValue line = StringValue.FromText("");
			while (offset < text.Length())
			{
				int end = text.IndexOfTextFrom("\r\n", offset);
				if (end == -1)
				{
					line = StringValue.Concat(line, StringValue.FromText(text.SubstringFrom(offset)));
				}
				else
				{
					line = StringValue.Concat(line, StringValue.FromText(text.SubstringRange(offset, end)));
				}
				offset = (end == -1) ? text.Length() : end + 2;
				if (offset == text.Length() || !IsWhitespace(text.CharAt(offset)))
				{
					return line;
				}
			}
			return line;
		}

		internal static StringValue ExtractHeaderName(StringValue line)
		{
			StringValue retVal;
			// Lines beginning with whitespace are continuations and have no name. A line without a
			// colon is returned whole as the name.
			if (line.Length() == 0 || line.StartsWithText(" ") || line.StartsWithText("\t"))
			{
				retVal = StringValue.FromText("");
			}
			else
			{
				int colon = line.IndexOfChar(':');
				if (colon == -1)
				{
					colon = line.Length();
				}
				retVal = StringValue.FromText(line.SubstringRange(0, colon));
			}
			return retVal;
		}

		internal static StringValue ExtractHeaderValue(StringValue line)
		{
			StringValue retVal;
			if (line.StartsWithText(" ") || line.StartsWithText("\t"))
			{
				retVal = StringValue.FromText(line.SubstringFrom(1));
			}
			else
			{
				int colon = line.IndexOfChar(':');
				// Skips the colon and the one character after it, so "Subject: hi" gives "hi".
				// With no colon the value is empty.
				retVal = StringValue.FromText((colon == -1 || colon + 2 > line.Length()) ? "" : line.SubstringFrom(colon + 2));
			}
			return retVal;
		}
	}

	/// <summary>
	/// Like ClientEventRelay, but on port 514, always using reserved ports, and with an
	/// IRshellEvents owner.
	/// </summary>
	internal class ServerEventRelay : DatagramClient
	{
		internal const int TransferModeBinary = 514;

		private IRshellEvents rshellEvents = null;

		public ServerEventRelay(object owner, object context) : base(context)
		{
			if (owner is IRshellEvents)
			{
				rshellEvents = (IRshellEvents)owner;
			}

			try
			{
				SetDestinationPort(514);
			}
			catch (CoreException)
			{
			}
		}

		public StringValue GetRemoteUser()
		{
			return GetDomain();
		}

		/// <summary>
		/// The remote user goes in Domain. It also becomes the local user, kept in Hostname, when
		/// no local user is set yet.
		/// </summary>
		public void SetRemoteUser(StringValue value)
		{
			if (GetLocalUser().Length() == 0)
			{
				SetLocalUser(value);
			}
			SetDomain(value);
		}

		public StringValue GetLocalUser()
		{
			return GetHostname();
		}

		public void SetLocalUser(StringValue value)
		{
			SetHostname(value);
		}

		internal override bool UsesReservedPorts()
		{
			return true;
		}

		public override void NotifyConnectResult(CoreException error)
		{
			base.NotifyConnectResult(error);
			if (rshellEvents != null)
			{
				if (error != null)
				{
					rshellEvents.OnConnected(error.GetCode(), error.GetDescription());
				}
				else
				{
					rshellEvents.OnConnected(0, StringValue.FromText("OK"));
				}
			}
		}

		public override void NotifyDisconnect(CoreException error)
		{
			base.NotifyDisconnect(error);
			if (rshellEvents != null)
			{
				if (error != null)
				{
					rshellEvents.OnDisconnected(error.GetCode(), error.GetDescription());
				}
				else
				{
					rshellEvents.OnDisconnected(0, StringValue.FromText("OK"));
				}
			}
		}

		public override void OnReply(byte[] data, bool lineComplete)
		{
			if (rshellEvents != null)
			{
				rshellEvents.OnStdout(data, lineComplete);
			}
		}

		public override void OnPayload(byte[] data, bool lineComplete)
		{
			if (rshellEvents != null)
			{
				rshellEvents.OnStderr(data, lineComplete);
			}
		}

		public override void NotifyError(CoreException error)
		{
			if (rshellEvents != null)
			{
				rshellEvents.OnError(error.GetCode(), error.GetDescription());
			}
		}
	}
}
