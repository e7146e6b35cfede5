/*
 * Encodes header text for mail-style messages and decodes it back, turning runs of non-ASCII text
 * into RFC 2047 base64 encoded words in ISO-2022-JP and folding lines near 65 bytes. EncodeHeader
 * splits the text into words and groups them into segments by charset. It hands each segment to
 * AppendSegment, which writes plain words or encoded words through AppendFolded into one shared
 * output buffer. The mode set by SetMode fixes which charsets encoding may use and the read and
 * write charsets that DecodeBytes, GetBytes2, ExtractCharset and DecodeHeader rely on. Static
 * helpers cover dot-stuffing, minimal integer bytes and string/byte conversion by charset name.
 */
using System;
using System.Text;
using nsoftware.core.Interop;

namespace nsoftware.core
{
	class MimeHeaderCodec
	{
		internal static byte[] CrLfBytes = {(byte)13, (byte)10};

		internal static StringValue EmptyString = StringValue.FromText("");
		/// <summary>
		/// Valid modes run from 0 up to ModeLimit, which is exclusive; SetMode maps anything else
		/// to ModeDefault.
		/// </summary>
		internal const int ModeDefault = 0;
		internal const int ModeEncodedWords = 1;
		internal const int ModeLimit = 2;

		internal static byte[] SpaceByte = {(byte)' '};
		internal static byte[] TabByte = {(byte)9};


		internal static StringValue AsciiCharset = StringValue.FromText("US-ASCII");
		internal static StringValue Utf8Charset = StringValue.FromText("UTF8");
		internal static StringValue Latin1Charset = StringValue.FromText("ISO-8859-1");
		internal static StringValue Iso2022JpCharset = StringValue.FromText("ISO-2022-JP");
		internal static StringValue ShiftJisCharset = StringValue.FromText("SJIS");
		/// <summary>
		/// NoCharset and UnspecifiedCharset are the same empty instance, so an empty name means
		/// plain, unencoded text everywhere in this class.
		/// </summary>
		internal static StringValue NoCharset = EmptyString;
		internal static StringValue UnspecifiedCharset = EmptyString;
		/// <summary>
		/// Holds only the empty and US-ASCII names, so EncodeHeaderStandard never lets CharsetFor
		/// choose ISO-2022-JP.
		/// </summary>
		private static ObjectList defaultCharsets = new ObjectList();
		static MimeHeaderCodec() 		{
			defaultCharsets.Add((Object) NoCharset);
			defaultCharsets.Add((Object) AsciiCharset);
		}

		int mode;
		/// <summary>
		/// Null in ModeDefault. DecodeBytes uses it when non-empty, and ExtractCharset only updates
		/// it when it is non-null.
		/// </summary>
		StringValue readCharset = null;
		StringValue writeCharset = null;
		/// <summary>
		/// Created only by SetMode, so SetMode must run before EncodeHeaderWithSettings.
		/// </summary>
		ObjectList allowedCharsets;
		/// <summary>
		/// Rebuilds all charset state from scratch. ModeDefault clears both charsets and allows
		/// plain text only; ModeEncodedWords writes ISO-2022-JP and sets the read charset to an
		/// empty but non-null value, which lets ExtractCharset fill it in later.
		/// </summary>
		internal void SetMode(int value) 		{
			mode = (value < 0 || value >= ModeLimit) ? ModeDefault : value;
			allowedCharsets = new ObjectList();
			switch (mode) 			{
				case ModeDefault :
					writeCharset = readCharset = null;
					allowedCharsets.Add((Object) NoCharset);
					allowedCharsets.Add((Object) AsciiCharset);
					break;
				case ModeEncodedWords:
					writeCharset = Iso2022JpCharset;
					readCharset = UnspecifiedCharset;
					allowedCharsets.Add((Object) NoCharset);
					allowedCharsets.Add((Object) AsciiCharset);
					allowedCharsets.Add((Object) Iso2022JpCharset);
					break;
			}
		}

		internal int GetMode() 		{
			return mode;
		}

		/// <summary>
		/// Discards any read charset set through SetEncodingCharset or ExtractCharset and restores
		/// the mode's defaults.
		/// </summary>
		internal void ResetMode() 		{
			SetMode(mode);
		}

		/// <summary>
		/// Returns the read charset, the one DecodeBytes uses, with null shown as empty.
		/// </summary>
		internal StringValue GetEncodingCharset() 		{
			return (readCharset == null) ? EmptyString : (readCharset);
		}

		internal void SetEncodingCharset(StringValue value) 		{
			readCharset = value;
		}

		/// <summary>
		/// Returns the write charset, the one GetBytes2 uses, with null shown as empty.
		/// </summary>
		internal StringValue GetDecodingCharset() 		{
			return (writeCharset == null) ? EmptyString : (writeCharset);
		}

		/// <summary>
		/// Any char at or above 0x80 asks for ISO-2022-JP. If that charset is not in the allowed
		/// list, the char stays plain.
		/// </summary>
		static StringValue CharsetFor(char c, ObjectList allowed) 		{
			StringValue candidate = (((c & 0xFF80) != 0)) ? Iso2022JpCharset : NoCharset;
			return ((allowed.Contains(candidate))) ? candidate : NoCharset;
		}

		internal StringValue EncodeHeaderStandard(StringValue text, int flags) 		{
			return EncodeHeader(text, flags, defaultCharsets);
		}

		internal StringValue EncodeHeaderWithSettings(StringValue text, int flags) 		{
			return EncodeHeader(text, flags, allowedCharsets);
		}

		/// <summary>
		/// Returns the new length of the current line, which the caller passes back in on its next
		/// call.
		/// </summary>
		static int AppendFolded(ByteBuffer output, byte[] data, int lineLength) 		{
			output.Append(data);
			lineLength += data.Length;
			// Folds once the line passes 65 bytes, at a space or tab after the line's first byte.
			// The whitespace byte stays at the head of the tail, so the continuation line starts
			// with a space or tab.
			if (lineLength > 65) 			{
				int breakAt = Math.Max(output.LastIndexOf(SpaceByte), output.LastIndexOf(TabByte));
				// Folds only when the whitespace lies inside the current line. For example, at 60
				// bytes, appending " example" gives 68, and the break at that leading space makes
				// " example" (8 bytes) the new line. A line with no whitespace stays long.
				if (breakAt > output.Length() - lineLength) 				{
					byte[] tail = output.Slice(breakAt);
					output.Truncate(breakAt).Append(CrLfBytes).Append(tail);
					lineLength = tail.Length;
				}
			}
			return lineLength;
		}

		/// <summary>
		/// Plain segments are written word by word, and each word keeps its leading whitespace so
		/// folding can break before it. Other segments become one or more " =?charset?B?...?="
		/// words sized to fit the line.
		/// </summary>
		static void AppendSegment(ByteBuffer output, StringValue text, StringValue charset, StringValue previousCharset) 		{
			// LastIndexOf gives -1 when there is no CRLF, which becomes 1 here, so the line is
			// treated as starting at offset 0.
			int lineStart = output.LastIndexOf(CrLfBytes) + 2;
			if (lineStart == 1) 			{
				lineStart = 0;
			}
			int lineLength = output.Length() - lineStart;
			// Plain text goes through ToAsciiBytes, so any non-ASCII char that reaches here is
			// written as '?'.
			if ((charset.Equals(StringValue.ToNativeString(NoCharset)))) 			{
				ByteBuilder word = new ByteBuilder();
				for (int index = 0; index < text.Length(); index++) 				{
					char c = text.CharAt(index);
					if (c == ' ' || c == '\t' || c == '\r' || c == '\n') 					{
						lineLength = AppendFolded(output, ToAsciiBytes(word.ToByteString()), lineLength);
						word = new ByteBuilder(((Object) c) + StringValue.ToNativeString(EmptyString));
					}
					else {
						word.Append(c);
					}
				}
				AppendFolded(output, ToAsciiBytes(word.ToByteString()), lineLength);
			}
			else 			{
				ByteBuffer encoded = new ByteBuffer();
				ContentCodec codec = new ContentCodec(null, new object());
				codec.SetEncodingKind(ContentCodec.EncodingBase64);
				int position = 0;
				// After plain text, a leading space or tab is written outside the encoded word so
				// it still separates the words. After another encoded segment, a space is put
				// before the first encoded word instead.
				if (previousCharset.Equals(StringValue.ToNativeString(NoCharset))) 				{
					char first = text.CharAt(0);
					if (first == ' ' || first == '\t') 					{
						position = 1;
						lineLength = AppendFolded(output, new byte[]{(byte)first}, lineLength);
					}
				}
				else {
					encoded.SetBuffer(SpaceByte);
				}
				while (position < text.Length()) 				{
					try 					{
						// The reserved bytes are the charset name plus 9: "=?" and "?B?", the
						// closing "?=", and one space. For ISO-2022-JP that is 20, so at line
						// length 10 the room is 35.
						int room = 65 - lineLength - (3 + charset.Length() + 1 + 1 + 1 + 2 + 1);
						// If little room is left, the room is measured from the last whitespace,
						// where AppendFolded would fold. Failing that, it is measured from a fresh
						// line.
						if (room < 16) 						{
							int breakAt = Math.Max(output.LastIndexOf(SpaceByte), output.LastIndexOf(TabByte));
							room = 65 - (output.Length() - breakAt) - (3 + charset.Length() + 1 + 1 + 1 + 2 + 1);
						}
						if (room < 16) 						{
							room = 64 - (3 + charset.Length() + 1 + 1 + 1 + 2 + 1);
						}
						// Takes half of the base64 capacity in characters. Room 35 gives (33 * 3 /
						// 4) / 2 = 12 chars, and room 44 gives 15, each divided with integer
						// division.
						int end = position + (room - 2) * 3 / 4 / 2;
						if (end > text.Length()) 						{
							end = text.Length();
						}
						codec.SetDecodedData(EncodeWithCharsetName(text.SubstringRange(position, end), StringValue.ToNativeString(charset)));
						codec.Run(ContentCodec.StateEncodeBuffer);
						encoded.Append(ToAsciiBytes(StringValue.Concat(StringValue.Concat(StringValue.FromText("=?"), charset), StringValue.FromText("?B?")))).Append(codec.GetEncodedData()).Append(ToAsciiBytes(StringValue.FromText("?=")));
						lineLength = AppendFolded(output, encoded.ToArray(), lineLength);
						position = end;
						// Encoded words after the first are each led by a space.
						encoded.SetBuffer(SpaceByte);
					}
					catch (Exception) 					{
					}
				}
			}
		}

		/// <summary>
		/// A word begins at a space or tab and includes that whitespace. Finished words collect in
		/// pending until the charset changes, and then pending is flushed as one segment.
		/// </summary>
		StringValue EncodeHeader(StringValue text, int flags, ObjectList allowed) 		{
			ByteBuffer output = new ByteBuffer();
			StringValue pending = EmptyString;
			StringValue word = EmptyString;
			StringValue wordCharset = NoCharset;
			StringValue segmentCharset = NoCharset;
			StringValue previousCharset = NoCharset;
			for (int index = 0; index < text.Length(); index++) 			{
				char c = text.CharAt(index);
				// Line breaks in the input become spaces, so the output's only CRLFs are the ones
				// added by folding.
				if (c == '\r' || c == '\n') 				{
					c = ' ';
				}
				if (c == ' ' || c == '\t') 				{
					pending = StringValue.Concat(pending, word);
					word = StringValue.FromText(((Object) c) + StringValue.ToNativeString(EmptyString));
					wordCharset = NoCharset;
				}
				else if (c == '"') 				{
					if (!(word.ToString().EndsWith("\\"))) 					{
						pending = StringValue.Concat(pending, word);
						AppendSegment(output, StringValue.FromText(pending.ToString()), segmentCharset, previousCharset);
						pending = EmptyString;
						AppendSegment(output, StringValue.FromText("\""), NoCharset, segmentCharset);
						StringValue none = NoCharset;
						previousCharset = none;
						segmentCharset = none;
						wordCharset = none;
						word = EmptyString;
					}
					else {
						word = StringValue.FromText(StringValue.ToNativeString(word) + ((Object) c));
					}
				}
				else {
					StringValue charset = CharsetFor(c, allowed);
					// Only a switch to a non-plain charset starts a new segment. Plain words after
					// an encoded word stay in the encoded segment until a quote or the end. For
					// example, "abc déf ghi" gives plain "abc" and then " déf ghi" encoded, with
					// its space written literally.
					if (!(charset.Equals(StringValue.ToNativeString(wordCharset)))) 					{
						if (charset.Equals(StringValue.ToNativeString(segmentCharset))) 						{
							wordCharset = charset;
						}
						else if (!(charset.Equals(StringValue.ToNativeString(NoCharset)))) 						{
							// Flushes the words before the current one. The current word, together
							// with its plain prefix, goes into the new segment.
							AppendSegment(output, StringValue.FromText(pending.ToString()), segmentCharset, previousCharset);
							pending = EmptyString;
							previousCharset = segmentCharset;
							wordCharset = segmentCharset = charset;
						}
					}
					word = StringValue.FromText(StringValue.ToNativeString(word) + ((Object) c));
				}
			}
			pending = StringValue.Concat(pending, word);
			AppendSegment(output, StringValue.FromText(pending.ToString()), segmentCharset, previousCharset);
			return ToAsciiString(output.ToArray());
		}

		/// <summary>
		/// ModeDefault returns the text unchanged. Otherwise the first pass decodes
		/// "=?charset?enc?payload?=" words, and the second pass converts any ISO-2022-JP escape
		/// runs still left in the result.
		/// </summary>
		internal StringValue DecodeHeader(StringValue header) 		{
			if (mode == ModeDefault) 			{
				return header;
			}
			else 			{
				StringValue decoded = EmptyString;
				int position = 0;
				for (;;) 				{
					int start = header.IndexOfTextFrom("=?", position);
					if (start == -1) 					{
						break;
					}
					start += 2;
					int end = header.IndexOfTextFrom("?=", start);
					if (end == -1) 					{
						break;
					}
					decoded = StringValue.Concat(decoded, StringValue.FromText(header.SubstringRange(position, start - 2)));
					position = end;
					int charsetEnd = header.IndexOfTextFrom("?", start);
					// The "?" found here is the one in the closing "?=", so the word has no
					// encoding field and parsing stops.
					if (charsetEnd == position) 					{
						break;
					}
					StringValue charset = StringValue.FromText(header.SubstringRange(start, charsetEnd));
					charsetEnd++;
					int encodingEnd = header.IndexOfTextFrom("?", charsetEnd);
					if (encodingEnd == position) 					{
						break;
					}
					StringValue encoding = StringValue.FromText(header.SubstringRange(charsetEnd, encodingEnd));
					encodingEnd++;
					StringValue payload = StringValue.FromText(header.SubstringRange(encodingEnd, position));
					try 					{
						ContentCodec codec = new ContentCodec(null, new object());
						codec.SetEncodedData(ToAsciiBytes(payload));
						// "B" in any case selects base64, and every other encoding name is treated
						// as quoted-printable.
						codec.SetEncodingKind(encoding.EqualsIgnoreCase("b") ? ContentCodec.EncodingBase64 : ContentCodec.EncodingQuotedPrintable);
						codec.Run(ContentCodec.StateDecodeBuffer);
						decoded = StringValue.Concat(decoded, DecodeWithCharsetName(codec.GetDecodedData(), charset));
					}
					catch (Exception) 					{
					}
					// Skips "?=" and at most one following space. In "=?a?B?x?= =?a?B?y?=" the two
					// decoded words are therefore joined with nothing between them.
					position += 2;
					if (header.IndexOfTextFrom(" ", position) == position) 					{
						position++;
					}
				}
				decoded = StringValue.Concat(decoded, StringValue.FromText(header.SubstringFrom(position)));
				StringValue result = EmptyString;
				int escapeEnd = 0;
				for (;;) 				{
					// A run starts at ESC $ @ or ESC $ B and ends after ESC ( B or ESC ( J. Its
					// chars are turned back into bytes as ASCII and decoded as ISO-2022-JP.
					int escapeStart = decoded.IndexOfTextFrom("\u001B$@", escapeEnd);
					if (escapeStart == -1) 					{
						escapeStart = decoded.IndexOfTextFrom("\u001B$B", escapeEnd);
					}
					if (escapeStart == -1) 					{
						break;
					}
					result = StringValue.Concat(result, StringValue.FromText(decoded.SubstringRange(escapeEnd, escapeStart)));
					escapeEnd = decoded.IndexOfTextFrom("\u001B(B", escapeStart);
					if (escapeEnd == -1) 					{
						escapeEnd = decoded.IndexOfTextFrom("\u001B(J", escapeStart);
					}
					// Adds 3 so the return-to-ASCII escape is decoded with the run. With no such
					// escape the run goes on to the end of the text.
					escapeEnd = escapeEnd == -1 ? decoded.Length() : escapeEnd + 3;
					try 					{
						result = StringValue.Concat(result, DecodeWithCharsetName(ToAsciiBytes(StringValue.FromText(decoded.SubstringRange(escapeStart, escapeEnd))), Iso2022JpCharset));
					}
					catch (Exception) 					{
					}
				}
				// Copies any text after the last run. A run that reached the end leaves nothing to
				// copy.
				if (escapeEnd < decoded.Length()) 				{
					result = StringValue.Concat(result, StringValue.FromText(decoded.SubstringFrom(escapeEnd)));
				}
				return result;
			}
		}

		internal StringValue DecodeBytes(byte[] data) 		{
			// An empty read charset, as in ModeEncodedWords before ExtractCharset finds one, falls
			// back to Encoding.Default, which depends on the runtime.
			return (readCharset != null && readCharset.Length() > 0) ? DecodeWithCharsetName(data, readCharset) : ToDefaultString(data);
		}

		internal byte[] GetBytes2(StringValue text) 		{
			return (writeCharset != null && writeCharset.Length() > 0) ? EncodeWithCharsetName(StringValue.ToNativeString(text), StringValue.ToNativeString(writeCharset)) : ToDefaultBytes(text);
		}

		/// <summary>
		/// Takes the value after "charset=", stopping at the next ';' or the end, then trims it and
		/// removes surrounding quotes. For example, `text/plain; charset="ISO-2022-JP"; x=y` gives
		/// ISO-2022-JP. A null read charset, as in ModeDefault, leaves it unchanged.
		/// </summary>
		internal void ExtractCharset(StringValue contentType) 		{
			if (readCharset == null) 			{
				return;
			}
			int index = contentType.ToLowerCase().IndexOf("charset");
			if (index == -1) 			{
				return;
			}
			index = contentType.IndexOfTextFrom("=", index);
			if (index == -1) 			{
				return;
			}
			int valueStart = index + 1;
			index = contentType.IndexOfTextFrom(";", valueStart);
			readCharset = StringValue.FromText((index == -1) ? contentType.SubstringFrom(valueStart) : contentType.SubstringRange(valueStart, index));
			readCharset = readCharset.Trimmed();
			if (readCharset.StartsWithText("\"")) 			{
				readCharset = StringValue.FromText(readCharset.SubstringFrom(1));
			}
			if (readCharset.EndsWithText("\"")) 			{
				readCharset = StringValue.FromText(readCharset.SubstringRange(0, readCharset.Length() - 1));
			}
		}

		/// <summary>
		/// Doubles a dot at the start of the data and after every LF, as SMTP dot-stuffing
		/// requires, so "a\n.b" becomes "a\n..b".
		/// </summary>
		internal static ByteBuffer DotStuff(ByteBuffer data) 		{
			int position = 0;
			byte[] dot = ToAsciiBytes(StringValue.FromText("."));
			byte[] lineDot = ToAsciiBytes(StringValue.FromText("\n."));
			ByteBuffer result = new ByteBuffer();
			if (data.IndexOf(dot) == 0) 			{
				result.Append(dot).Append(dot);
				position = 1;
			}
			// Each match copies the bytes before the "\n", writes "\n." and an extra ".", then
			// resumes after the original dot.
			for (int next; (next = data.IndexOf(lineDot, position)) >= 0; position = next + 2) 			{
				result.Append(data.Slice(position, next)).Append(lineDot).Append(dot);
			}
			return result.Append(data.Slice(position, data.Length()));
		}

		/// <summary>
		/// Leading zero bytes are dropped from the high end, and the rest is written low byte
		/// first. For example, 0x00012345 gives {0x45, 0x23, 0x01}, 0 gives an empty array, and a
		/// negative value gives all 4 bytes.
		/// </summary>
		internal static byte[] ToMinimalBytes(int value) 		{
			int count = 4;
			uint mask;
			for (mask = 0xff000000; count > 0 && (((long)mask & value) == 0L); count--, mask >>= 8) 		
			{
			}
			byte[] result = new byte[count];
			for (int index = 0; index < count; ) 			{
				result[index] = (byte) (((int) value));
				index++;
				value >>= 8;
			}
			return result;
		}

		internal static StringValue DecodeSegment(byte[] data, int offset, int count, StringValue charset) 		{
			try 			{
				return StringValue.FromText(Encoding.GetEncoding(StringValue.ToNativeString(charset)).GetString(data, offset, count));
			}
			catch (Exception ex) 			{
				throw new CoreException(ex);
			}
		}

		/// <summary>
		/// A null or empty charset decodes as ASCII. A failure, such as an unknown charset name, is
		/// wrapped in CoreException.
		/// </summary>
		internal static StringValue DecodeWithCharsetName(byte[] data, StringValue charset) 		{
			try 			{
				Encoding encoding = ((charset == null || charset.Length() == 0)) ? Encoding.ASCII : Encoding.GetEncoding(StringValue.ToNativeString(charset));
				return StringValue.FromText(encoding.GetString(data, 0, data.Length));
			}
			catch (Exception ex) 			{
				throw new CoreException(ex);
			}
		}

		internal static StringValue ToDefaultString(byte[] data) 		{
			return new StringValue(Encoding.Default.GetString(data, 0, data.Length));
		}

		internal static StringValue ToDefaultStringRange(byte[] data, int offset, int count) 		{
			return new StringValue(Encoding.Default.GetString(data, offset, count));
		}

		internal static StringValue ToAsciiString(byte[] data) 		{
			return new StringValue(Encoding.ASCII.GetString(data, 0, data.Length));
		}

		internal static StringValue ToAsciiStringRange(byte[] data, int offset, int count) 		{
			return new StringValue(Encoding.ASCII.GetString(data, offset, count));
		}

		internal static StringValue ToUtf8String(byte[] data) 		{
			return new StringValue(Encoding.UTF8.GetString(data, 0, data.Length));
		}

		/// <summary>
		/// An unknown charset name makes GetEncoding throw, and that error is wrapped in
		/// CoreException.
		/// </summary>
		internal static byte[] EncodeWithCharsetName(string text, string charset) 		{
			try 			{
				return Encoding.GetEncoding(charset).GetBytes(text);
			}
			catch (Exception ex) 			{
				throw new CoreException(ex);
			}
		}

		internal static byte[] ToDefaultBytes(StringValue text) 		{
			return Encoding.Default.GetBytes(StringValue.ToNativeString(text));
		}

		/// <summary>
		/// Encoding.ASCII replaces every char above 0x7F with '?'.
		/// </summary>
		internal static byte[] ToAsciiBytes(StringValue text) 		{
			return Encoding.ASCII.GetBytes(StringValue.ToNativeString(text));
		}

		internal static byte[] ToUtf8Bytes(StringValue text) 		{
			return Encoding.UTF8.GetBytes(StringValue.ToNativeString(text));
		}
	}
}
