/*
 * Converts data between raw bytes and UU, Base64, quoted-printable, URL and ISO-2022-JP encodings,
 * either from file to file or between the encodedData and decodedData byte arrays. Callers set the
 * encoding kind and the data through the setters, then call one of the four entry methods, and
 * each of these goes through Execute. Execute opens Input and Output for the chosen mode and
 * dispatches to one encoder or decoder. In buffer modes it copies the result back into the
 * matching array, and in every case it closes the streams and clears state at the end. The UU and
 * quoted-printable routines share ReadBuffer, WriteBuffer, ReadPosition and LineLength as working
 * state. UU decoding depends on ParseUuHeader having first left the data that follows the header
 * line at the front of ReadBuffer.
 */
using System;
using nsoftware.core.Interop;

namespace nsoftware.core
{
	internal class ContentCodec : ComponentBase
	{
		/// <summary>
		/// Values of state: zero means idle, and each other value names the operation passed to
		/// Execute.
		/// </summary>
		internal const int StateNone = 0;
		internal const int StateDecodeFile = 1;
		internal const int StateEncodeFile = 2;
		internal const int StateDecodeBuffer = 3;
		internal const int StateEncodeBuffer = 4;

		/// <summary>
		/// Selects the codec through EncodingKind; a value outside 0 to 4 matches no case in
		/// Execute, so nothing is encoded or decoded.
		/// </summary>
		internal const int EncodingUu = 0;
		internal const int EncodingBase64 = 1;
		internal const int EncodingQuotedPrintable = 2;
		internal const int EncodingUrl = 3;
		internal const int EncodingIso2022Jp = 4;

		/// <summary>
		/// Steps of the ParseUuHeader state machine: find "begin ", then read the mode, then read
		/// the file name.
		/// </summary>
		private const int SeekBegin = 1;
		private const int ReadMode = 2;
		private const int ReadName = 3;

		private object context;
		private ProgressSink progressSink = null;

		/// <summary>
		/// Nonzero while Execute runs; a call made while it is set returns at once and does
		/// nothing.
		/// </summary>
		private int state;
		private int chunkSize = 1;
		private bool overwrite = false;

		internal ByteStream Input;
		internal ByteStream Output;

		protected internal int EncodingKind = EncodingUu;
		private StringValue fileName = StringValue.FromText("");
		private StringValue fileMode = StringValue.FromText("755");
		/// <summary>
		/// In file modes these hold paths rather than data: decoding reads from the path in
		/// encodedData and writes to decodedData, and encoding reads from decodedData and writes to
		/// encodedData. For UU decoding, decodedData may instead name a folder ending in a
		/// backslash.
		/// </summary>
		private Byte[] encodedData = ComponentBase.EmptyBytes;
		private Byte[] decodedData = ComponentBase.EmptyBytes;

		private bool busy;

		private int reserved = 0;

		/// <summary>
		/// Index into LineBuffers of the array WriteBuffer currently points at; FlushQuotedLine
		/// flips it between 0 and 1.
		/// </summary>
		internal int BufferIndex = 0;
		internal int ReadPosition;

		/// <summary>
		/// Number of bytes filled in WriteBuffer for the current output line.
		/// </summary>
		internal int LineLength;

		internal Byte[][] LineBuffers;
		internal Byte[] ReadBuffer;
		internal Byte[] WriteBuffer;

		/// <summary>
		/// Static lookup tables built by InitAlphabetTables: Base64Chars maps a 6-bit value to its
		/// character, and Base64Values maps a character code below 128 to its 6-bit value.
		/// </summary>
		private static char[] Base64Chars = new char[64];
		private static sbyte[] Base64Values = new sbyte[128];

		private static int Base64ValuesLength = Base64Values.Length;

		public ContentCodec(Object sink, Object context)
		{
			if (sink is ProgressSink)
				progressSink = (ProgressSink)sink;
			this.context = context;
			// Two 100-byte line buffers let FlushQuotedLine carry the tail of an over-long
			// quoted-printable line into the other buffer while it writes the first. ReadBuffer
			// holds 63 bytes, one full UU line: a length character, 60 data characters and CR LF.
			LineBuffers = new byte[2][];
			LineBuffers[0] = new byte[100];
			LineBuffers[1] = new byte[100];
			ReadBuffer = new byte[63];
			WriteBuffer = LineBuffers[BufferIndex];
			InitAlphabetTables();
		}

		public void DecodeFile()
		{
			// Each entry point passes its state code to Run, which calls Execute.
			Run(StateDecodeFile);
		}

		public void DecodeToString()
		{
			Run(StateDecodeBuffer);
		}

		public void EncodeFile()
		{
			Run(StateEncodeFile);
		}

		public void EncodeToString()
		{
			Run(StateEncodeBuffer);
		}

		public int GetProgressStep()
		{
			return chunkSize;
		}

		public void SetProgressStep(int value)
		{
			// Values of zero or less are stored as 1.
			chunkSize = value > 0 ? value : 1;
		}

		public StringValue GetFileName()
		{
			return fileName;
		}

		public void SetFileName(StringValue value)
		{
			fileName = value != null ? value : ComponentBase.EmptyBuffer;
		}

		public Byte[] GetDecodedData()
		{
			return decodedData;
		}

		public void SetDecodedData(Byte[] value)
		{
			decodedData = value != null ? value : ComponentBase.EmptyBytes;
		}

		public Byte[] GetEncodedData()
		{
			return encodedData;
		}

		public void SetEncodedData(Byte[] value)
		{
			encodedData = value != null ? value : ComponentBase.EmptyBytes;
		}

		public void SetDecodedDataRange(Byte[] data, int offset, int length)
		{
			// Copies length bytes from offset into a new array, so later changes to data do not
			// reach the stored value.
			Byte[] slice = new Byte[length];
			SystemHelper.CopyArray(data, offset, slice, 0, length);
			SetDecodedData(slice);
		}

		public void SetEncodedDataRange(Byte[] data, int offset, int length)
		{
			Byte[] slice = new Byte[length];
			SystemHelper.CopyArray(data, offset, slice, 0, length);
			SetEncodedData(slice);
		}

		public bool GetOverwrite()
		{
			return overwrite;
		}

		public void SetOverwrite(bool value)
		{
			overwrite = value;
			return;
		}

		public bool GetIntelliCode()
		{
			return busy;
		}

		public void SetIntelliCode(bool value)
		{
			busy = value;
			return;
		}

		public int GetEncodingKind()
		{
			return EncodingKind;
		}

		public void SetEncodingKind(int value)
		{
			EncodingKind = value;
			return;
		}

		public int GetMaxFileSize()
		{
			return reserved;
		}

		public void SetMaxFileSize(int value)
		{
			return;
		}

		public StringValue GetFileMode()
		{
			return fileMode;
		}

		public void SetFileMode(StringValue value)
		{
			fileMode = value != null ? value : ComponentBase.EmptyBuffer;
		}

		/// <summary>
		/// Moves length bytes from offset to the front of ReadBuffer, reads up to 63 - length more
		/// bytes after them, and returns the filled part as ASCII text. A read result of -1 counts
		/// as zero bytes, so at end of input the text holds only the kept bytes.
		/// </summary>
		private StringValue RefillReadBuffer(int offset, int length)
		{
			SystemHelper.CopyArray(ReadBuffer, offset, ReadBuffer, 0, length);
			int count = Input.Read(ReadBuffer, length, 63 - length);
			if (count == -1)
			{
				count = 0;
			}
			return MimeHeaderCodec.ToAsciiStringRange(ReadBuffer, 0, count + length);
		}

		/// <summary>
		/// Scans Input for the UU header line "begin &lt;mode&gt; &lt;name&gt;", stores the mode in
		/// fileMode, and sets fileName from the header name and the target in decodedData. It
		/// leaves ReadBuffer starting at the first byte after the header line, which is where
		/// DecodeUu begins reading.
		/// </summary>
		internal StringValue ParseUuHeader()
		{
			ByteBuilder nameBuilder = null;
			int index;
			int remaining;
			int parseState = SeekBegin;
			StringValue targetName = MimeHeaderCodec.ToDefaultString(decodedData);
			StringValue text = RefillReadBuffer(0, 0);
			int length;
			for (;;)
			{
				switch (parseState)
				{
					case SeekBegin:
						if ((index = text.IndexOfText("begin ")) != -1)
						{
							parseState = ReadMode;
							remaining = text.Length() - (index + 6);
							text = RefillReadBuffer(index + 6, remaining);
						}
						else
						{
							// Keeps the last five characters so that a "begin " split across two
							// reads is still found. If the refill brings no new bytes, the text is
							// just those five characters and the header is missing.
							text = RefillReadBuffer(text.Length() - 5, 5);
							if (text.Length() == 5)
							{
								throw new CoreException(1);
							}
						}
						break;
					case ReadMode:
						if ((index = text.IndexOfText(" ")) != -1)
						{
							fileMode = StringValue.FromText(text.SubstringRange(0, index));
							parseState = ReadName;
							remaining = text.Length() - (index + 1);
							nameBuilder = new ByteBuilder();
							text = RefillReadBuffer(index + 1, remaining);
						}
						else
						{
							// With no space in the buffer, the parser goes back to searching for
							// "begin ".
							parseState = SeekBegin;
						}
						break;
					case ReadName:
						if ((index = text.IndexOfText("\n")) != -1)
						{
							remaining = text.Length() - (index + 1);
							// Shifts the bytes after the header line to the front of ReadBuffer
							// for DecodeUu; the returned text is not needed because the name comes
							// from text.
							RefillReadBuffer(index + 1, remaining);
							// True when the newline is directly preceded by CR, in which case the
							// CR is left out of the name.
							if (text.IndexOfText("\r\n") + 1 == index)
							{
								index--;
							}
							text = StringValue.Concat(nameBuilder.ToByteString(), StringValue.FromText(text.SubstringRange(0, index)));
							// Order of choice: a decodedData value ending in a backslash is a
							// folder, and the header name is appended to it. Any other non-empty
							// decodedData is the full output path, and the header name is ignored.
							// Otherwise a fileName ending in a backslash serves as the folder, and
							// if none of these apply the header name is used alone.
							if (targetName.EndsWithText("\\"))
							{
								fileName = StringValue.Concat(targetName, text);
							}
							else if (targetName.Length() > 0)
							{
								fileName = targetName;
							}
							else if (fileName.EndsWithText("\\"))
							{
								fileName = StringValue.Concat(fileName, text);
							}
							else
							{
								fileName = text;
							}
							return fileName;
						}
						// With no newline yet, all but the last character go into nameBuilder and
						// the last is kept while more input is read; if nothing new arrives, the
						// header is incomplete.
						length = text.Length();
						nameBuilder.Append(text.SubstringRange(0, length - 1));
						text = RefillReadBuffer(length - 1, 1);
						if (text.Length() == 1)
						{
							throw new CoreException(1);
						}
						break;
				}
			}
		}

		/// <summary>
		/// Opens Output on path and refuses an existing file unless overwrite is set. An
		/// IOException on open becomes error 4 when the file already existed and error 3 otherwise.
		/// </summary>
		private void OpenOutputFile(StringValue path)
		{
			bool exists = new System.IO.FileInfo(StringValue.ToNativeString(path)).Exists;
			if (!overwrite)
			{
				if (exists)
				{
					throw new CoreException(8, path);
				}
			}
			try
			{
				Output = new WriteFileStream(StringValue.ToNativeString(path));
			}
			catch (System.IO.IOException)
			{
				if (exists)
				{
					throw new CoreException(4, path);
				}
				throw new CoreException(3, path);
			}
		}

		/// <summary>
		/// Resolves both paths to full form and throws unless path lies below folder, compared
		/// without regard to case; an empty folder means the current directory. Example: folder
		/// C:\out\ and path C:\out\..\x.txt resolves to C:\x.txt, which does not start with
		/// C:\out\, so CoreException(1) is thrown.
		/// </summary>
		private static void EnsureWithinFolder(StringValue folder, StringValue path)
		{
			string basePath = System.IO.Path.GetFullPath(folder.Length() > 0 ? StringValue.ToNativeString(folder) : ".");
			if (!basePath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) && !basePath.EndsWith(System.IO.Path.AltDirectorySeparatorChar.ToString()))
			{
				basePath += System.IO.Path.DirectorySeparatorChar;
			}
			string fullPath = System.IO.Path.GetFullPath(StringValue.ToNativeString(path));
			if (!fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase))
			{
				throw new CoreException(1);
			}
		}

		/// <summary>
		/// Closes both streams and ignores an IOException from each, so the second stream is still
		/// closed. It then clears both references so the next run starts fresh.
		/// </summary>
		private void CloseStreams()
		{
			try
			{
				if (Input != null)
				{
					Input.Close();
				}
			}
			catch (System.IO.IOException)
			{
			}
			try
			{
				if (Output != null)
				{
					Output.Close();
				}
			}
			catch (System.IO.IOException)
			{
			}
			Input = null;
			Output = null;
		}

		public int GetFileCount()
		{
			return 0;
		}

		public int GetState()
		{
			return state;
		}

		public void Run(int operation)
		{
			Execute(operation);
		}

		/// <summary>
		/// Runs one operation, or returns without effect when another is already in progress, which
		/// includes a nested call from a progress callback. IOExceptions are wrapped in
		/// CoreException, and the finally block closes the streams and resets state even when an
		/// operation throws.
		/// </summary>
		private void Execute(int operation)
		{
			if (state != StateNone)
			{
				return;
			}
			state = operation;
			try
			{
				switch (operation)
				{
					case StateDecodeFile:
						try
						{
							Input = new ReadFileStream(StringValue.ToNativeString(MimeHeaderCodec.ToDefaultString(encodedData)));
						}
						catch (System.IO.FileNotFoundException)
						{
							throw new CoreException(4, MimeHeaderCodec.ToDefaultString(encodedData));
						}
						StringValue outputPath;
						if (EncodingKind == EncodingUu)
						{
							// baseFolder is null only when decodedData names an explicit output
							// file. Otherwise the path built from the header name is checked to
							// stay inside the folder, and an empty folder means the current
							// directory.
							StringValue targetName = MimeHeaderCodec.ToDefaultString(decodedData);
							StringValue baseFolder = targetName.EndsWithText("\\") ? targetName : targetName.Length() > 0 ? null : fileName.EndsWithText("\\") ? fileName : StringValue.FromText("");
							outputPath = ParseUuHeader();
							if (baseFolder != null)
							{
								EnsureWithinFolder(baseFolder, outputPath);
							}
						}
						else
						{
							outputPath = MimeHeaderCodec.ToDefaultString(decodedData);
						}
						OpenOutputFile(outputPath);
						switch (EncodingKind)
						{
							case EncodingUu:
								DecodeUu();
								break;
							case EncodingBase64:
								DecodeBase64();
								break;
							case EncodingQuotedPrintable:
								DecodeQuotedPrintable();
								break;
							case EncodingUrl:
								DecodeUrlEncoding();
								break;
							case EncodingIso2022Jp:
								DecodeIso2022Jp();
								break;
						}
						break;
					case StateEncodeFile:
						try
						{
							Input = new ReadFileStream(StringValue.ToNativeString(MimeHeaderCodec.ToDefaultString(decodedData)));
						}
						catch (System.IO.FileNotFoundException)
						{
							throw new CoreException(4, MimeHeaderCodec.ToDefaultString(decodedData));
						}
						OpenOutputFile(MimeHeaderCodec.ToDefaultString(encodedData));
						switch (EncodingKind)
						{
							case EncodingUu:
								// The UU header needs a name, so the output path is used when none
								// was set.
								if (fileName.Length() == 0)
								{
									fileName = MimeHeaderCodec.ToDefaultString(encodedData);
								}
								EncodeUu();
								break;
							case EncodingBase64:
								EncodeBase64();
								break;
							case EncodingQuotedPrintable:
								EncodeQuotedPrintable();
								break;
							case EncodingUrl:
								EncodeBase64Text();
								break;
							case EncodingIso2022Jp:
								EncodeIso2022Jp();
								break;
						}
						break;
					case StateDecodeBuffer:
						// Buffer modes work in memory and copy the ContentStream contents back
						// into decodedData or encodedData.
						Input = new ByteArrayStream(encodedData);
						Output = new ContentStream();
						switch (EncodingKind)
						{
							case EncodingUu:
								// ParseUuHeader must run first so that ReadBuffer starts at the
								// first encoded line.
								ParseUuHeader();
								DecodeUu();
								break;
							case EncodingBase64:
								DecodeBase64();
								break;
							case EncodingQuotedPrintable:
								DecodeQuotedPrintable();
								break;
							case EncodingUrl:
								DecodeUrlEncoding();
								break;
							case EncodingIso2022Jp:
								DecodeIso2022Jp();
								break;
						}
						decodedData = ((ContentStream) Output ).GetContents();
						break;
					case StateEncodeBuffer:
						Input = new ByteArrayStream(decodedData);
						Output = new ContentStream();
						switch (EncodingKind)
						{
							case EncodingUu:
								// Empty input is rejected with error 7 before any header is
								// written.
								if (decodedData.Length == 0)
								{
									throw new CoreException(7);
								}
								EncodeUu();
								break;
							case EncodingBase64:
								EncodeBase64();
								break;
							case EncodingQuotedPrintable:
								EncodeQuotedPrintable();
								break;
							case EncodingUrl:
								EncodeBase64Text();
								break;
							case EncodingIso2022Jp:
								EncodeIso2022Jp();
								break;
						}
						encodedData = ((ContentStream) Output ).GetContents();
						break;
				}
			}
			catch (System.IO.IOException exception)
			{
				throw new CoreException((Exception)exception);
			}
			finally
			{
				CloseStreams();
				state = StateNone;
			}
		}

		/// <summary>
		/// Builds the Base64 tables. Codes from 0 to 'z' that are not in the alphabet map to -1 so
		/// that decoders skip them. '=' maps to 99, a marker outside the 0 to 63 range that
		/// DecodeBase64 treats as padding.
		/// </summary>
		internal void InitAlphabetTables()
		{
			const string alphabet = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/";
			int index;
			for (index = 0; index < alphabet.Length; index++)
			{
				Base64Chars[index] = alphabet[index];
			}
			for (index = 0; index <= 'z'; index++)
			{
				Base64Values[index] = -1;
			}
			for (index = 0; index < alphabet.Length; index++)
			{
				Base64Values[alphabet[index]] = (sbyte)index;
			}
			Base64Values['='] = 99;
		}

		/// <summary>
		/// Reads input three bytes at a time and writes four characters per group, padding a short
		/// final group with '='. Example: "Man" (77, 97, 110) gives 19, 22, 5, 46, written as
		/// "TWFu". A CR LF follows every 76 output characters, which is every 57 input bytes.
		/// </summary>
		internal void EncodeBase64()
		{
			Byte[] triple = new Byte[3];
			int count;
			int next;
			int column = 0;
			ReportProgress(1);
			do
			{
				count = 0;
				for (; count < 3; count++)
				{
					next = Input.ReadByte();
					if (next == -1)
					{
						break;
					}
					triple[count] = (byte)next;
				}
				switch (count)
				{
					case 0:
						break;
					case 1:
						Output.WriteByte(Base64Chars[(triple[0] >> 2) & 63]);
						Output.WriteByte(Base64Chars[(triple[0] << 4) & 48]);
						Output.WriteByte('=');
						Output.WriteByte('=');
						break;
					case 2:
						Output.WriteByte(Base64Chars[(triple[0] >> 2) & 63]);
						Output.WriteByte(Base64Chars[((triple[0] << 4) & 48) | (((triple[1] >> 4) & 15))]);
						Output.WriteByte(Base64Chars[((triple[1] << 2) & 60)]);
						Output.WriteByte('=');
						break;
					case 3:
						Output.WriteByte(Base64Chars[(triple[0] >> 2) & 63]);
						Output.WriteByte(Base64Chars[((triple[0] << 4) & 48) | (((triple[1] >> 4) & 15))]);
						Output.WriteByte(Base64Chars[((triple[1] << 2) & 60) | (((triple[2] >> 6) & 3))]);
						Output.WriteByte(Base64Chars[(triple[2] & 63)]);
						break;
				}
				column += 4;
				if (column == 76)
				{
					Output.WriteByte(13);
					Output.WriteByte(10);
					column = 0;
				}
			} while (count == 3);
			ReportProgress(100);
		}

		/// <summary>
		/// Collects four 6-bit values at a time, skipping characters whose table value is negative,
		/// such as line breaks, and writes one to three bytes per group. End of input returns at
		/// once, so a final group of fewer than four characters produces no output.
		/// </summary>
		internal void DecodeBase64()
		{
			sbyte[] quad = new sbyte[4];
			ReportProgress(1);
			for (;;)
			{
				int next;
				int byteCount;
				int filled = 0;
				while (filled < 4)
				{
					next = Input.ReadByte();
					if (next == -1)
					{
						ReportProgress(100);
						return;
					}
					else
						if (next < Base64ValuesLength && Base64Values[next] >= 0)
						{
							quad[filled++] = Base64Values[next];
						}
				}
				// Padding sets the byte count: "xx==" gives 1 and "xxx=" gives 2. Example: "TWE="
				// is 19, 22, 4, 99, so two bytes are written, 77 and 97, which is "Ma".
				byteCount = quad[3] == 99 ? quad[2] == 99 ? 1 : 2 : 3;
				switch (byteCount)
				{
					case 1:
						Output.WriteByte(((quad[0] << 2 | quad[1] >> 4) & 255));
						break;
					case 2:
						Output.WriteByte(((quad[0] << 2 | quad[1] >> 4) & 255));
						Output.WriteByte(((quad[1] << 4 | quad[2] >> 2) & 255));
						break;
					case 3:
						Output.WriteByte(((quad[0] << 2 | quad[1] >> 4) & 255));
						Output.WriteByte(((quad[1] << 4 | quad[2] >> 2) & 255));
						Output.WriteByte(((quad[2] << 6 | quad[3])) & 255);
						break;
				}
			}
		}

		/// <summary>
		/// Reads the whole input into memory, passes it to UrlEncoder.UrlEncode and writes the
		/// result as ASCII; Execute uses this routine for the URL encoding kind.
		/// </summary>
		internal void EncodeBase64Text()
		{
			ByteBuffer buffer = new ByteBuffer();
			Byte[] chunk = new Byte[1000];
			int count;
			while ((count = Input.Read(chunk)) != -1)
			{
				buffer.Append(chunk, 0, count);
			}
			ReportProgress(50);
			string encoded = UrlEncoder.UrlEncode(buffer.ToArray());
			Output.Write(MimeHeaderCodec.ToAsciiBytes(StringValue.FromText(encoded)));
			ReportProgress(100);
		}

		/// <summary>
		/// Reads the whole input, then writes each character as a byte, turning "%hh" into the byte
		/// with hex value hh and '+' into a space. Example: "a%20b+c" yields "a b c".
		/// </summary>
		internal void DecodeUrlEncoding()
		{
			ByteBuffer buffer = new ByteBuffer();
			Byte[] chunk = new Byte[1000];
			int count;
			while ((count = Input.Read(chunk)) != -1)
			{
				buffer.Append(chunk, 0, count);
			}
			StringValue text = MimeHeaderCodec.ToAsciiString(buffer.ToArray());
			ReportProgress(50);
			{
				int value;
				int index = 0;
				for (; index < text.Length(); index++)
				{
					char current = text.CharAt(index);
					value = current;
					if (current == '%')
					{
						// If the two characters after '%' are not valid hex, the parse throws, the
						// '%' itself is written, and scanning resumes at the next character.
						try
						{
							value = int.Parse(text.SubstringRange(index + 1, index + 3), System.Globalization.NumberStyles.HexNumber);
							index += 2;
						}
						catch (System.Exception)
						{
						}
					}
					else
						if (current == '+')
						{
							value = 32;
						}
					Output.WriteByte(value);
				}
			}
			ReportProgress(100);
		}

		/// <summary>
		/// Reads the whole input, turns it into text with the default charset, and writes that text
		/// encoded as ISO-2022-JP.
		/// </summary>
		internal void EncodeIso2022Jp()
		{
			ByteBuffer buffer = new ByteBuffer();
			Byte[] chunk = new Byte[1000];
			int count;
			while ((count = Input.Read(chunk)) != -1)
			{
				buffer.Append(chunk, 0, count);
			}
			ReportProgress(50);
			Output.Write(MimeHeaderCodec.EncodeWithCharsetName(StringValue.ToNativeString(MimeHeaderCodec.ToDefaultString(buffer.ToArray())), "ISO-2022-JP"));
			ReportProgress(100);
		}

		/// <summary>
		/// Reads the whole input, decodes it as ISO-2022-JP and writes the resulting string.
		/// </summary>
		internal void DecodeIso2022Jp()
		{
			ByteBuffer buffer = new ByteBuffer();
			Byte[] chunk = new Byte[1000];
			int count;
			while ((count = Input.Read(chunk)) != -1)
			{
				buffer.Append(chunk, 0, count);
			}
			ReportProgress(50);
			Output.WriteString(StringValue.ToNativeString(MimeHeaderCodec.DecodeWithCharsetName(buffer.ToArray(), StringValue.FromText("ISO-2022-JP"))));
			ReportProgress(100);
		}

		/// <summary>
		/// Writes the "begin &lt;mode&gt; &lt;name&gt;" header, then one line for each 45 input
		/// bytes. Each line holds a length character (count + 32, so 45 gives 'M') and four
		/// characters for every three bytes; each character is a 6-bit value plus 32, with zero
		/// written as '`'. The closing "`" line marks zero length before "end".
		/// </summary>
		internal void EncodeUu()
		{
			Output.Write(MimeHeaderCodec.ToDefaultBytes(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.FromText("begin "), fileMode), StringValue.FromText(" ")), fileName), ComponentBase.NewLine)));
			int count;
			while ((count = Input.Read(ReadBuffer, 0, 45)) != -1)
			{
				int sextet;
				// Zeroes the two bytes after the data so that a final group of one or two bytes
				// encodes as if padded with zeros.
				ReadBuffer[count + 1] = 0;
				ReadBuffer[count] = 0;
				WriteBuffer[0] = (byte)(count + 32);
				ReadPosition = 0;
				LineLength = 1;
				while (ReadPosition < count)
				{
					sextet = ReadBuffer[ReadPosition] >> 2;
					WriteBuffer[LineLength++] = (byte)(sextet == 0 ? 96 : sextet + 32);
					sextet = (ReadBuffer[ReadPosition] & 3) << 4 | ((ReadBuffer[ReadPosition + 1] & 255) >> 4);
					WriteBuffer[LineLength++] = (byte)(sextet == 0 ? 96 : sextet + 32);
					sextet = (ReadBuffer[ReadPosition + 1] & 15) << 2 | ((ReadBuffer[ReadPosition + 2] & 255) >> 6);
					WriteBuffer[LineLength++] = (byte)(sextet == 0 ? 96 : sextet + 32);
					sextet = ReadBuffer[ReadPosition + 2] & 63;
					WriteBuffer[LineLength++] = (byte)(sextet == 0 ? 96 : sextet + 32);
					ReadPosition += 3;
				}
				WriteBuffer[LineLength++] = 13;
				WriteBuffer[LineLength++] = 10;
				Output.Write(WriteBuffer, 0, LineLength);
			}
			Output.Write(MimeHeaderCodec.ToDefaultBytes(StringValue.FromText("`\r\nend\r\n")));
		}

		/// <summary>
		/// Decodes UU lines from ReadBuffer until a line starts with '`', the zero-length line. The
		/// length character minus 32 gives the byte count, and each four characters give three
		/// bytes. Only count bytes are written, even when the last group decodes up to two extra.
		/// Example: a line starting with 'M' holds 45 bytes in 60 characters. Any exception,
		/// including malformed lines and read errors, becomes CoreException(1).
		/// </summary>
		internal void DecodeUu()
		{
			try
			{
				while (ReadBuffer[0] != 96)
				{
					int count = ReadBuffer[0] - 32;
					int first, second, third, fourth;
					ReadPosition = 1;
					LineLength = 0;
					while (LineLength < count)
					{
						first = ReadBuffer[ReadPosition++];
						first = first == 96 ? 0 : first - 32;
						second = ReadBuffer[ReadPosition++];
						second = second == 96 ? 0 : second - 32;
						WriteBuffer[LineLength++] = (byte)((first << 2) + (second >> 4));
						third = ReadBuffer[ReadPosition++];
						third = third == 96 ? 0 : third - 32;
						WriteBuffer[LineLength++] = (byte)((second << 4) + (third >> 2));
						fourth = ReadBuffer[ReadPosition++];
						fourth = fourth == 96 ? 0 : fourth - 32;
						WriteBuffer[LineLength++] = (byte)((third << 6) + fourth);
					}
					Output.Write(WriteBuffer, 0, count);
					// Skips an LF or CR LF line end so that ReadPosition points at the length
					// character of the next line.
					if (ReadBuffer[ReadPosition] == 10)
					{
						ReadPosition++;
					}
					else
						if (ReadBuffer[ReadPosition] == 13 && ReadBuffer[ReadPosition + 1] == 10)
						{
							ReadPosition += 2;
						}
					// Shifts the unread bytes to the front and refills the freed tail. Past the end of
					// the input the tail is filled with '`', which ends the data.
					if (ReadPosition < 63)
					{
						SystemHelper.CopyArray(ReadBuffer, ReadPosition, ReadBuffer, 0, 63 - ReadPosition);
					}
					int read = System.Math.Max(Input.Read(ReadBuffer, 63 - ReadPosition, ReadPosition), 0);
					for (int filled = 63 - ReadPosition + read; filled < 63; filled++)
					{
						ReadBuffer[filled] = 96;
					}
				}
			}
			catch (System.Exception)
			{
				throw new CoreException(1);
			}
		}

		/// <summary>
		/// Bytes that quoted-printable writes unchanged: printable ASCII other than '=' (61), plus
		/// tab.
		/// </summary>
		private static bool IsPrintable(int value)
		{
			return value >= 32 && value <= 60 || value >= 62 && value <= 126 || value == 9;
		}

		/// <summary>
		/// Ends the current line in WriteBuffer and swaps to the other line buffer. A line over 76
		/// bytes is cut at 75, or earlier at an '=' found from index 73 so that an escape such as
		/// "=0d" is not split. The cut-off tail moves into the next buffer, and the line ends with
		/// a soft break '=' plus CR LF. Example: 77 bytes with no '=' at 73 or 74 writes 75 bytes
		/// plus "=" CR LF and carries 2 bytes.
		/// </summary>
		private void FlushQuotedLine()
		{
			int lineEnd = 75;
			BufferIndex = 1 - BufferIndex;
			byte[] nextBuffer = LineBuffers[BufferIndex];
			if (LineLength > 76)
			{
				for (int index = 73; index < LineLength - 2; ++index)
				{
					if (WriteBuffer[index] == '=')
					{
						lineEnd = index;
						break;
					}
				}
				LineLength -= lineEnd;
				SystemHelper.CopyArray(WriteBuffer, lineEnd, nextBuffer, 0, LineLength);
				WriteBuffer[lineEnd++] = (byte)'=';
			}
			else
				if (LineLength > 0)
				{
					// Hard line break: when the line ends in a space or tab, that character
					// becomes a soft break '='. The whitespace moves, with a CR LF, to the start
					// of the next buffer, so the written line ends in '=' rather than whitespace.
					lineEnd = LineLength;
					LineLength = 0;
					byte last = WriteBuffer[lineEnd - 1];
					if (last == ' ' || last == 9)
					{
						WriteBuffer[lineEnd - 1] = (byte)'=';
						nextBuffer[0] = last;
						nextBuffer[1] = 13;
						nextBuffer[2] = 10;
						LineLength = 3;
					}
				}
				else
				{
					// An empty line writes just CR LF.
					lineEnd = 0;
				}
			WriteBuffer[lineEnd++] = 13;
			WriteBuffer[lineEnd++] = 10;
			Output.Write(WriteBuffer, 0, lineEnd);
			WriteBuffer = nextBuffer;
		}

		/// <summary>
		/// Copies printable bytes and writes the others as '=' plus two lowercase hex digits,
		/// flushing a line when it passes 76 bytes. An input CR LF becomes a hard line break
		/// through FlushQuotedLine. following holds a byte read ahead after a lone CR, and 10 there
		/// means none is pending. Example: byte 10 on its own becomes "=0a".
		/// </summary>
		internal void EncodeQuotedPrintable()
		{
			int current = Input.ReadByte();
			int following = 10;
			LineLength = 0;
			ReportProgress(1);
			while (current != -1)
			{
				if (current == 13)
				{
					if ((following = Input.ReadByte()) == 10)
					{
						FlushQuotedLine();
						current = Input.ReadByte();
						continue;
					}
				}
				StringValue hex;
				if (IsPrintable(current))
				{
					WriteBuffer[LineLength++] = (byte)current;
				}
				else
				{
					hex = StringValue.FromText(string.Format("{0:x}", current));
					WriteBuffer[LineLength++] = (byte)'=';
					if (hex.Length() == 1)
					{
						WriteBuffer[LineLength++] = (byte)'0';
						WriteBuffer[LineLength++] = (byte)hex.CharAt(0);
					}
					else
					{
						WriteBuffer[LineLength++] = (byte)hex.CharAt(0);
						WriteBuffer[LineLength++] = (byte)hex.CharAt(1);
					}
				}
				if (LineLength > 76)
				{
					FlushQuotedLine();
				}
				// The byte read ahead after a lone CR is processed next; otherwise a new byte is
				// read.
				current = following == 10 ? Input.ReadByte() : following;
				following = 10;
			}
			// The last line is written without a trailing line break.
			if (LineLength > 0)
			{
				Output.Write(WriteBuffer, 0, LineLength);
			}
			ReportProgress(100);
		}

		/// <summary>
		/// Writes bytes unchanged except '=', which must be followed by two bytes. CR LF there is a
		/// soft line break and is dropped, and anything else is parsed as hex. Example: "=3D"
		/// writes 61. Fewer than two bytes, or digits that are not hex, throw CoreException(1).
		/// </summary>
		internal void DecodeQuotedPrintable()
		{
			int current;
			Byte[] hex = new Byte[2];
			ReportProgress(1);
			while ((current = Input.ReadByte()) != -1)
			{
				if (current == '=')
				{
					int count;
					if ((count = Input.Read(hex)) != 2)
					{
						throw new CoreException(1);
					}
					else
						if (hex[0] == 13 && hex[1] == 10)
						{
							continue;
						}
					try
					{
						int value = int.Parse(StringValue.ToNativeString(MimeHeaderCodec.ToAsciiString(hex)), System.Globalization.NumberStyles.HexNumber);
						Output.WriteByte(value);
					}
					catch (System.FormatException)
					{
						throw new CoreException(1);
					}
				}
				else
				{
					Output.WriteByte(current);
				}
			}
			ReportProgress(100);
		}

		/// <summary>
		/// Forwards the percentage to the sink given to the constructor, if that sink was a
		/// ProgressSink; the routines here report only 1, 50 and 100.
		/// </summary>
		public virtual void ReportProgress(int percent)
		{
			if (progressSink != null)
			{
				progressSink.OnProgress(percent);
			}
		}
	}
}
