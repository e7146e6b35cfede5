/*
 * Drives an SMTP session for one set of message fields. Each public action becomes a command
 * number for RunCommand. RunCommand marks the mailer busy under LockObject, connects on demand
 * (greeting, EHLO with HELO fallback, optional AUTH LOGIN) and runs the step. A send issues RSET,
 * the sender verb, one RCPT TO per recipient, DATA, a built header block, the body bytes and the
 * secondary file, and finally the "." terminator. Every server exchange passes through ReadReply,
 * which throws on a negative reply. Errors are gathered into PendingError, rethrown when the
 * command ends, and suppress progress and transfer events while pending.
 */
using System;
using System.Windows.Forms;
using nsoftware.core.Interop;
namespace nsoftware.core
{
	internal class SmtpMailer : ConnectionBase
	{
		internal const int CommandNone = 0;
		internal const int CommandConnect = 1;
		internal const int CommandQuit = 2;
		internal const int CommandMail = 3;
		internal const int CommandReset = 4;
		internal const int CommandExpand = 5;
		internal const int CommandVerify = 6;
		internal const int CommandSendAndMail = 7;
		internal const int CommandSendOrMail = 8;
		internal const int CommandSend = 9;
		internal const int CommandCustom = 10;
		internal const int DefaultPort = 25;
		internal const int SecurePort = 465;
		/// <summary>
		/// Sender address; SendTransaction refuses to run with code 164 while it is empty.
		/// </summary>
		private StringValue from; // sender
		/// <summary>
		/// Recipient list, parsed by GenericArgumentParser for RCPT TO. After VRFY it holds the
		/// server's reply.
		/// </summary>
		private StringValue toAddresses; // recipients
		private StringValue ccAddresses; // Cc list
		private StringValue bccAddresses; // Bcc list
		private StringValue replyTo;
		private StringValue date;
		private StringValue subject;
		private StringValue customHeaders;
		private StringValue bodyText;
		/// <summary>
		/// Cache of bodyText converted through the charset; null means it must be rebuilt.
		/// </summary>
		private byte[] bodyBytes;
		private bool connectionFailed = false;
		/// <summary>
		/// Non-zero while a command runs; RunCommand checks and sets it under LockObject.
		/// </summary>
		private int currentCommand = CommandNone;
		/// <summary>
		/// Folding width passed to the header encoder for each encoded header.
		/// </summary>
		private int lineLength = 72;
		private bool useEhlo = true;
		/// <summary>
		/// Name sent with EHLO/HELO; when empty, the local address is used instead.
		/// </summary>
		private StringValue localHost = StringValue.FromText("");
		private StringValue customCommand = StringValue.FromText("");
		private StringValue username = StringValue.FromText(""); // SMTP auth user
		private StringValue password = StringValue.FromText(""); // SMTP auth password
		private IProtocolEvents events = null;
		public SmtpMailer(Object owner, Object context) : 
			base(owner, context)
		{
			if (owner is IProtocolEvents)
			{
				events = (IProtocolEvents) owner;
			}
			// SMTP lines end in CR LF, so the line terminator is set before any traffic.
			base.SetEol(ComponentBase.CrLfPattern);
			try
			{
				SetOutBufferSize(5000);
                // Owners that are MessageSource start on port 465; all others start on 25.
                SetDestinationPort(owner is MessageSource ? SecurePort : DefaultPort);
			}
			catch (CoreException)
			{
				// This is a ctor we really can't do much in case of an error. 
			}
			ClearFields();
		}
		public void Connect()
		{
			ExecuteCommand(CommandConnect);
		}
		public void Disconnect()
		{
			ExecuteCommand(CommandQuit);
		}
		public void ExpandList(StringValue address)
		{
			ToAddresses(address);
			ExecuteCommand(CommandExpand);
		}
		public void Interrupt()
		{
			ExecuteCommand(CommandNone);
		}
		public void ResetFields()
		{
			ExecuteCommand(CommandReset);
		}
		public void SendMail()
		{
			ExecuteCommand(CommandMail);
		}
		public void SendAndMail()
		{
			ExecuteCommand(CommandSendAndMail);
		}
		public void SendToTerminal()
		{
			ExecuteCommand(CommandSend);
		}
		public void SendOrMail()
		{
			ExecuteCommand(CommandSendOrMail);
		}
		public void VerifyAddress(StringValue address)
		{
			ToAddresses(address);
			ExecuteCommand(CommandVerify);
		}
		/// <summary>
		/// Sends the command (a null one only reads, as for the greeting) and loops over reply
		/// lines. A leading '1' keeps reading. A '2' returns unless the fourth character is '-',
		/// which marks a multi-line reply: "250-SIZE" reads on, while "250 OK" or a bare "250"
		/// returns. A '3' returns, which lets DATA and AUTH continue. '4', '5', any other character
		/// or an empty line throws code 161 with the reply text.
		/// </summary>
		internal void ReadReply(StringValue command)
		{
			if (command != null)
			{
				OnProgress(0, command);
			}
			SendPrefixed(command, ComponentBase.NewLine);
			bool failed = false;
			for (;;)
			{
				OnProgress(1, receivedData);
				int length = receivedData.Length();
				if (length > 0)
				{
					switch (receivedData.CharAt(0))
					{
						case '1':
						{
							break;
						}
						case '2':
						{ // Command success.
							if (length > 3)
							{
								// For EXPN, each positive line's text after the code and separator
								// (from index 4) is raised as a response event.
								if (currentCommand == CommandExpand) // on Expn, make a received event
									OnResponse(StringValue.FromText(receivedData.SubstringFrom(4)));
								if (receivedData.CharAt(3) == 45) // on '-'-response, read next line
									break;
							}
							return;
						}
						case '3':
						{
							return;
						}
						case '4':
						case '5':
						default:
						{
							failed = true;
							break;
						}
					}
				}
				else
				{
					failed = true;
				}
				if (failed)
				{
					throw new CoreException(161, receivedData);
				}
				// Waits for the next reply line before the loop re-examines receivedData.
				WaitForResponse();
			}
		}
		private StringValue ExtractAddress(StringValue address)
		{
			int start = address.IndexOfChar('<') + 1;
			int end = address.IndexOfChar('>');
			if (end == -1)
			{ // Handle the case where someone opts not to enter the <>
				end = address.Length();
			}
			if (end - start > 256)
			{
				end = start + 256;
			}
			return StringValue.FromText(address.SubstringRange(start, end));
		}
		private void SendTransaction(StringValue command)
		{
			if (from.Length() == 0)
			{
				throw new CoreException(164);
			}
			if (toAddresses.Length() == 0)
			{
				throw new CoreException(165);
			}
			// RSET drops any transaction the server still holds from an earlier, failed send on
			// the same connection.
			ReadReply(StringValue.FromText("RSET"));
			ReadReply(StringValue.Concat(StringValue.Concat(StringValue.Concat(command, StringValue.FromText(" FROM: <")), ExtractAddress(from)), StringValue.FromText(">")));
			GenericArgumentParser parser = new GenericArgumentParser(toAddresses);
			while (parser.HasMore())
			{
				// To and Cc entries are sent as parsed, without ExtractAddress; a rejected one
				// aborts the send.
				ReadReply(StringValue.FromText("RCPT TO: <" + parser.Next() + ">"));
			}
			parser = new GenericArgumentParser(ccAddresses);
			while (parser.HasMore())
			{
				ReadReply(StringValue.FromText("RCPT TO: <" + parser.Next() + ">"));
			}
			parser = new GenericArgumentParser(bccAddresses);
			while (parser.HasMore())
			{ // Bcc-recipient mails
				try
				{
					ReadReply(StringValue.FromText("RCPT TO: <" + parser.Next() + ">"));
				}
				catch (CoreException)
				{
				} // for Bcc, ignore given, but wrong address
			} // send the (optional) data
			ReadReply(StringValue.FromText("DATA"));
			ByteBuilder message = new ByteBuilder();
			// Bcc addresses never appear in the header block, only in the RCPT TO commands above.
			message.Append(StringValue.ToNativeString(StringValue.Concat(base.HeaderCodec.EncodeHeaderWithSettings(StringValue.Concat(StringValue.FromText("To: "), toAddresses), lineLength), ComponentBase.NewLine)));
			message.Append(StringValue.ToNativeString(StringValue.Concat(base.HeaderCodec.EncodeHeaderWithSettings(StringValue.Concat(StringValue.FromText("From: "), from), lineLength), ComponentBase.NewLine)));
			int position;
			if (base.HeaderCodec.GetDecodingCharset().Length() > 0)
			{
				position = customHeaders.ToLowerCase().IndexOf("content-type:");
				// A Content-Type header is added only when the custom headers lack "content-type:"
				// at the start of a line. For "X-A: 1" plus line break plus "Content-Type: …", the
				// match is at 8 and the break at 6, 6+2 equals 8, so none is added. A match at 0
				// also counts as line start.
				if (position == -1 || position > 0 && customHeaders.LastIndexOfTextFrom(StringValue.ToNativeString(ComponentBase.NewLine), position) + 2 != position)
				{ // check for It's not a body with the first charater Content-Type:
					message.Append(StringValue.ToNativeString(StringValue.Concat(base.HeaderCodec.EncodeHeaderStandard(StringValue.Concat(StringValue.FromText("Content-Type: text/plain; charset="), base.HeaderCodec.GetDecodingCharset()), lineLength), ComponentBase.NewLine)));
				}
			}
			if (subject.Length() > 0)
			{
				message.Append(StringValue.ToNativeString(StringValue.Concat(base.HeaderCodec.EncodeHeaderWithSettings(StringValue.Concat(StringValue.FromText("Subject: "), subject), lineLength), ComponentBase.NewLine)));
			}
			if (replyTo.Length() > 0)
			{
				message.Append(StringValue.ToNativeString(StringValue.Concat(base.HeaderCodec.EncodeHeaderWithSettings(StringValue.Concat(StringValue.FromText("Reply-To: "), replyTo), lineLength), ComponentBase.NewLine)));
			}
			if (date.Length() > 0)
			{
				message.Append(StringValue.ToNativeString(StringValue.Concat(base.HeaderCodec.EncodeHeaderStandard(StringValue.Concat(StringValue.FromText("Date: "), date), lineLength), ComponentBase.NewLine)));
			}
			if (ccAddresses.Length() > 0)
			{
				message.Append(StringValue.ToNativeString(StringValue.Concat(base.HeaderCodec.EncodeHeaderWithSettings(StringValue.Concat(StringValue.FromText("Cc: "), ccAddresses), lineLength), ComponentBase.NewLine)));
			}
			if (customHeaders.Length() > 0)
			{
				// Custom headers are copied without encoding, then the empty line ends the header
				// block.
				message.Append(StringValue.ToNativeString(customHeaders));
			}
			message.Append(StringValue.ToNativeString(ComponentBase.NewLine));
			SendLine(message.ToByteString());
			byte[] body = GetBodyBytes();
			if (body.Length > 0)
			{
				// The offset is reset before each stream so transfer progress counts from zero.
				base.fileOffset = 0;
				OnDataStart();
				ByteBuffer buffer = new ByteBuffer().SetBuffer(body);
				// The body is dot-stuffed before sending, so a line made of a single "." cannot
				// end DATA early.
				SendChunk(MimeHeaderCodec.DotStuff(buffer).ToArray(), 2);
				OnDataEnd();
			}
			if (base.secondaryFilePath.Length() > 0)
			{ // data in request
				base.fileOffset = 0;
				OnDataStart();
				// Streams the file at secondaryFilePath (set by MimeMailer for MIME sends) after
				// any in-memory body.
				ReadSecondary(ConnectionBase.DebugMode, 2);
				OnDataEnd();
			}
			SendLine(ComponentBase.NewLine);
			// The lone "." closes DATA, and ReadReply waits for the server to accept or reject the
			// message.
			ReadReply(StringValue.FromText("."));
		}
		/// <summary>
		/// Maps each send command to its SMTP verb; command values without a case send nothing.
		/// </summary>
		private void SendByCommand(int command)
		{
			int selected = command;
			switch (selected)
			{
				case CommandSendOrMail:
				{
					SendTransaction(StringValue.FromText("SOML"));
					break;
				}
				case CommandSendAndMail:
				{
					SendTransaction(StringValue.FromText("SAML"));
					break;
				}
				case CommandSend:
				{
					SendTransaction(StringValue.FromText("SEND"));
					break;
				}
				case CommandMail:
				{
					SendTransaction(StringValue.FromText("MAIL"));
					break;
				}
			}
		}
		private void SendExpand()
		{
			ReadReply(base.HeaderCodec.EncodeHeaderWithSettings(StringValue.Concat(StringValue.FromText("EXPN "), toAddresses), lineLength));
		}
		private void SendVerify()
		{
			ReadReply(base.HeaderCodec.EncodeHeaderWithSettings(StringValue.Concat(StringValue.FromText("VRFY "), toAddresses), lineLength));
			// The last reply line replaces the recipient list, so callers read the VRFY result
			// through ToAddresses().
			toAddresses = receivedData;
		}
		private void ClearFields()
		{
			// Connection settings, localHost, lineLength, useEhlo and customCommand are kept; only
			// the message fields and credentials are emptied.
			from = toAddresses = ccAddresses = bccAddresses = replyTo = date = subject = customHeaders = bodyText = base.secondaryFilePath = username = password = StringValue.FromText("");
			// Nulling the cache makes the next GetBodyBytes rebuild it from the emptied text.
			bodyBytes = null;
		}
		private void EnsureConnected()
		{
			// Runs the handshake only when no connection is open, so consecutive commands reuse
			// one session.
			if (!IsConnected())
			{
				StringValue hostName = localHost;
				if (localHost.Length() == 0)
				{
					try
					{
						hostName = StringValue.FromText(AddressResolver.GetLocalAddress().ToString());
					}
					catch (ConversionException ex)
					{
						// A failure to resolve the local address surfaces as a CoreException, like
						// every other error here.
						throw new CoreException(ex);
					}
				}
				OnProgress(2, StringValue.FromText("Connecting to mail server."));
				connectionFailed = false;
				RunReceiveLoop();
				try
				{
					// A null command sends nothing and just checks the server greeting.
					ReadReply(null);
					bool useHelo = true;
					if (useEhlo)
					{
						try
						{
							// A rejected EHLO is swallowed and the handshake falls back to HELO.
							ReadReply(StringValue.Concat(StringValue.FromText("EHLO "), hostName));
							useHelo = false;
						}
						catch (CoreException)
						{
						}
					}
					if (useHelo)
					{
						ReadReply(StringValue.Concat(StringValue.FromText("HELO "), hostName));
					}
					// AUTH LOGIN is attempted only when both username and password are non-empty;
					// each is base64-encoded and sent on its own line, and the server's 3xx
					// prompts pass through ReadReply.
					if (username.Length() > 0 && password.Length() > 0)
					{ // smtp auth login
						ReadReply(StringValue.FromText("AUTH LOGIN"));
						ContentCodec codec = new ContentCodec(null, LockObject);
						codec.EncodingKind = ContentCodec.EncodingBase64;
						codec.SetDecodedData(MimeHeaderCodec.ToDefaultBytes(username));
						codec.Run(ContentCodec.StateEncodeBuffer);
						ReadReply(MimeHeaderCodec.ToAsciiString(codec.GetEncodedData()));
						codec.SetDecodedData(MimeHeaderCodec.ToDefaultBytes(password));
						codec.Run(ContentCodec.StateEncodeBuffer);
						ReadReply(MimeHeaderCodec.ToAsciiString(codec.GetEncodedData()));
					}
				}
				catch (CoreException ex)
				{
					try
					{
						// On any handshake failure the session is closed, and a failure to close
						// is ignored so the original error is what the caller sees.
						Quit();
					}
					catch (CoreException)
					{
					}
					throw ex;
				}
			}
		}
		private void Quit()
		{
			if (IsConnected())
			{
				try
				{
					OnProgress(2, StringValue.FromText("Forcing disconnection from SMTP server."));
					ReadReply(StringValue.FromText("QUIT"));
				}
				finally
				{
					// The socket is closed even when the QUIT exchange fails.
					OpenOrClose(false);
				}
			}
		}
		internal void ResetTicks()
		{
			base.ResetTicks();
			// Also resets the header codec's mode at the start of every command.
			base.HeaderCodec.ResetMode();
		}
		public void ExecuteCommand(int command)
		{
			RunCommand(command);
		}
		private void RunCommand(int command)
		{
			if (command == CommandNone)
			{
				// Cancelling needs no lock or busy check, so an interrupt can reach a command
				// already in progress.
				CancelOperation();
				return;
			}
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (currentCommand != CommandNone)
				{
					// Code 166 means another command is already running.
					throw new CoreException(166);
				}
				ResetTicks();
				currentCommand = command;
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
			try
			{
				int selected = command;
				switch (selected)
				{
					case CommandSend:
					case CommandSendOrMail:
					case CommandSendAndMail:
					case CommandMail:
					{
						EnsureConnected();
						SendByCommand(command);
						break;
					}
					case CommandConnect:
					{
						EnsureConnected();
						break;
					}
					case CommandQuit:
					{
						Quit();
						break;
					}
					case CommandReset:
					{
						ClearFields();
						break;
					}
					case CommandExpand:
					{
						EnsureConnected();
						SendExpand();
						break;
					}
					case CommandVerify:
					{
						EnsureConnected();
						SendVerify();
						break;
					}
					case CommandCustom:
					{
						EnsureConnected();
						if (customCommand.Length() > 0)
						{
							ReadReply(customCommand);
						}
						break;
					}
				}
			}
			catch (CoreException ex)
			{
				// Only the first error is kept; a later one never replaces it.
				if (PendingError == null)
				{
					PendingError = ex;
				}
			}
			finally
			{
				ThreadLockHelper.AcquireLock(LockObject);
				try
				{
					// The busy flag is cleared before any rethrow, so the next command can run.
					currentCommand = CommandNone;
					if (PendingError != null)
					{
						// For code 201, StartConnection(false, 0L) is called and any error from it
						// is ignored before the original error is rethrown.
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
		public int CurrentState()
		{
			return currentCommand;
		}
		public void Username(StringValue value)
		{
			// Credential and field setters turn null into an empty buffer, so later Length()
			// checks never see null.
			username = value != null ? value : ComponentBase.EmptyBuffer;
		}
		public StringValue Username()
		{
			return username;
		}
		public void Password(StringValue value)
		{
			password = value != null ? value : ComponentBase.EmptyBuffer;
		}
		public StringValue Password()
		{
			return password;
		}
		public StringValue GetMailServer()
		{
			return GetDestinationHost();
		}
		public void SetMailServer(StringValue host)
		{
			try
			{
				SetDestinationHost(host);
			}
			catch (CoreException ex)
			{
				throw ex;
			}
		}
		public int GetMailPort()
		{
			return GetDestinationPort();
		}
		public void SetPort(int port)
		{
			SetDestinationPort(port);
		}
		public StringValue From()
		{
			return from;
		}
		public void From(StringValue value)
		{
			from = value != null ? value : ComponentBase.EmptyBuffer;
		}
		public StringValue ToAddresses()
		{
			return toAddresses;
		}
		public void ToAddresses(StringValue value)
		{
			toAddresses = value != null ? value : ComponentBase.EmptyBuffer;
		}
		public StringValue CcAddresses()
		{
			return ccAddresses;
		}
		public void CcAddresses(StringValue value)
		{
			ccAddresses = value != null ? value : ComponentBase.EmptyBuffer;
		}
		public StringValue BccAddresses()
		{
			return bccAddresses;
		}
		public void BccAddresses(StringValue value)
		{
			bccAddresses = value != null ? value : ComponentBase.EmptyBuffer;
		}
		public StringValue ReplyTo()
		{
			return replyTo;
		}
		public void ReplyTo(StringValue value)
		{
			replyTo = value != null ? value : ComponentBase.EmptyBuffer;
		}
		public StringValue Date()
		{
			return date;
		}
		public void Date(StringValue value)
		{
			date = value != null ? value : ComponentBase.EmptyBuffer;
		}
		public StringValue DateValue()
		{
			return date;
		}
		public void DateValue(StringValue value)
		{
			date = value != null ? value : ComponentBase.EmptyBuffer;
		}
		public StringValue Subject()
		{
			// The getter returns the subject as the header encoder produces it, folded to
			// lineLength, not the raw stored value.
			return base.HeaderCodec.EncodeHeaderWithSettings(subject, lineLength);
		}
		public void Subject(StringValue value)
		{
			subject = value != null ? value : ComponentBase.EmptyBuffer;
		}
		public StringValue CustomHeaders()
		{
			return customHeaders;
		}
		public void CustomHeaders(StringValue value)
		{
			customHeaders = ConnectionBase.ExtractBody(value);
		}
		/// <summary>
		/// Converts bodyText through the charset once and caches the result until SetText or
		/// ClearFields. A conversion error yields an empty body without raising.
		/// </summary>
		internal byte[] GetBodyBytes()
		{
			if (bodyBytes == null)
			{
				try
				{
					bodyBytes = base.HeaderCodec.GetBytes2(bodyText);
				}
				catch (CoreException)
				{
					bodyBytes = ComponentBase.EmptyBytes;
				}
			}
			return bodyBytes;
		}
		internal void SetBodyBytes(byte[] value)
		{
			// Bytes stored here are sent as the body until SetText or ClearFields clears the
			// cache.
			bodyBytes = value;
		}
		public StringValue BodyText()
		{
			// Gives the cached body bytes as an ASCII string, building the cache first if needed.
			return MimeHeaderCodec.ToAsciiString(GetBodyBytes());
		}
		public void SetText(StringValue value)
		{
			bodyText = value != null ? value : ComponentBase.EmptyBuffer;
			bodyBytes = null;
		}
		public StringValue GetHello()
		{
			return localHost;
		}
		public void SetHello(StringValue value)
		{
			localHost = value != null ? value : ComponentBase.EmptyBuffer;
		}
		public int LineLength()
		{
			return lineLength;
		}
		public void LineLength(int value)
		{
			// Negative widths are stored as 0.
			lineLength = value > 0 ? value : 0;
		}
		public void SetCustomCommand(StringValue value)
		{
			customCommand = value != null ? value : ComponentBase.EmptyBuffer;
			// Setting the command runs it at once, connecting first if needed; an empty command
			// only connects.
			RunCommand(CommandCustom);
		}
		public bool UseEhlo()
		{
			return useEhlo;
		}
		public void UseEhlo(bool value)
		{
			useEhlo = value;
		}
		public override void NotifyConnectResult(CoreException error)
		{
			base.NotifyConnectResult(error);
			if (error == null)
			{
				OnProgress(2, StringValue.FromText("Connected."));
			}
			else
			{
				// A failed connect or disconnect is reported as code 162, not with the error that
				// was passed in.
				NotifyError(new CoreException(162));
			}
		}
		public override void NotifyDisconnect(CoreException error)
		{
			base.NotifyDisconnect(error);
			if (error == null)
			{
				OnProgress(2, StringValue.FromText("Disonnected."));
			}
			else
			{
				NotifyError(new CoreException(162));
			}
		}
		public virtual void OnProgress(int code, StringValue text)
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				// Progress, response and transfer events are raised under the lock and are dropped
				// while an error is pending.
				if (PendingError == null && events != null)
				{
					events.FireTrail(code, text);
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		public virtual void OnResponse(StringValue text)
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (PendingError == null && events != null)
				{
					events.FireResponse(text);
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		public virtual void OnDataStart()
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (PendingError == null && events != null)
				{
					events.FireStartTransfer();
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		public override void OnPacket(int count, byte[] data)
		{
			// Called per packet without the lock, forwarding only the byte count.
			if (PendingError == null && events != null)
			{
				events.FireTransfer(count);
			}
		}
		public virtual void OnDataEnd()
		{
			ThreadLockHelper.AcquireLock(LockObject);
			try
			{
				if (PendingError == null && events != null)
				{
					events.FireEndTransfer();
				}
			}
			finally
			{
				ThreadLockHelper.ReleaseLock(LockObject);
			}
		}
		public override void NotifyError(CoreException error)
		{
			// Errors are forwarded even while another error is pending.
			if (events != null)
			{
				events.FireError(error.GetCode(), error.GetDescription());
			}
		}
	}
}
