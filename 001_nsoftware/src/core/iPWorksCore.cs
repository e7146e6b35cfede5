using System;
using System.IO;
using System.Threading;
using nsoftware.core.Interop;

namespace nsoftware.core
{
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

		private int topLines;

		private int bytesRead;

		private ByteBuilder messageBuffer;

		private ByteBuffer bodyBuffer;

		private bool atLineStart;

		private bool loginFlag;

		private ac pop3Events;

		private int currentAction = 0;

		private int receiveState = 0;

		private int messageCount = 0;

		private int mailboxSize = 0;

		private int messageNumber = 1;

		private StringValue customCommand = StringValue.FromText("");

		private StringValue userName = StringValue.FromText("");

		private StringValue password = StringValue.FromText("");

		private StringValue lastHeaderName = StringValue.FromText("");

		public Pop3Client(object A_0, object A_1) : base(A_0, A_1)
		{
			if (A_0 is ac)
			{
				this.pop3Events = (ac)A_0;
			}

			this.SetInitialData(ComponentBase.CrLfPattern);

			try
			{
				this.SetSendTimeout(20000);
				this.SetBufferSize(20000);
				SetDestinationPort(A_0 is MessageSource ? 995 : 110);
			}
			catch (CoreException)
			{
			}
		}

		public void Login()
		{
			this.ExecuteAction(1);
		}

		public void Delete()
		{
			this.ExecuteAction(4);
		}

		public void Disconnect()
		{
			this.ExecuteAction(2);
		}

		public void Cancel()
		{
			this.ExecuteAction(0);
		}

		public void Reset()
		{
			this.ExecuteAction(5);
		}

		public void Retrieve()
		{
			this.ExecuteAction(3);
		}

		private void SendCommand(StringValue A_0)
		{
			if (A_0 != null)
			{
				RaiseStatus(0, A_0.StartsWithText("PASS ") ? StringValue.FromText("PASS ********") : A_0);
			}
			SendPrefixed(A_0, ComponentBase.NewLine);
			RaiseStatus(1, receivedData);
			if (!receivedData.StartsWithText("+"))
			{
				throw new CoreException(171, receivedData);
			}
		}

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
				OpenOrClose(false);
			}
		}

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

			receiveState = 1;
			bytesRead = 0;
			SetKeepAlive(true);
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				SetWorker(Thread.CurrentThread);
				while (receiveState != 0)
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
			SetKeepAlive(false);
		}

		private void StatCore()
		{
			SendCommand(StringValue.FromText("STAT"));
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

		internal void ResetTicks()
		{
			base.ResetTicks();
			Timeouts.ResetMode();
		}

		public void ExecuteAction(int A_0)
		{
			Run(A_0);
		}

		private void Run(int A_0)
		{
			if (A_0 == 0)
			{
				CancelOperation();
				return;
			}
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (currentAction != 0) throw new CoreException(174);
				ResetTicks();
				currentAction = A_0;
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}

			try
			{
				try
				{
					int keyCondition = A_0;
					switch (keyCondition)
					{
						case 1:
						{
							this.LoginCore();
						}
						break;
						case 2:
						{
							this.LogoutCore();
						}
						break;
						case 5:
						{
							SendCommand(StringValue.FromText("RSET"));
						}
						break;
						case 4:
						{
							SendCommand(StringValue.FromText(string.Concat("DELE ", messageNumber)));
						}
						break;
						case 3:
						{
							this.RetrieveCore();
						}
						break;
						case 7:
						{
							this.StatCore();
						}
						break;
						case 8:
						{
							this.ListCore();
						}
						break;
						case 9:
						{
							this.UidlCore();
						}
						break;
						case 6:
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
					currentAction = 0;
					if (PendingError != null)
					{
						if (PendingError.b() == 201)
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
			int retVal = currentAction;

			return retVal;
		}

		public StringValue GetResponseText()
		{
			StringValue retVal = GetDestinationHost();

			return retVal;
		}

		public void WriteText(StringValue A_0)
		{
			SetDestinationHost(A_0);
		}

		public int GetStatusCode()
		{
			int retVal = GetDestinationPort();

			return retVal;
		}

		public void SetTimeout2(int A_0)
		{
			SetDestinationPort(A_0);
		}

		public StringValue GetUserName5()
		{
			StringValue retVal = userName;

			return retVal;
		}

		public void SetUserName5(StringValue A_0)
		{
			userName = (A_0 != null) ? A_0 : ComponentBase.EmptyBuffer;
		}

		public StringValue GetPassword5()
		{
			StringValue retVal = password;

			return retVal;
		}

		public void SetPassword5(StringValue A_0)
		{
			password = (A_0 != null) ? A_0 : ComponentBase.EmptyBuffer;
		}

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
					Run(9);
					retVal = StringValue.FromText(receivedData.SubstringFrom(receivedData.IndexOfCharFrom(' ', 4) + 1));
				}
				catch (Exception)
				{
					retVal = StringValue.FromText("");
				}
			}
			return retVal;
		}

		public int GetMessageCount()
		{
			try
			{
				Run(7);
			}
			catch (Exception)
			{
			}
			int retVal = messageCount;
			return retVal;
		}

		public int GetMailboxSize()
		{
			try
			{
				Run(7);
			}
			catch (Exception)
			{
			}
			int retVal = mailboxSize;
			return retVal;
		}

		public int GetMessageNumber()
		{
			int retVal = messageNumber;

			return retVal;
		}

		public void SetMessageNumber(int A_0)
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				messageNumber = (A_0 < 1) ? 1 : A_0;
				messageBuffer = null;
				bodyBuffer = null;
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		public int GetListSize()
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
					Run(8);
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
			int retVal = topLines;

			return retVal;
		}

		public void SetTopLines(int A_0)
		{
			topLines = (A_0 > 0) ? A_0 : 0;
		}

		public void SendCustomCommand(StringValue A_0)
		{
			customCommand = (A_0 != null) ? A_0 : ComponentBase.EmptyBuffer;
			Run(6);
		}

		public StringValue GetMessageText()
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

		public StringValue GetMessageAsText()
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

		internal void SetMessageText(StringValue A_0)
		{
			messageBuffer = new ByteBuilder(StringValue.ToNativeString(A_0));
		}

		internal StringValue GetBodyText()
		{
			StringValue retVal = GetMessageText();
			return retVal;
		}

		internal void SetMessageBytes(byte[] A_0)
		{
			bodyBuffer = new ByteBuffer().SetBuffer(A_0);
		}

		internal byte[] GetMessageBytes()
		{
			byte[] retVal = (bodyBuffer == null) ? ComponentBase.EmptyBytes : bodyBuffer.ToArray();
			return retVal;
		}

		public override void NotifyConnectResult(CoreException A_0)
		{
			base.NotifyConnectResult(A_0);
			if (A_0 == null)
			{
				RaiseStatus(2, StringValue.FromText("Connected."));
			}
			else
			{
				NotifyError(new CoreException(172));
			}
		}

		public override void NotifyDisconnect(CoreException A_0)
		{
			base.NotifyDisconnect(A_0);
			if (A_0 == null)
			{
				RaiseStatus(2, StringValue.FromText("Disonnected."));
			}
			else
			{
				NotifyError(new CoreException(172));
			}
		}

		public override void NotifyData(byte[] A_0, bool A_1)
		{
			switch (receiveState)
			{
				case 0:
				{
					base.NotifyData(A_0, A_1);
				}
				break;
				case 1:
				{
					if (A_1)
					{
						if (A_0.Length == 0)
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
							receiveState = 2;
							this.RaiseHeadersEnd();
						}
						else
						{
							StringValue line = MimeHeaderCodec.ToAsciiString(A_0);
							StringValue name = HeaderParser.ExtractHeaderName(line);
							StringValue value = HeaderParser.ExtractHeaderValue(line);
							if (name.Length() > 0)
							{
								lastHeaderName = name;
							}
							if (lastHeaderName.EqualsIgnoreCase("Content-Type"))
							{
								Timeouts.ExtractCharset(value);

								if (bodyBuffer != null)
								{
									bodyBuffer.SetEncoding(Timeouts.GetEncodingCharset());
								}
							}
							else if (lastHeaderName.EqualsIgnoreCase("Subject") || lastHeaderName.EqualsIgnoreCase("From") || lastHeaderName.EqualsIgnoreCase("Reply-To"))
							{
								value = Timeouts.DecodeHeader(value);
							}

							if (messageBuffer != null)
							{
								if (name.Length() > 0)
								{
									messageBuffer.Append(StringValue.ToNativeString(name)).Append(":");
								}
								messageBuffer.Append(" ").Append(StringValue.ToNativeString(value)).Append(StringValue.ToNativeString(ComponentBase.NewLine));
							}
							this.RaiseHeaderField(name, value);
						}
					}
				}
				break;
				case 2:
				{
					int length = A_0.Length;
					if (atLineStart && length > 0 && A_0[0] == 46)
					{
						length--;
						if (length == 0)
						{
							CloseFile();

							this.RaiseMessageEnd();
							receiveState = 0;
							ThreadLockHelper.Pause(LockObject);

							break;
						}
						byte[] original = A_0;
						A_0 = new byte[length];
						SystemHelper.CopyArray(original, 1, A_0, 0, length);
					}
					atLineStart = A_1;

					bytesRead += length;
					if (A_1)
					{
						bytesRead += 2;
					}

					try
					{
						base.WriteToFile(A_0, A_1 ? ComponentBase.CrLfPattern : ComponentBase.EmptyBytes);
					}
					catch (CoreException e)
					{
						NotifyError(e);
					}

					if (bodyBuffer != null)
					{
						bodyBuffer.Append(A_0).Append(A_1 ? ComponentBase.CrLfPattern : ComponentBase.EmptyBytes);
					}

					if (Timeouts.GetEncodingCharset().Length() > 0)
					{
						A_0 = MimeHeaderCodec.ToDefaultBytes(Timeouts.DecodeBytes(A_0));
					}
					this.RaiseDataBlock(bytesRead, A_0, A_1);
				}
				break;
			}
		}

		public virtual void RaiseStatus(int A_0, StringValue A_1)
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (PendingError == null && pop3Events != null)
				{
					pop3Events.b(A_0, A_1);
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		public virtual void RaiseHeaderField(StringValue A_0, StringValue A_1)
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (PendingError == null && pop3Events != null)
				{
					pop3Events.a(A_0, A_1);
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
					pop3Events.b();
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		public virtual void RaiseDataBlock(int A_0, byte[] A_1, bool A_2)
		{
			if (PendingError == null && pop3Events != null)
			{
				pop3Events.a(A_0, A_1, A_2);
			}
		}

		public virtual void RaiseMessageEnd()
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (PendingError == null && pop3Events != null)
				{
					pop3Events.a();
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}

		public override void NotifyError(CoreException A_0)
		{
			if (PendingError == null && pop3Events != null)
			{
				pop3Events.a(A_0.b(), A_0.c());
			}
		}
	}

	internal class RemoteFileUploader : DatagramClient
	{
		internal const int ActionNone = 0;

		internal const int ActionUpload = 1;

		internal const int ActionDownload = 2;

		internal const int TransferModeText = 0;

		internal const int TransferModeBinary = 1;

		private WriteFileStream outputFile;

		private a transferSink;

		private StringValue permissions = StringValue.FromText("0600");

		private int remaining = 0;

		private int size = 0;

		private StringValue remotePath = StringValue.FromText("");

		private ByteBuffer errorBuffer = new ByteBuffer();

		private int mode = 0;

		private int activeAction = 0;

		public RemoteFileUploader(object A_0, object A_1) : base(A_1)
		{
			if (A_0 is a)
			{
				transferSink = (a)A_0;
			}
		}

		public void UploadFile()
		{
			ExecuteAction(1);
		}

		public void CancelTransfer()
		{
			ExecuteAction(0);
		}

		public void DownloadFile()
		{
			ExecuteAction(2);
		}

		public int GetActiveAction()
		{
			int retVal = activeAction;
			return retVal;
		}

		public StringValue GetPermissions()
		{
			StringValue retVal = permissions;
			return retVal;
		}

		public void SetPermissions(StringValue A_0)
		{
			permissions = (A_0 != null) ? A_0 : ComponentBase.EmptyBuffer;
		}

		public StringValue GetRemotePath()
		{
			StringValue retVal = remotePath;
			return retVal;
		}

		public void ExtractBody(StringValue A_0)
		{
			remotePath = (A_0 != null) ? A_0 : ComponentBase.EmptyBuffer;
		}

		public StringValue GetRemoteStatus()
		{
			StringValue retVal = GetHostname();
			return retVal;
		}

		public void SetRemoteStatus(StringValue A_0)
		{
			SetHostname(A_0);
		}

		public StringValue GetLocalStatus()
		{
			StringValue retVal = GetDomain();
			return retVal;
		}

		public void SetLocalStatus(StringValue A_0)
		{
			SetDomain(A_0);
		}

		public int GetMode()
		{
			int retVal = mode;
			return retVal;
		}

		public void SetMode(int A_0)
		{
			switch (A_0)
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
			mode = A_0;
		}

		public void ExecuteAction(int A_0)
		{
			Run(A_0);
		}

		private void Run(int A_0)
		{
			if (A_0 == 0)
			{
				CancelOperation();
				return;
			}
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (activeAction != 0) throw new CoreException(9305);
				ResetTicks();
				activeAction = A_0;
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
					SetInitialData(ComponentBase.LfByte);
					remaining = -1;

					switch (A_0)
					{
						case 1:
						{
							RunScan(StringValue.Concat(StringValue.FromText("rcp -f "), remotePath), false);
							SendBytes2(DatagramClient.NullTerminatorBytes);
							if (receivedData.StartsWithText("D"))
							{
								SendBytes2(DatagramClient.NullTerminatorBytes);
							}
							if (!receivedData.StartsWithText("C"))
							{
								throw new CoreException(9311, receivedData.StartsWithText(StringValue.ToNativeString(DatagramClient.NullTerminator)) ? receivedData : errorBuffer.DecodeString());
							}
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
							SetInitialData(ComponentBase.EmptyBytes);
							WriteBytes(DatagramClient.NullTerminatorBytes);
							SetKeepAlive(true);
							RunBlockingLoop();
						}
						break;
						case 2:
						{
							RunScan(StringValue.Concat(StringValue.FromText("rcp -t "), remotePath), false);
							FileEntry file = new FileEntry(StringValue.ToNativeString(filePath));
							size = (int)file.Length();
							SetInitialData(DatagramClient.NullTerminatorBytes);
							StringValue header = StringValue.Concat(StringValue.FromText("C"), permissions);
							header = StringValue.Concat(header, StringValue.FromText(" "));
							header = StringValue.Concat(header, StringValue.FromText(StringValue.ObjectToString(file.Length())));
							header = StringValue.Concat(header, StringValue.FromText(" "));
							header = StringValue.Concat(header, remotePath);
							header = StringValue.Concat(header, ComponentBase.LineFeed);
							SendBytes2(MimeHeaderCodec.ToDefaultBytes(header));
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
					if (PendingError == null)
					{
						PendingError = new CoreException(StringValue.FromText("Operation not successful. Check permissions."));
					}
				}
			}
			finally
			{
				if (reply.Length() > 0)
				{
					PendingError = new CoreException(311, reply);
				}
				ThreadLockHelper.AcquireLock(LockObject);
				try
				{
					activeAction = 0;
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

		public override void NotifyData(byte[] A_0, bool A_1)
		{
			if (remaining == -1)
			{
				base.NotifyData(A_0, A_1);
				return;
			}

			if (A_0.Length > remaining)
			{
				byte[] part = new byte[remaining];
				SystemHelper.CopyArray(A_0, 0, part, 0, remaining);
				A_0 = part;
			}
			try
			{
				outputFile.Write(A_0);
			}
			catch (IOException)
			{
				if (PendingError == null)
				{
					PendingError = new CoreException(310);
				}
				try
				{
					StartConnection(false, 0L);
				}
				catch (CoreException)
				{
				}
				return;
			}

			remaining -= A_0.Length;
			if (transferSink != null && size > 0)
			{
				transferSink.a((int)((long)(size - remaining) * 100 / size));
			}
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

		public override void OnPayload(byte[] A_0, bool A_1)
		{
			errorBuffer.Append(A_0);
		}

		internal override bool UsesReservedPorts()
		{
			return mode == 1;
		}

		public override void OnPacket(int A_0, byte[] A_1)
		{
			if (transferSink != null && size > 0)
			{
				transferSink.a((int)((long)A_0 * 100 / size));
			}
		}

		public override void NotifyConnectResult(CoreException A_0)
		{
			base.NotifyConnectResult(A_0);
			if (transferSink != null)
			{
				if (A_0 != null)
				{
					transferSink.a(A_0.b(), A_0.c());
				}
				else
				{
					transferSink.a(0, StringValue.FromText("OK"));
				}
			}
		}

		public override void NotifyDisconnect(CoreException A_0)
		{
			base.NotifyDisconnect(A_0);
			if (transferSink != null)
			{
				if (A_0 != null)
				{
					transferSink.b(A_0.b(), A_0.c());
				}
				else
				{
					transferSink.b(0, StringValue.FromText("OK"));
				}
			}
		}

		public override void NotifyError(CoreException A_0)
		{
			if (transferSink != null)
			{
				transferSink.c(A_0.b(), A_0.c());
			}
		}
	}

	internal class DotUnstuffingStream : RandomAccessStream
	{
		private byte[] buffer = new byte[0];

		private int position = 0;

		private int count = 0;

		private bool atLineStart = true;

		private static byte Dot = 46;

		private static byte LineFeed = 10;

		internal DotUnstuffingStream(string A_0) : base(StringValue.FromText(A_0), StringValue.FromText("r"))
		{
		}

		public override int Read2(byte[] A_0, int A_1, int A_2)
		{
			if (A_2 > count)
			{
				byte[] previous = buffer;
				buffer = new byte[A_2];
				SystemHelper.CopyArray(previous, position, buffer, 0, count);
				int read = base.Read2(buffer, count, A_2 - count);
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
			while (written < A_2 && position < end)
			{
				if (buffer[position] == Dot && atLineStart)
				{
					A_0[written++] = Dot;
					atLineStart = false;
				}
				else
				{
					atLineStart = buffer[position] == LineFeed;
					A_0[written++] = buffer[position++];
				}
			}
			count = end - position;
			return written;
		}
	}

	internal class ClientEventRelay : DatagramClient
	{
		internal const int TransferModeAscii = 512;

		private IRexecEvents rexecEvents = null;

		public ClientEventRelay(object A_0, object A_1) : base(A_1)
		{
			if (A_0 is IRexecEvents)
			{
				rexecEvents = (IRexecEvents)A_0;
			}

			try
			{
				SetDestinationPort(512);
			}
			catch (CoreException)
			{
			}
		}

		public StringValue GetCommandLine()
		{
			StringValue retVal = GetHostname();

			return retVal;
		}

		public void ExtractBody(StringValue A_0)
		{
			SetHostname(A_0);
		}

		public StringValue GetDataLine()
		{
			StringValue retVal = GetDomain();

			return retVal;
		}

		public void SetDataLine(StringValue A_0)
		{
			SetDomain(A_0);
		}

		public override void NotifyConnectResult(CoreException A_0)
		{
			base.NotifyConnectResult(A_0);
			if (rexecEvents != null)
			{
				if (A_0 != null)
				{
					rexecEvents.a(A_0.b(), A_0.c());
				}
				else
				{
					rexecEvents.a(0, StringValue.FromText("OK"));
				}
			}
		}

		public override void NotifyDisconnect(CoreException A_0)
		{
			base.NotifyDisconnect(A_0);
			if (rexecEvents != null)
			{
				if (A_0 != null)
				{
					rexecEvents.b(A_0.b(), A_0.c());
				}
				else
				{
					rexecEvents.b(0, StringValue.FromText("OK"));
				}
			}
		}

		public override void OnReply(byte[] A_0, bool A_1)
		{
			if (rexecEvents != null)
			{
				rexecEvents.b(A_0, A_1);
			}
		}

		public override void OnPayload(byte[] A_0, bool A_1)
		{
			if (rexecEvents != null)
			{
				rexecEvents.a(A_0, A_1);
			}
		}

		public override void NotifyError(CoreException A_0)
		{
			if (rexecEvents != null)
			{
				rexecEvents.c(A_0.b(), A_0.c());
			}
		}
	}

	internal class HeaderParser
	{
		private static int MaxHeaders = 500;

		private StringValue headerText;

		private int position;

		private StringValue[] headerNames;

		private StringValue[] headerValues;

		private int headerCount;

		private static bool IsWhitespace(char A_0)
		{
			bool retVal = A_0 == ' ' || A_0 == '\t';
			return retVal;
		}

		public void SetHeaderText(StringValue A_0)
		{
			headerText = A_0;
		}

		public int GetHeaderCount()
		{
			int retVal = headerCount;
			return retVal;
		}

		public StringValue GetHeaderName(int A_0)
		{
			StringValue retVal = headerNames[A_0];
			return retVal;
		}

		public StringValue GetHeaderValue(int A_0)
		{
			StringValue retVal = headerValues[A_0];
			return retVal;
		}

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

		public void ParseHeaders()
		{
			headerCount = 0;
			position = 0;
			while (position < headerText.Length())
			{
				StringValue line = ReadFoldedLine();
				int colon = line.IndexOfChar(':');
				headerNames[headerCount] = StringValue.FromText(line.SubstringRange(0, colon));
				headerValues[headerCount] = StringValue.FromText(line.SubstringFrom(colon + 2));
				headerCount++;
			}
		}

		internal static StringValue ReadFoldedLineAt(StringValue A_0, int A_1)
		{
			StringValue line = StringValue.FromText("");
			while (A_1 < A_0.Length())
			{
				int end = A_0.IndexOfTextFrom("\r\n", A_1);
				if (end == -1)
				{
					line = StringValue.Concat(line, StringValue.FromText(A_0.SubstringFrom(A_1)));
				}
				else
				{
					line = StringValue.Concat(line, StringValue.FromText(A_0.SubstringRange(A_1, end)));
				}
				A_1 = (end == -1) ? A_0.Length() : end + 2;
				if (A_1 == A_0.Length() || !IsWhitespace(A_0.CharAt(A_1)))
				{
					return line;
				}
			}
			return line;
		}

		internal static StringValue ExtractHeaderName(StringValue A_0)
		{
			StringValue retVal;
			if (A_0.Length() == 0 || A_0.StartsWithText(" ") || A_0.StartsWithText("\t"))
			{
				retVal = StringValue.FromText("");
			}
			else
			{
				int colon = A_0.IndexOfChar(':');
				if (colon == -1)
				{
					colon = A_0.Length();
				}
				retVal = StringValue.FromText(A_0.SubstringRange(0, colon));
			}
			return retVal;
		}

		internal static StringValue ExtractHeaderValue(StringValue A_0)
		{
			StringValue retVal;
			if (A_0.StartsWithText(" ") || A_0.StartsWithText("\t"))
			{
				retVal = StringValue.FromText(A_0.SubstringFrom(1));
			}
			else
			{
				int colon = A_0.IndexOfChar(':');
				retVal = StringValue.FromText((colon == -1 || colon + 2 > A_0.Length()) ? "" : A_0.SubstringFrom(colon + 2));
			}
			return retVal;
		}
	}

	internal class ServerEventRelay : DatagramClient
	{
		internal const int TransferModeBinary = 514;

		private IRshellEvents rshellEvents = null;

		public ServerEventRelay(object A_0, object A_1) : base(A_1)
		{
			if (A_0 is IRshellEvents)
			{
				rshellEvents = (IRshellEvents)A_0;
			}

			try
			{
				SetDestinationPort(514);
			}
			catch (CoreException)
			{
			}
		}

		public StringValue GetDataLine()
		{
			StringValue retVal = GetDomain();

			return retVal;
		}

		public void SetResponseLine(StringValue A_0)
		{
			if (GetResponseLine().Length() == 0)
			{
				ExtractBody(A_0);
			}
			SetDomain(A_0);
		}

		public StringValue GetResponseLine()
		{
			StringValue retVal = GetHostname();

			return retVal;
		}

		public void ExtractBody(StringValue A_0)
		{
			SetHostname(A_0);
		}

		internal override bool UsesReservedPorts()
		{
			return true;
		}

		public override void NotifyConnectResult(CoreException A_0)
		{
			base.NotifyConnectResult(A_0);
			if (rshellEvents != null)
			{
				if (A_0 != null)
				{
					rshellEvents.a(A_0.b(), A_0.c());
				}
				else
				{
					rshellEvents.a(0, StringValue.FromText("OK"));
				}
			}
		}

		public override void NotifyDisconnect(CoreException A_0)
		{
			base.NotifyDisconnect(A_0);
			if (rshellEvents != null)
			{
				if (A_0 != null)
				{
					rshellEvents.b(A_0.b(), A_0.c());
				}
				else
				{
					rshellEvents.b(0, StringValue.FromText("OK"));
				}
			}
		}

		public override void OnReply(byte[] A_0, bool A_1)
		{
			if (rshellEvents != null)
			{
				rshellEvents.b(A_0, A_1);
			}
		}

		public override void OnPayload(byte[] A_0, bool A_1)
		{
			if (rshellEvents != null)
			{
				rshellEvents.a(A_0, A_1);
			}
		}

		public override void NotifyError(CoreException A_0)
		{
			if (rshellEvents != null)
			{
				rshellEvents.c(A_0.b(), A_0.c());
			}
		}
	}
}
