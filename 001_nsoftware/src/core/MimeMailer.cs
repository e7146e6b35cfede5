/*
 * Sends mail through its SMTP base, either as plain text or, once attachments exist, as a MIME
 * message built in a MimeMessage. Part 0 of that message is the body and parts 1..n are attachment
 * file paths. For a MIME send, the message is saved to a temporary file, and the base gets the
 * MIME header appended to the user's headers and a short preamble as its body. The base's
 * secondary file path is pointed at the saved file, so the transaction streams it after the
 * preamble. The currentTask flag, changed under LockObject, stops sends from overlapping, and the
 * first error from the send, quit and cleanup steps is the one rethrown.
 */
using System;
using nsoftware.core.Interop;
namespace nsoftware.core
{
	internal class MimeMailer : SmtpMailer
	{
		internal const int ModePlain = 0;
		internal const int ModeMime = 1;
		/// <summary>
		/// Set only when the owner implements IMailerEvents; each event override below checks it
		/// for null.
		/// </summary>
		private IMailerEvents mailEvents;
		private MimeMessage message;
		private int currentTask = 0;
		/// <summary>
		/// User-supplied headers, kept apart from the base's header field, which each send
		/// overwrites with these headers (plus the MIME header when attachments exist).
		/// </summary>
		private StringValue mimeHeaders = ComponentBase.EmptyBuffer;
		public MimeMailer(Object owner, Object context) : 
			base(owner, context)
		{
			if (owner is IMailerEvents)
			{
				mailEvents = (IMailerEvents) owner;
			}
			message = new MimeMessage(null, context);
			try
			{
				// Leaves the message with one part, the body; a failure here is ignored.
				SetAttachmentCount(0);
			}
			catch (CoreException)
			{
			}
		}
		public void AddAttachment(StringValue part)
		{
			// Attachments use indices 1..count, so with 2 attachments this grows the message to 4
			// parts and stores the path at index 3.
			int index = GetAttachmentCount() + 1;
			SetAttachmentCount(index);
			SetAttachment(index, part);
		}
		public void SendMail()
		{
			ExecuteCommand(1);
		}
		public void Interrupt()
		{
			ExecuteCommand(0);
		}
		public int CurrentState()
		{
			return currentTask;
		}
		public void ExecuteCommand(int command)
		{
			RunCommand(command);
		}
		private void RunCommand(int command)
		{
			// Command 0 cancels without taking the lock or checking currentTask, so it can
			// interrupt a running send; any value other than 0 or 1 does nothing.
			if (command == 0)
			{
				CancelOperation();
			}
			else if (command == 1)
			{
				ThreadLockHelper.AcquireLock(LockObject);
				try
				{
					// A second send while one is in progress fails with code 166.
					if (currentTask != 0)
					{
						throw new CoreException(166);
					}
					ResetTicks();
					currentTask = command;
				}
				finally
				{
					ThreadLockHelper.ReleaseLock(LockObject);
				}
				FileEntry tempFile = null;
				try
				{
					if (GetAttachmentCount() > 0)
					{
						tempFile = FileEntry.CreateTempFile("ipw", "tmp");
						message.SetData(MimeHeaderCodec.ToDefaultBytes(StringValue.FromText(tempFile.GetFullPath())));
						message.Run(MimeMessage.ActionSaveFile);
						// The header produced by saving the message is appended to the user's
						// headers, so the base writes both ahead of the preamble.
						base.CustomHeaders(StringValue.Concat(CustomHeaders(), message.GetHeader()));
						base.SetText(StringValue.Concat(StringValue.Concat(StringValue.Concat(ComponentBase.NewLine, StringValue.FromText("This is a message encoded in MIME format.")), ComponentBase.NewLine), ComponentBase.NewLine));
						// The base streams this file after the preamble, so the saved MIME message
						// becomes the rest of the DATA section.
						SetSecondaryFilePath(StringValue.FromText(tempFile.GetFullPath()));
					}
					else
					{
						// Without attachments, part 0 is decoded back and sent as plain text, under the
						// user's headers.
						base.CustomHeaders(CustomHeaders());
						base.SetText(BodyText());
						SetSecondaryFilePath(ComponentBase.EmptyBuffer);
					}
					// The base's MAIL command connects if needed and runs the whole transaction; a
					// failure there lands in the catch below.
					base.ExecuteCommand(CommandMail);
				}
				catch (CoreException ex)
				{
					if (PendingError == null)
					{
						PendingError = ex;
					}
				}
				finally
				{
					// Whatever the quit step does to PendingError, the error saved here is
					// restored afterwards, so a send failure is what gets thrown.
					CoreException firstError = PendingError;
					try
					{
						// Quit runs even after a failed send, so the session is ended before the
						// temp file is removed.
						base.ExecuteCommand(CommandQuit);
					}
					catch (CoreException ex)
					{
						if (PendingError == null)
						{
							PendingError = ex;
						}
					}
					if (firstError != null)
					{
						PendingError = firstError;
					}
					try
					{
						if (tempFile != null)
						{
							tempFile.Delete2();
						}
					}
					catch (System.Security.SecurityException)
					{
						if (PendingError == null)
						{
							// A denied delete of the temp file is reported as code 304 only when
							// nothing failed earlier.
							PendingError = new CoreException(304);
						}
					}
					ThreadLockHelper.AcquireLock(LockObject);
					try
					{
						// Cleared under the lock before the rethrow, so a failed send does not
						// leave the mailer busy.
						currentTask = 0;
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
			}
		}
		public StringValue CustomHeaders()
		{
			return mimeHeaders;
		}
		public void CustomHeaders(StringValue value)
		{
			mimeHeaders = ConnectionBase.ExtractBody(value);
		}
		public int GetAttachmentCount()
		{
			return message.GetPartCount() - 1;
		}
		public void SetAttachmentCount(int count)
		{
			// Slot 0 is the body, so the part count is attachments plus one; a negative count is
			// treated as zero and gives 1 part.
			message.SetPartCount(count > - 1 ? count + 1 : 1);
		}
		public StringValue GetAttachment(int index)
		{
			return message.GetPartFilePath(index);
		}
		public void SetAttachment(int index, StringValue path)
		{
			message.SetPartFilePath(index, path);
		}
		public StringValue BodyText()
		{
			try
			{
				// Part 0's bytes are decoded with the header codec's charset; any decoding error
				// gives an empty string.
				return MimeHeaderCodec.DecodeWithCharsetName(message.GetPartBytes(0), ((ComponentBase) this).HeaderCodec.GetDecodingCharset());
			}
			catch (CoreException)
			{
				return StringValue.FromText("");
			}
		}
		public void SetText(StringValue text)
		{
			// With a charset configured, the body is marked 7-bit with a parameter such as
			// charset="name"; without one it is quoted-printable.
			if (((ComponentBase) this).HeaderCodec.GetDecodingCharset().Length() != 0)
			{
				message.SetPartEncodingIndex(0, MimeMessage.EncodingSevenBit);
				message.SetPartContentTypeParams(0, StringValue.Concat(StringValue.Concat(StringValue.FromText("charset=\""), ((ComponentBase) this).HeaderCodec.GetDecodingCharset()), StringValue.FromText("\"")));
			}
			else
			{
				message.SetPartEncodingIndex(0, MimeMessage.EncodingQuotedPrintable);
			}
			message.SetPartContentType(0, StringValue.FromText("text/plain"));
			// A null text stores an empty body; otherwise the text is converted to bytes with the
			// codec's charset.
			message.SetPartBytes(0, text == null ? ComponentBase.EmptyBytes : ((ComponentBase) this).HeaderCodec.GetBytes2(text));
		}
		/// <summary>
		/// These handlers report only to IMailerEvents, without the lock or the pending-error check
		/// the base applies.
		/// </summary>
		public override void NotifyError(CoreException error)
		{
			if (mailEvents != null)
			{
				mailEvents.FireError(error.GetCode(), error.GetDescription());
			}
		}
		public override void OnProgress(int code, StringValue text)
		{
			if (mailEvents != null)
			{
				mailEvents.FirePITrail(code, text);
			}
		}
		public override void OnDataStart()
		{
			if (mailEvents != null)
			{
				mailEvents.FireStartTransfer();
			}
		}
		public override void OnPacket(int count, byte[] data)
		{
			// Only the byte count is forwarded; the data itself is not passed on.
			if (mailEvents != null)
			{
				mailEvents.FireTransfer(count);
			}
		}
		public override void OnDataEnd()
		{
			if (mailEvents != null)
			{
				mailEvents.FireEndTransfer();
			}
		}
	}
}
