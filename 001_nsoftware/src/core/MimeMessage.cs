/*
 * Holds one MIME message and up to 100 parts in parallel arrays: slot 100 stands for the message
 * itself and slots 0 to 99 for parts, each with a row of header fields, a data buffer and an
 * offset and length. The public parse, save and reset calls all go through Run and Execute, which
 * refuse to re-enter and record lastAction. Parsing reads the header, splits the body on the
 * boundary and records only offsets and lengths. Part data is decoded later, on request, by
 * DecodePart from the same file or buffer. Setters rebuild header text through BuildHeader, and
 * saving writes each part's header and encoded body between boundary lines while reporting
 * progress to an optional handler.
 */
using System;
using nsoftware.core.Interop;

namespace nsoftware.core {
	/// <summary>
	/// Class representing the MIME component.
	/// </summary>
	internal class MimeMessage : OperationContext {

		/// <summary>
		/// Action codes passed to Run. activeAction holds one of these while an action runs, and
		/// lastAction keeps the last one once it has finished.
		/// </summary>
		internal const int ActionNone = 0;
		internal const int ActionParseFile = 1;
		internal const int ActionParseMemory = 2;
		internal const int ActionSaveFile = 3;
		internal const int ActionSaveMemory = 4;
		internal const int ActionReset = 5;

		/// <summary>
		/// Indexes into the Encodings table. They are also the values of GetPartEncodingIndex and
		/// SetPartEncodingIndex.
		/// </summary>
		internal const int EncodingSevenBit = 0;
		internal const int EncodingQuotedPrintable = 1;
		internal const int EncodingBase64 = 2;
		internal const int EncodingEightBit = 3;
		internal const int EncodingBinary = 4;

		/// <summary>
		/// Column indexes into each row of partFields. FieldCount is the row width used when the
		/// table is built.
		/// </summary>
		private const int FieldHeader = 0;
		private const int FieldContentType = 1;
		private const int FieldContentTypeParams = 2;
		private const int FieldContentId = 3;
		private const int FieldDisposition = 4;
		private const int FieldDispositionParams = 5;
		private const int FieldEncoding = 6;
		private const int FieldFileName = 7;
		private const int FieldName = 8;
		private const int FieldFilePath = 9;
		private const int FieldCount = 10;
		/// <summary>
		/// Part slots run from 0 to MaxParts - 1. Index 100 in every per-part array is the message
		/// itself, which is why those arrays have 101 entries.
		/// </summary>
		private const int MaxParts = 100;
		private const int MaxLineLength = 76;
		private const int SourceFile = 1;
		private const int SourceMemory = 2;
		private const int TargetFile = 1;
		private const int TargetMemory = 2;

		/// <summary>
		/// Cursor state shared by ReadFieldName, ReadFieldValue and ParseHeaders. headerPos is the
		/// scan position in headerText, and fieldName and fieldValue hold the field most recently
		/// read.
		/// </summary>
		private int headerPos;
		private StringValue headerText;
		private StringValue fieldName;
		private StringValue fieldValue;
		/// <summary>
		/// savedData keeps the message's data buffer across ClearParts during a parse. totalLength
		/// and progressBase spread save progress across parts in WritePart.
		/// </summary>
		private byte[] savedData;
		private long totalLength;
		private int progressBase;

		private static StringValue[] Encodings = new StringValue[] {
			StringValue.FromText("7bit"),
			StringValue.FromText("quoted-printable"),
			StringValue.FromText("base64"),
			StringValue.FromText("8bit"),
			StringValue.FromText("binary")
		};
		/// <summary>
		/// Maps a lowercase file extension, without the dot, to a pair of content type and
		/// encoding. SetPartFilePath uses it. The lookup is case-sensitive, so "JPG" finds no
		/// entry.
		/// </summary>
		private static System.Collections.Hashtable extensionTypes = CreateExtensionTable();

		private static System.Collections.Hashtable CreateExtensionTable() {
			System.Collections.Hashtable table = new System.Collections.Hashtable();
			StringValue[] htm = new StringValue[] { StringValue.FromText("text/html"), Encodings[EncodingQuotedPrintable] };
			StringValue[] txt = new StringValue[] { StringValue.FromText("text/plain"), Encodings[EncodingQuotedPrintable] };
			StringValue[] jpg = new StringValue[] { StringValue.FromText("image/jpg"), Encodings[EncodingBase64] };
			StringValue[] gif = new StringValue[] { StringValue.FromText("image/gif"), Encodings[EncodingQuotedPrintable] };
			StringValue[] bmp = new StringValue[] { StringValue.FromText("image/bmp"), Encodings[EncodingQuotedPrintable] };
			StringValue[] exe = new StringValue[] { StringValue.FromText("application/stream"), Encodings[EncodingBase64] };
			table.Add("htm", htm);
			table.Add("txt", txt);
			table.Add("jpg", jpg);
			table.Add("gif", gif);
			table.Add("bmp", bmp);
			table.Add("exe", exe);
			return table;
		}

		private static StringValue[][] CreateFieldTable(int count, int width) {
			StringValue[][] table = new StringValue[count][];
			for (int i = 0; i < count; i++) {
				table[i] = new StringValue[width];
			}
			return table;
		}

		/// <summary>
		/// handler is kept only if it is a ProgressHandler; otherwise progress reports are dropped.
		/// ClearParts then fills every field with an empty value, so later getters and Length()
		/// checks never see null.
		/// </summary>
		public MimeMessage(object handler, object lockObject) : base(lockObject) {
			random = null;
			codec = new ContentCodec(null, new object());
			activeAction = ActionNone;
			lastAction = ActionNone;
			boundary = StringValue.FromText("");
			boundaryPrefix = StringValue.FromText("boundary");
			partCount = 0;
			partOffsets = new long[101];
			partLengths = new long[101];
			partData = new byte[101][];
			partFields = CreateFieldTable(101, FieldCount);
			progressHandler = null;
			if (handler is ProgressHandler) {
				progressHandler = (ProgressHandler)handler;
			}
			ClearParts();
		}

		private Random random;
		private ContentCodec codec;
		private int activeAction;
		private int lastAction;
		private StringValue boundary;
		private StringValue boundaryPrefix;
		private int partCount;
		private long[] partOffsets;
		private long[] partLengths;
		private byte[][] partData;
		private StringValue[][] partFields;
		internal ProgressHandler progressHandler;

		/// <summary>
		/// Resets the field rows, data, offsets and lengths of all 101 slots, the message slot
		/// included. It does not touch partCount, boundary or lastAction.
		/// </summary>
		private void ClearParts() {
			for (int i = 0; i <= 100; i++) {
				for (int j = 0; j < FieldCount; j++) {
					partFields[i][j] = StringValue.FromText("");
				}
			}
			for (int i = 0; i <= 100; i++) {
				partData[i] = ComponentBase.EmptyBytes;
				partOffsets[i] = partLengths[i] = 0L;
				partFields[i][FieldEncoding] = StringValue.FromText("");
			}
			partFields[100][FieldEncoding] = StringValue.FromText("");
		}

		public void ParseFile() {
			Run(ActionParseFile);
		}

		public void ParseMemory() {
			Run(ActionParseMemory);
		}

		public void SaveToFile() {
			Run(ActionSaveFile);
		}

		public void SaveToMemory() {
			Run(ActionSaveMemory);
		}

		public void Reset() {
			Run(ActionReset);
		}

		/// <summary>
		/// Returns the action now running, or ActionNone when idle.
		/// </summary>
		public int CurrentState() {
			return activeAction;
		}

		public StringValue GetBoundary() {
			return boundary;
		}

		/// <summary>
		/// A null value becomes the empty buffer. The message header is rebuilt only for a
		/// non-empty boundary, so clearing the boundary leaves the old header text in place.
		/// </summary>
		public void SetBoundary(StringValue value) {
			boundary = value != null ? value : ComponentBase.EmptyBuffer;
			if (boundary.Length() > 0) {
				BuildHeader(100);
			}
		}

		public StringValue GetContentType() {
			return partFields[100][FieldContentType];
		}

		/// <summary>
		/// Setting the message content type regenerates the whole message header. Any text stored
		/// earlier through SetHeader is replaced.
		/// </summary>
		public void SetContentType(StringValue value) {
			partFields[100][FieldContentType] = value != null ? value : ComponentBase.EmptyBuffer;
			BuildHeader(100);
		}

		public StringValue GetContentTypeParams() {
			return partFields[100][FieldContentTypeParams];
		}

		public void SetContentTypeParams(StringValue value) {
			partFields[100][FieldContentTypeParams] = value != null ? value : ComponentBase.EmptyBuffer;
			BuildHeader(100);
		}

		/// <summary>
		/// After a parse, partData[100] holds the source: a file name for ParseFile or the raw
		/// bytes for ParseMemory. Here the message body range is decoded with the message's own
		/// Content-Transfer-Encoding. Otherwise the buffer set by SetData or SaveToMemory is
		/// returned as is.
		/// </summary>
		public byte[] GetData() {
			byte[] data;
			if (lastAction != ActionParseMemory && lastAction != ActionParseFile) {
				data = partData[100];
			} else {
				try {
					DecodePart(100, false);
					data = partData[100];
				} catch (CoreException) {
					data = ComponentBase.EmptyBytes;
				}
			}
			return data;
		}

		/// <summary>
		/// Copies length bytes starting at offset, so later changes to the caller's array do not
		/// reach the message.
		/// </summary>
		public void SetDataRange(byte[] value, int offset, int length) {
			byte[] data = new byte[length];
			SystemHelper.CopyArray(value, offset, data, 0, length);
			SetData(data);
		}

		/// <summary>
		/// The message slot's data has three uses: the file path for ParseFile and SaveToFile, the
		/// raw input for ParseMemory, and the output of SaveToMemory.
		/// </summary>
		public void SetData(byte[] value) {
			partData[100] = value != null ? value : ComponentBase.EmptyBytes;
		}

		/// <summary>
		/// Copies the range before handing it to SetPartBytes, so the part's type and encoding are
		/// inferred from the copied bytes only.
		/// </summary>
		public void SetPartDataRange(int index, byte[] value, int offset, int length) {
			byte[] data = new byte[length];
			SystemHelper.CopyArray(value, offset, data, 0, length);
			SetPartBytes(index, data);
		}

		public StringValue GetHeader() {
			return partFields[100][FieldHeader];
		}

		/// <summary>
		/// Stores a normalized header. Any later setter that calls BuildHeader(100) overwrites it.
		/// </summary>
		public void SetHeader(StringValue value) {
			partFields[100][FieldHeader] = value != null ? NormalizeHeader(value) : ComponentBase.EmptyBuffer;
		}

		/// <summary>
		/// Valid part indexes are 0 to partCount - 1, so the message slot 100 is never a valid
		/// part. Getters return empty values for bad indexes, while setters throw through
		/// CheckPart.
		/// </summary>
		private bool IsValidPart(int index) {
			return index >= 0 && index < partCount;
		}

		private void CheckPart(int index) {
			if (!IsValidPart(index)) {
				throw new CoreException(280);
			}
		}

		public StringValue GetPartContentId(int index) {
			return IsValidPart(index) ? partFields[index][FieldContentId] : ComponentBase.EmptyBuffer;
		}

		public void SetPartContentId(int index, StringValue value) {
			CheckPart(index);
			partFields[index][FieldContentId] = value != null ? value : ComponentBase.EmptyBuffer;
			BuildHeader(index);
		}

		public StringValue GetPartContentType(int index) {
			return IsValidPart(index) ? partFields[index][FieldContentType] : ComponentBase.EmptyBuffer;
		}

		public void SetPartContentType(int index, StringValue value) {
			CheckPart(index);
			partFields[index][FieldContentType] = value != null ? value : ComponentBase.EmptyBuffer;
			BuildHeader(index);
		}

		public StringValue GetPartContentTypeParams(int index) {
			return IsValidPart(index) ? partFields[index][FieldContentTypeParams] : ComponentBase.EmptyBuffer;
		}

		public void SetPartContentTypeParams(int index, StringValue value) {
			CheckPart(index);
			partFields[index][FieldContentTypeParams] = value != null ? value : ComponentBase.EmptyBuffer;
			BuildHeader(index);
		}

		public StringValue GetPartDisposition(int index) {
			return IsValidPart(index) ? partFields[index][FieldDisposition] : ComponentBase.EmptyBuffer;
		}

		public void SetPartDisposition(int index, StringValue value) {
			CheckPart(index);
			partFields[index][FieldDisposition] = value != null ? value : ComponentBase.EmptyBuffer;
			BuildHeader(index);
		}

		public StringValue GetPartDispositionParams(int index) {
			return IsValidPart(index) ? partFields[index][FieldDispositionParams] : ComponentBase.EmptyBuffer;
		}

		public void SetPartDispositionParams(int index, StringValue value) {
			CheckPart(index);
			partFields[index][FieldDispositionParams] = value != null ? value : ComponentBase.EmptyBuffer;
			BuildHeader(index);
		}

		/// <summary>
		/// Matches the stored encoding name case-insensitively against the five known names. An
		/// unknown or empty name maps to EncodingSevenBit. For example, "BASE64" gives 2 and
		/// "x-uuencode" gives 0.
		/// </summary>
		private static int EncodingIndexOf(StringValue encoding) {
			for (int i = 0; i < 5; i++) {
				if (Encodings[i].EqualsIgnoreCase(StringValue.ToNativeString(encoding))) {
					return i;
				}
			}
			return EncodingSevenBit;
		}

		/// <summary>
		/// Returns -1 for an invalid index. That value falls into the plain-copy branches of
		/// DecodePart and WritePart.
		/// </summary>
		public int GetPartEncodingIndex(int index) {
			return IsValidPart(index) ? EncodingIndexOf(partFields[index][FieldEncoding]) : -1;
		}

		public void SetPartEncodingIndex(int index, int encoding) {
			CheckPart(index);
			// Out-of-range codes fall back to 7bit instead of failing.
			if (encoding < 0 || encoding > 4) {
				encoding = EncodingSevenBit;
			}
			partFields[index][FieldEncoding] = Encodings[encoding];
			BuildHeader(index);
		}

		/// <summary>
		/// Reopens the parse source named by lastAction and reads just this slot's byte range
		/// through LimitedStream. It then decodes by the slot's encoding into either a temporary
		/// file or memory. Only the parse actions set a source, so callers invoke this only after
		/// ParseFile or ParseMemory.
		/// </summary>
		private void DecodePart(int index, bool toFile) {
			ByteStream source = null;
			try {
				switch (lastAction) {
				case ActionParseFile:
					try {
						// For ParseFile, the message data buffer holds the file name, so it is
						// turned back into a path.
						source = new ReadFileStream(StringValue.ToNativeString(MimeHeaderCodec.ToDefaultString(partData[100])));
					} catch (System.IO.FileNotFoundException) {
						throw new CoreException(4);
					}
					break;
				case ActionParseMemory:
					source = new ByteArrayStream(partData[100]);
					break;
				}
				// The offset and length recorded by Parse confine decoding to this slot's body,
				// excluding its header and the boundary that follows.
				codec.Input = new LimitedStream(source, partOffsets[index], partLengths[index]);
				FileEntry tempFile = null;
				if (toFile) {
					try {
						// toFile decodes into a new temporary file. GetPartFilePath later returns
						// the path of that file.
						tempFile = FileEntry.CreateTempFile("ipw", "tmp");
						codec.Output = new WriteFileStream(tempFile);
					} catch (System.IO.IOException) {
						throw new CoreException(3);
					}
				} else {
					codec.Output = new ContentStream();
				}
				try {
					switch (GetPartEncodingIndex(index)) {
					case EncodingQuotedPrintable:
						codec.DecodeQuotedPrintable();
						break;
					case EncodingBase64:
						codec.DecodeBase64();
						break;
					// 7bit, 8bit, binary and unknown encodings are copied through unchanged in
					// chunks of 20000 bytes.
					default: {
							int count;
							byte[] buffer = new byte[20000];
							while ((count = codec.Input.Read(buffer)) > 0) {
								codec.Output.Write(buffer, 0, count);
							}
						}
						break;
					}
				} catch (System.IO.IOException) {
					throw new CoreException(6);
				}
				if (toFile) {
					// The temporary file path is stored so the next GetPartFilePath call returns
					// it without decoding again.
					partFields[index][FieldFilePath] = StringValue.FromText(tempFile.GetFullPath());
				} else {
					partData[index] = ((ContentStream)codec.Output).GetContents();
				}
			} finally {
				if (codec.Input != null) {
					try {
						codec.Input.Close();
					} catch (System.IO.IOException) {
					}
				}
				if (codec.Output != null) {
					try {
						codec.Output.Close();
					} catch (System.IO.IOException) {
					}
				}
				codec.Input = null;
				codec.Output = null;
			}
		}

		/// <summary>
		/// Returns a path already set or already decoded. After a parse, the first call decodes the
		/// part to a temporary file. With no parse and no path set, it returns an empty path.
		/// </summary>
		public StringValue GetPartFilePath(int index) {
			StringValue path;
			if (!IsValidPart(index)) {
				path = StringValue.FromText("");
			} else {
				StringValue current = partFields[index][FieldFilePath];
				if (current.Length() > 0) {
					path = current;
				} else if (lastAction != ActionParseMemory && lastAction != ActionParseFile) {
					path = StringValue.FromText("");
				} else {
					DecodePart(index, true);
					path = partFields[index][FieldFilePath];
				}
			}
			return path;
		}

		/// <summary>
		/// Sets the path whose file supplies the part's body on save. When neither encoding nor
		/// content type is set yet, they are inferred from the file name. Name, disposition
		/// "attachment" and filename are also filled in.
		/// </summary>
		public void SetPartFilePath(int index, StringValue value) {
			CheckPart(index);
			partFields[index][FieldFilePath] = value != null ? value : ComponentBase.EmptyBuffer;
			if (partFields[index][FieldEncoding].Length() == 0 && partFields[index][FieldContentType].Length() == 0) {
				StringValue fileName = new FileEntry(StringValue.ToNativeString(value)).GetName();
				// The defaults are base64 and application/octet-stream. A known extension then
				// overrides them by writing the fields directly, and the later setters rebuild the
				// header so it shows the override.
				SetPartEncodingIndex(index, EncodingBase64);
				SetPartContentType(index, StringValue.FromText("application/octet-stream"));
				try {
					// Without a dot, LastIndexOfChar gives -1, so the whole name is looked up and
					// usually finds nothing. For example, "photo.jpg" gives image/jpg with base64.
					string extension = fileName.SubstringFrom(fileName.LastIndexOfChar('.') + 1);
					StringValue[] known;
					if ((known = (StringValue[])extensionTypes[extension]) != null) {
						partFields[index][FieldContentType] = known[0];
						partFields[index][FieldEncoding] = known[1];
					}
				} catch (Exception) {
				}
				SetPartName(index, fileName);
				SetPartDisposition(index, StringValue.FromText("attachment"));
				SetPartFileName(index, fileName);
			}
		}

		/// <summary>
		/// After a parse, each call decodes the part's range again from the source. Otherwise the
		/// bytes set by SetPartBytes are returned.
		/// </summary>
		public byte[] GetPartBytes(int index) {
			byte[] data;
			if (!IsValidPart(index)) {
				data = ComponentBase.EmptyBytes;
			} else if (lastAction != ActionParseMemory && lastAction != ActionParseFile) {
				data = partData[index];
			} else {
				DecodePart(index, false);
				data = partData[index];
			}
			return data;
		}

		/// <summary>
		/// When neither encoding nor content type is set, the bytes are scanned from the end to
		/// choose both. The first control byte other than CR, LF or TAB selects base64 and
		/// application/octet-stream at once. If no such byte is found, the type becomes text/plain.
		/// </summary>
		public void SetPartBytes(int index, byte[] value) {
			CheckPart(index);
			partData[index] = value != null ? value : ComponentBase.EmptyBytes;
			if (partFields[index][FieldEncoding].Length() == 0 && partFields[index][FieldContentType].Length() == 0) {
				byte[] data = partData[index];
				bool hasEightBit = false;
				for (int i = data.Length - 1; i >= 0; i--) {
					char c = (char)data[i];
					if (c < ' ' && c != '\r' && c != '\n' && c != '\t') {
						partFields[index][FieldEncoding] = Encodings[EncodingBase64];
						partFields[index][FieldContentType] = StringValue.FromText("application/octet-stream");
						BuildHeader(index);
						return;
					}
					// Any byte above '~' (126) marks the data as 8-bit. For example, "caf\xE9" has
					// no control bytes but one high byte, so it is given quoted-printable.
					if (c > '~') {
						hasEightBit = true;
					}
				}
				partFields[index][FieldEncoding] = hasEightBit ? Encodings[EncodingQuotedPrintable] : Encodings[EncodingBase64];
				partFields[index][FieldContentType] = StringValue.FromText("text/plain");
				BuildHeader(index);
			}
		}

		public StringValue GetPartFileName(int index) {
			return IsValidPart(index) ? partFields[index][FieldFileName] : ComponentBase.EmptyBuffer;
		}

		/// <summary>
		/// The filename feeds the Content-Disposition parameters. Those are rebuilt from both name
		/// and filename before the header is regenerated.
		/// </summary>
		public void SetPartFileName(int index, StringValue value) {
			CheckPart(index);
			partFields[index][FieldFileName] = value != null ? value : ComponentBase.EmptyBuffer;
			BuildDispositionParams(index);
			BuildHeader(index);
		}

		public StringValue GetPartName(int index) {
			return IsValidPart(index) ? partFields[index][FieldName] : ComponentBase.EmptyBuffer;
		}

		/// <summary>
		/// The name feeds the Content-Type parameters as name="...". This replaces any parameters
		/// set earlier through SetPartContentTypeParams.
		/// </summary>
		public void SetPartName(int index, StringValue value) {
			CheckPart(index);
			partFields[index][FieldName] = value != null ? value : ComponentBase.EmptyBuffer;
			BuildContentTypeParams(index);
			BuildHeader(index);
		}

		public StringValue GetPartHeader(int index) {
			return IsValidPart(index) ? partFields[index][FieldHeader] : ComponentBase.EmptyBuffer;
		}

		/// <summary>
		/// Cuts a header at its first blank line so it ends with exactly one NewLine. Two newline
		/// pairs are appended first, and a trailing CR is completed with LF. For example, "A: b"
		/// becomes "A: b\r\n\r\n", the first double newline is at 4, and the text up to 6, "A:
		/// b\r\n", is kept. Anything after a blank line is dropped.
		/// </summary>
		internal static StringValue NormalizeHeader(StringValue header) {
			StringValue text;
			int end;
			StringValue result;
			if (header.Length() == 0) {
				result = ComponentBase.EmptyBuffer;
			} else {
				text = header.EndsWithText(StringValue.ToNativeString(ComponentBase.CarriageReturn))
					? StringValue.Concat(StringValue.Concat(header, ComponentBase.LineFeed), ComponentBase.NewLine)
					: StringValue.Concat(StringValue.Concat(header, ComponentBase.NewLine), ComponentBase.NewLine);
				end = text.IndexOfText(StringValue.ToNativeString(StringValue.Concat(ComponentBase.NewLine, ComponentBase.NewLine)));
				result = StringValue.FromText(text.SubstringRange(0, end + 2));
			}
			return result;
		}

		public void SetPartHeader(int index, StringValue value) {
			CheckPart(index);
			partFields[index][FieldHeader] = value != null ? NormalizeHeader(value) : ComponentBase.EmptyBuffer;
		}

		/// <summary>
		/// After a parse, the length is estimated from the encoded range. Base64 is scaled by 3/4,
		/// so 400 encoded bytes give 300, while other encodings report the raw range length.
		/// Otherwise the length is that of the in-memory data or of the file at FieldFilePath, and
		/// 0 if the file cannot be read.
		/// </summary>
		public int GetPartLength(int index) {
			StringValue path;
			int length;
			if (!IsValidPart(index)) {
				length = 0;
			} else if (lastAction == ActionParseFile || lastAction == ActionParseMemory) {
				switch (GetPartEncodingIndex(index)) {
				case EncodingBase64:
					length = (int)Math.Floor((double)(partLengths[index] * 3L / 4L));
					break;
				default:
					length = (int)partLengths[index];
					break;
				}
			} else {
				path = partFields[index][FieldFilePath];
				if (path.Length() == 0) {
					length = partData[index].Length;
				} else {
					try {
						length = (int)new FileEntry(StringValue.ToNativeString(path)).Length();
					} catch (Exception) {
						length = 0;
					}
				}
			}
			return length;
		}

		public int GetPartCount() {
			return partCount;
		}

		/// <summary>
		/// Only 0 to 99 parts are accepted, and 280 is thrown otherwise. Shrinking the count keeps
		/// the data of the slots dropped. A count of zero rebuilds the message header, whose
		/// defaults depend on partCount.
		/// </summary>
		public void SetPartCount(int count) {
			if (count >= 0 && count < MaxParts) {
				partCount = count;
			} else {
				throw new CoreException(280);
			}
			if (count == 0 || partCount == 0) {
				BuildHeader(100);
			}
		}

		/// <summary>
		/// Reads the text from headerPos up to the next colon as the field name, untrimmed, and
		/// moves past the colon. It returns false at the end of the header or when no colon
		/// remains, which ends the ParseHeaders loop.
		/// </summary>
		private bool ReadFieldName() {
			int colon;
			bool found;
			if (headerPos == headerText.Length()) {
				found = false;
			} else {
				colon = headerText.IndexOfCharFrom(':', headerPos);
				if (colon == -1) {
					found = false;
				} else {
					fieldName = StringValue.FromText(headerText.SubstringRange(headerPos, colon));
					headerPos = colon + 1;
					found = true;
				}
			}
			return found;
		}

		/// <summary>
		/// Reads a field value and unfolds continuation lines. A line followed by one starting with
		/// a space or tab is joined to it with a single space, and that leading whitespace
		/// character is skipped. For example, "a\r\n b\r\n" gives "a b". The loop stops at the
		/// header's final NewLine or at a line that does not continue.
		/// </summary>
		private void ReadFieldValue() {
			int lineEnd;
			int length = headerText.Length();
			ByteBuilder value = new ByteBuilder();
			for (;;) {
				lineEnd = headerText.IndexOfTextFrom(StringValue.ToNativeString(ComponentBase.NewLine), headerPos);
				value.Append(headerText.SubstringRange(headerPos, lineEnd));
				if (lineEnd + 2 == length) {
					break;
				}
				char next = headerText.CharAt(lineEnd + 2);
				if (next != ' ' && next != '\t') {
					break;
				}
				headerPos = lineEnd + 3;
				value.Append(' ');
			}
			headerPos = lineEnd + 2;
			fieldValue = value.ToByteString().Trimmed();
		}

		/// <summary>
		/// name includes its '=', such as "boundary=". A case-sensitive search is tried first, then
		/// a search on the lowercased text. The value after optional spaces is either a quoted
		/// string ending at the first quote not preceded by a backslash, or a token ending at ';',
		/// a space or a tab. For example, in `name="a b.txt"; x=1`, the name "name=" gives a b.txt.
		/// It returns null when the name is absent.
		/// </summary>
		private static StringValue GetParameter(StringValue parameters, StringValue name) {
			int start = parameters.IndexOfText(StringValue.ToNativeString(name));
			if (start == -1) {
				start = parameters.ToLowerCase().IndexOf(StringValue.ToNativeString(name));
			}
			if (start == -1) {
				return null;
			}
			try {
				int end;
				char c;
				start += name.Length();
				for (; parameters.CharAt(start) == ' ' || parameters.CharAt(start) == '\t'; start++) {
				}
				if (parameters.CharAt(start) == '"') {
					end = start + 1;
					while ((end = parameters.IndexOfCharFrom('"', end)) != -1) {
						if (parameters.CharAt(end - 1) != '\\') {
							return StringValue.FromText(parameters.SubstringRange(start + 1, end));
						}
						end++;
					}
					// An unterminated quoted value, or reading past the end of the text, raises
					// 289.
					throw new CoreException(289);
				}
				for (end = start; end < parameters.Length(); end++) {
					c = parameters.CharAt(end);
					if (c == ';' || c == ' ' || c == '\t') {
						return StringValue.FromText(parameters.SubstringRange(start, end));
					}
					if (c == '\\') {
						end++;
					}
				}
				return StringValue.FromText(parameters.SubstringFrom(start));
			} catch (Exception) {
				throw new CoreException(289);
			}
		}

		/// <summary>
		/// For the message slot, only a boundary parameter is taken. For parts, only name is taken,
		/// and it is stored as the part name.
		/// </summary>
		private void ParseContentTypeParams(int index) {
			StringValue value;
			StringValue parameters = partFields[index][FieldContentTypeParams];
			if (index == 100) {
				value = GetParameter(parameters, StringValue.FromText("boundary="));
				if (value != null) {
					boundary = value;
				}
			} else {
				value = GetParameter(parameters, StringValue.FromText("name="));
				if (value != null) {
					partFields[index][FieldName] = value;
				}
			}
		}

		/// <summary>
		/// Splits "type; params" at the first ';'. Parameters are stored trimmed and then scanned,
		/// so a boundary or name found in them overwrites any earlier value.
		/// </summary>
		private void ParseContentType(int index) {
			int separator = fieldValue.IndexOfChar(';');
			if (separator == -1) {
				partFields[index][FieldContentType] = fieldValue;
			} else {
				partFields[index][FieldContentType] = StringValue.FromText(fieldValue.SubstringRange(0, separator));
				StringValue parameters = StringValue.FromText(fieldValue.SubstringFrom(separator + 1).Trim());
				partFields[index][FieldContentTypeParams] = parameters;
				ParseContentTypeParams(index);
			}
		}

		/// <summary>
		/// The message slot keeps its disposition parameters unparsed. For parts, name and then
		/// filename are copied into their fields when present.
		/// </summary>
		private void ParseDispositionParams(int index) {
			StringValue value;
			StringValue parameters = partFields[index][FieldDispositionParams];
			if (index != 100) {
				value = GetParameter(parameters, StringValue.FromText("name="));
				if (value != null) {
					partFields[index][FieldName] = value;
				}
				value = GetParameter(parameters, StringValue.FromText("filename="));
				if (value != null) {
					partFields[index][FieldFileName] = value;
				}
			}
		}

		private void ParseDisposition(int index) {
			int separator = fieldValue.IndexOfChar(';');
			if (separator == -1) {
				partFields[index][FieldDisposition] = fieldValue;
			} else {
				partFields[index][FieldDisposition] = StringValue.FromText(fieldValue.SubstringRange(0, separator));
				StringValue parameters = StringValue.FromText(fieldValue.SubstringFrom(separator + 1).Trim());
				partFields[index][FieldDispositionParams] = parameters;
				ParseDispositionParams(index);
			}
		}

		/// <summary>
		/// Stores headerText as the slot's header, then walks its fields in order. Only five field
		/// names are acted on and all others are skipped. A repeated field overwrites the value
		/// taken from the earlier one.
		/// </summary>
		internal void ParseHeaders(int index) {
			headerPos = 0;
			partFields[index][FieldHeader] = headerText;
			while (ReadFieldName()) {
				ReadFieldValue();
				if (fieldName.EqualsIgnoreCase("MIME-Version")) {
					// MIME-Version is checked only on the message header and must begin with
					// "1.0", or 281 is thrown.
					if (index == 100 && !fieldValue.StartsWithText("1.0")) {
						throw new CoreException(281);
					}
				} else if (fieldName.EqualsIgnoreCase("Content-Id")) {
					partFields[index][FieldContentId] = fieldValue;
				} else if (fieldName.EqualsIgnoreCase("Content-Type")) {
					ParseContentType(index);
				} else if (fieldName.EqualsIgnoreCase("Content-Disposition")) {
					ParseDisposition(index);
				} else if (fieldName.EqualsIgnoreCase("Content-Transfer-Encoding")) {
					partFields[index][FieldEncoding] = fieldValue;
				}
			}
		}

		/// <summary>
		/// Progress is reported from 0 to 100 as input is consumed. A header preset through
		/// SetHeader is used instead of one read from the stream, so in that case the input is
		/// taken to begin with the body. Only offsets and lengths are recorded; no body bytes are
		/// copied.
		/// </summary>
		internal void Parse(ByteStream input, long length) {
			ProgressStream progress = new ProgressStream(input, length, 0, 100, this, LockObject);
			DelimitedReader reader = new DelimitedReader(progress, ComponentBase.CrLfCrLfBytes);
			if (headerText.Length() == 0) {
				headerText = StringValue.Concat(reader.ReadToEnd(), ComponentBase.NewLine);
			}
			partFields[100][FieldHeader] = headerText;
			ParseHeaders(100);
			partOffsets[100] = reader.GetPosition();
			// Without a boundary, the message is treated as a single part that shares the message
			// header and takes the whole body length.
			if (boundary.Length() == 0) {
				partLengths[100] = length - partOffsets[100];
				partCount = 1;
				partFields[0][FieldHeader] = partFields[100][FieldHeader];
				partLengths[0] = partLengths[100];
			} else {
				// Reads the preamble up to the first "--boundary". The message slot's length
				// covers only that preamble, without the delimiter.
				reader.SetDelimiter(MimeHeaderCodec.ToAsciiBytes(StringValue.Concat(StringValue.FromText("--"), boundary)));
				reader.ReadToEnd();
				partLengths[100] = reader.GetPosition() - partOffsets[100] - (boundary.Length() + 2);
				StringValue delimiter = StringValue.Concat(StringValue.FromText("--"), boundary);
				int delimiterLength = delimiter.Length() + 2;
				partCount = 0;
				// Each pass reads a part header up to the blank line, then the body up to the next
				// delimiter. A header block starting with "--" is the closing "--boundary--"
				// marker and ends the loop. At most MaxParts parts are read.
				while (partCount < MaxParts) {
					reader.SetDelimiter(ComponentBase.CrLfCrLfBytes);
					StringValue line = reader.ReadToEnd();
					if (line.StartsWithText("--")) {
						break;
					}
					// The text after a delimiter starts with the line break that ends the boundary
					// line. That break is dropped, and a NewLine is appended so ReadFieldValue
					// finds a final line end. Any other start gives an empty header.
					headerText = line.StartsWithText(StringValue.ToNativeString(ComponentBase.NewLine))
						? StringValue.Concat(StringValue.FromText(line.SubstringFrom(2)), ComponentBase.NewLine)
						: ComponentBase.EmptyBuffer;
					ParseHeaders(partCount);
					partOffsets[partCount] = reader.GetPosition();
					reader.SetDelimiter(MimeHeaderCodec.ToAsciiBytes(delimiter));
					// A part with no following delimiter cannot be measured, so 282 is thrown.
					if (!reader.FoundDelimiter()) {
						throw new CoreException(282);
					}
					// Subtracts the delimiter and the two characters of the line break before it.
					// For example, with boundary "xyz" the delimiter "--xyz" gives delimiterLength
					// 7.
					partLengths[partCount] = reader.GetPosition() - partOffsets[partCount] - delimiterLength;
					partCount++;
				}
			}
		}

		internal void SetBoundaryPrefix(StringValue prefix) {
			boundaryPrefix = prefix;
		}

		/// <summary>
		/// Creates a boundary only when none is set. Five random bytes are base64-encoded with the
		/// shared codec and appended to boundaryPrefix. A codec failure is ignored.
		/// </summary>
		internal void EnsureBoundary() {
			if (boundary.Length() == 0) {
				if (random == null) {
					random = new Random();
				}
				byte[] seedBytes = new byte[5];
				random.NextBytes(seedBytes);
				codec.SetDecodedData(seedBytes);
				codec.SetEncodingKind(ContentCodec.EncodingBase64);
				try {
					codec.Run(ContentCodec.StateEncodeBuffer);
				} catch (CoreException) {
				}
				boundary = StringValue.Concat(boundaryPrefix, MimeHeaderCodec.ToAsciiString(codec.GetEncodedData()));
			}
		}

		/// <summary>
		/// Regenerates the Content-Type parameters from the part name alone. Any other parameters
		/// are discarded, and an empty name leaves them empty.
		/// </summary>
		private void BuildContentTypeParams(int index) {
			StringValue name = partFields[index][FieldName];
			partFields[index][FieldContentTypeParams] = name.Length() > 0
				? StringValue.Concat(StringValue.Concat(StringValue.FromText("name=\""), name), StringValue.FromText("\""))
				: ComponentBase.EmptyBuffer;
		}

		/// <summary>
		/// Builds `name="..."; filename="..."` from whichever of the two values is set. With only a
		/// filename, the text starts with "; ".
		/// </summary>
		private void BuildDispositionParams(int index) {
			StringValue name = partFields[index][FieldName];
			StringValue filename = partFields[index][FieldFileName];
			ByteBuilder result = new ByteBuilder();
			if (name.Length() > 0) {
				result.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.FromText("name=\""), name), StringValue.FromText("\""))));
			}
			if (filename.Length() > 0) {
				result.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.FromText("; filename=\""), filename), StringValue.FromText("\""))));
			}
			partFields[index][FieldDispositionParams] = result.ToByteString();
		}

		/// <summary>
		/// Regenerates the slot's whole header from its fields, replacing any header text set
		/// directly. The message slot gets a MIME-Version line. Content-Type is always written,
		/// with defaults when empty: multipart/mixed plus a boundary for a message with parts, and
		/// otherwise text/plain with charset iso-8859-1. Content-Id and Content-Disposition appear
		/// only when set.
		/// </summary>
		private void BuildHeader(int index) {
			ByteBuilder res = new ByteBuilder();
			if (index == 100) {
				res.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.FromText("MIME-Version: 1.0 (produced by the IP*Works! MIME Component)"), ComponentBase.NewLine)));
			}
			StringValue value = partFields[index][FieldContentId];
			if (value.Length() > 0) {
				res.Append(StringValue.ToNativeString(base.HeaderCodec.EncodeHeaderWithSettings(StringValue.Concat(StringValue.FromText("Content-Id: "), value), 70))).Append(StringValue.ToNativeString(ComponentBase.NewLine));
			}
			StringValue valueStr = partFields[index][FieldContentType];
			if (valueStr.Length() == 0) {
				valueStr = StringValue.FromText(index == 100 && partCount > 0 ? "multipart/mixed" : "text/plain");
			}
			StringValue cattr = partFields[index][FieldContentTypeParams];
			if (cattr.Length() == 0) {
				if (index == 100 && partCount > 0) {
					EnsureBoundary();
					cattr = StringValue.Concat(StringValue.Concat(StringValue.FromText("boundary=\""), boundary), StringValue.FromText("\""));
				} else {
					cattr = StringValue.FromText("charset=\"iso-8859-1\"");
				}
			}
			// Type and parameters are joined with a folded line break and tab, so the parameters
			// sit on a continuation line before EncodeHeaderWithSettings processes the field.
			res.Append(StringValue.ToNativeString(base.HeaderCodec.EncodeHeaderWithSettings(StringValue.Concat(StringValue.Concat(StringValue.Concat(StringValue.FromText("Content-Type: "), valueStr), StringValue.FromText(";\r\n\t")), cattr), 70)));
			res.Append(StringValue.ToNativeString(ComponentBase.NewLine));
			StringValue disp = partFields[index][FieldDisposition];
			StringValue dispAttr;
			if (disp.Length() > 0) {
				dispAttr = partFields[index][FieldDispositionParams];
				if (dispAttr.Length() > 0) {
					disp = StringValue.Concat(StringValue.Concat(disp, StringValue.FromText("; ")), dispAttr);
				}
				res.Append(StringValue.ToNativeString(base.HeaderCodec.EncodeHeaderWithSettings(StringValue.Concat(StringValue.FromText("Content-Disposition: "), disp), 70)));
				res.Append(StringValue.ToNativeString(ComponentBase.NewLine));
			}
			// The encoding is written as stored, without header encoding, and only when it is
			// non-empty.
			StringValue encoding = partFields[index][FieldEncoding];
			if (encoding.Length() > 0) {
				res.Append(StringValue.ToNativeString(StringValue.Concat(StringValue.Concat(StringValue.FromText("Content-Transfer-Encoding: "), encoding), ComponentBase.NewLine)));
			}
			partFields[index][FieldHeader] = res.ToByteString();
		}

		/// <summary>
		/// Encodes one part's body from its file, if a path is set, or from memory into the shared
		/// output. The part claims a slice of the overall progress in proportion to its length.
		/// </summary>
		private void WritePart(ByteStream output, int index) {
			codec.Output = output;
			try {
				ByteStream source;
				if (partFields[index][FieldFilePath].Length() > 0) {
					try {
						source = new ReadFileStream(StringValue.ToNativeString(partFields[index][FieldFilePath]));
					} catch (System.IO.FileNotFoundException) {
						throw new CoreException(4);
					}
				} else {
					source = new ByteArrayStream(partData[index]);
				}
				int length = GetPartLength(index);
				// For example, parts of 300 and 700 bytes give totalLength 1001. Part 0 reports 0
				// to 29, and part 1 reports 29 to 98.
				int progressPct = (int)(length * 100 / totalLength);
				codec.Input = new ProgressStream(source, length, progressBase, progressBase + progressPct, this, LockObject);
				progressBase += progressPct;
				try {
					switch (GetPartEncodingIndex(index)) {
					case EncodingQuotedPrintable:
						codec.EncodeQuotedPrintable();
						break;
					case EncodingBase64:
						codec.EncodeBase64();
						break;
					default: {
							int count;
							byte[] buffer = new byte[20000];
							while ((count = codec.Input.Read(buffer)) > 0) {
								codec.Output.Write(buffer, 0, count);
							}
						}
						break;
					}
				} catch (System.IO.IOException) {
					throw new CoreException(6);
				}
			} finally {
				if (codec.Input != null) {
					try {
						codec.Input.Close();
					} catch (System.IO.IOException) {
					}
				}
				codec.Input = null;
				codec.Output = null;
			}
		}

		/// <summary>
		/// Writes only the body of a multipart message. The message header is rebuilt into
		/// partFields[100] but not written to output, and a message with no parts writes nothing.
		/// Each part is written as a line break, its header, a line break, the encoded body, and
		/// then the next delimiter line.
		/// </summary>
		private void WriteMessage(ByteStream output) {
			BuildHeader(100);
			try {
				if (partCount > 0) {
					byte[] bnd = MimeHeaderCodec.ToAsciiBytes(StringValue.Concat(StringValue.Concat(ComponentBase.NewLine, StringValue.FromText("--")), boundary));
					output.Write(bnd);
					progressBase = 0;
					// totalLength starts at 1 so WritePart never divides by zero when every part
					// is empty.
					totalLength = 1L;
					for (int j = 0; j < partCount; j++) {
						totalLength += GetPartLength(j);
					}
					for (int i = 0; i < partCount; i++) {
						output.Write(ComponentBase.CrLfPattern);
						output.Write(MimeHeaderCodec.ToAsciiBytes(partFields[i][FieldHeader]));
						output.Write(ComponentBase.CrLfPattern);
						WritePart(output, i);
						output.Write(bnd);
					}
					// Appending "--" after the last delimiter forms the closing boundary line.
					output.Write(MimeHeaderCodec.ToAsciiBytes(StringValue.Concat(StringValue.FromText("--"), ComponentBase.NewLine)));
				}
			} catch (System.IO.IOException) {
				throw new CoreException(6);
			}
		}

		public void Run(int action) {
			Execute(action);
		}

		/// <summary>
		/// activeAction acts as a busy flag, so a call made during another action throws 284.
		/// lastAction is recorded and the flag cleared in the finally block, even when the action
		/// fails. I/O errors are reported as 4.
		/// </summary>
		private void Execute(int action) {
			if (activeAction != ActionNone) {
				throw new CoreException(284);
			}
			ByteStream input = null;
			ByteStream output = null;
			try {
				try {
					activeAction = action;
					StringValue fileName;
					switch (action) {
					case ActionParseFile:
						// ClearParts wipes the message slot too. The file name in its data and the
						// preset header are saved first, and the data is restored afterwards.
						savedData = partData[100];
						headerText = partFields[100][FieldHeader];
						fileName = MimeHeaderCodec.ToDefaultString(savedData);
						input = new ReadFileStream(StringValue.ToNativeString(fileName));
						ClearParts();
						partData[100] = savedData;
						Parse(input, new FileEntry(StringValue.ToNativeString(fileName)).Length());
						break;
					case ActionParseMemory:
						savedData = partData[100];
						headerText = partFields[100][FieldHeader];
						input = new ByteArrayStream(partData[100]);
						ClearParts();
						partData[100] = savedData;
						Parse(input, (long)savedData.Length);
						break;
					case ActionSaveFile:
						output = new WriteFileStream(StringValue.ToNativeString(MimeHeaderCodec.ToDefaultString(partData[100])));
						WriteMessage(output);
						break;
					case ActionSaveMemory:
						output = new ContentStream();
						WriteMessage(output);
						// The serialized body replaces the message data, and GetData then returns
						// it.
						partData[100] = ((ContentStream)output).GetContents();
						break;
					case ActionReset:
						ClearParts();
						break;
					}
				} catch (System.IO.IOException) {
					throw new CoreException(4);
				}
			} finally {
				if (input != null) {
					try {
						input.Close();
					} catch (System.IO.IOException) {
					}
				}
				if (output != null) {
					try {
						output.Close();
					} catch (System.IO.IOException) {
					}
				}
				lastAction = action;
				activeAction = ActionNone;
			}
		}

		/// <summary>
		/// Called by the progress streams created in Parse and WritePart. It forwards the
		/// percentage only when a ProgressHandler was given to the constructor.
		/// </summary>
		public virtual void OnProgress(int percent) {
			if (progressHandler != null) {
				progressHandler.OnProgress(percent);
			}
		}
	}
}
