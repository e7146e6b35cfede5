/*
 * Encodes and decodes BER tag-length-value elements. For writing, each Write method sets the
 * shared tag, works out the content length, emits the header through WriteHeader and then writes
 * the content to an in-memory output stream. WriteSequence, WriteSet and the constructed wrappers
 * then wrap everything written so far into one element. For reading, a cursor walks a byte array:
 * SeekElement skips sibling elements by index, ReadHeader parses tag and length, and each Read
 * method leaves its result in a field instead of returning it. AppendBytes, IsComplete,
 * TryReadContainer and DiscardRead let a caller feed bytes in pieces and take out whole elements.
 */
using nsoftware.core.Interop;

namespace nsoftware.core
{
	internal partial class BerBuffer
	{
		/// <summary>
		/// Universal tag numbers; they combine by OR with a class and form constant, so TagSequence
		/// | FormConstructed gives 0x30.
		/// </summary>
		internal const int TagBoolean = 1;
		internal const int TagInteger = 2;
		internal const int TagBitString = 3;
		internal const int TagOctetString = 4;
		internal const int TagNull = 5;
		internal const int TagOid = 6;
		internal const int TagEnumerated = 10;
		internal const int TagSequence = 16;
		internal const int TagSet = 17;
		/// <summary>
		/// Class occupies the top two bits of the identifier byte and the constructed flag is bit
		/// 5, so both OR cleanly onto a tag number below 31.
		/// </summary>
		internal const int ClassUniversal = 0;
		internal const int ClassApplication = 64;
		internal const int ClassContext = 128;
		internal const int ClassPrivate = 192;
		internal const int FormPrimitive = 0;
		internal const int FormConstructed = 32;
		internal const int FlagHighBit = 128;
		/// <summary>
		/// A tag number of 31 in the low five bits marks a multi-byte tag, which ReadHeader
		/// rejects.
		/// </summary>
		internal const int TagNumberMask = 31;
		/// <summary>
		/// A first length byte with this bit set holds a count of following length bytes rather
		/// than the length itself.
		/// </summary>
		internal const int LengthLongForm = 128;
		internal const int ByteMask = 255;
		/// <summary>
		/// Message codes passed to CoreException; IsComplete tells a short buffer apart from other
		/// faults by matching ErrorNoData.
		/// </summary>
		private const int ErrorLongFormTag = 305;
		private const int ErrorInvalidParameter = 445;
		private const int ErrorBadData = 446;
		private const int ErrorNoData = 447;
		/// <summary>
		/// Input bytes and their count; every method that replaces _data also sets _dataLength to
		/// the new array's length.
		/// </summary>
		private byte[] _data;
		private int _dataLength;
		/// <summary>
		/// Output stream for the write methods; only the parameterless constructor creates it, so
		/// writing needs a buffer built that way.
		/// </summary>
		private ContentStream _encoded;
		/// <summary>
		/// Read results are left in these fields rather than returned; each Read method overwrites
		/// only the field it fills.
		/// </summary>
		internal ulong unsignedValue;
		internal int intValue;
		internal long longValue;
		internal byte[] valueBytes;
		internal byte[] oidBytes;
		internal int[] oidComponents;
		internal StringValue oidString;
		/// <summary>
		/// Set by ReadTagged to a new buffer over the content of the element just read, so that
		/// element's children can be read by index.
		/// </summary>
		internal BerBuffer contentBuffer;
		internal StringValue ipAddress;
		/// <summary>
		/// Read cursor, plus the start offset and index of the last element found by SeekElement,
		/// cached so a forward seek resumes where the previous one stopped.
		/// </summary>
		private int _position;
		private int _elementStart;
		private int _elementIndex;
		/// <summary>
		/// Shared by both directions: write methods set tag and length before WriteHeader emits
		/// them, and ReadHeader leaves the last parsed values here.
		/// </summary>
		internal int tag;
		internal int length;

		internal BerBuffer()
		{
			_encoded = new ContentStream();
		}

		/// <summary>
		/// The array is stored by reference, so later changes to it by the caller are seen by
		/// reads.
		/// </summary>
		internal BerBuffer(byte[] data)
		{
			_data = data;
			_dataLength = data.Length;
		}

		internal BerBuffer(byte[] data, int tag) : this(data)
		{
			this.tag = tag;
		}

		/// <summary>
		/// Grows the input by reallocating and copying, so the cursor and cached element offsets
		/// stay valid for the bytes already present.
		/// </summary>
		internal void AppendBytes(byte[] buf)
		{
			byte[] tmp = _data;
			_dataLength += buf.Length;
			_data = new byte[_dataLength];
			SystemHelper.CopyArray(tmp, 0, _data, 0, tmp.Length);
			SystemHelper.CopyArray(buf, 0, _data, tmp.Length, buf.Length);
		}

		/// <summary>
		/// Checks whether a whole element starting at the cursor is buffered by parsing its header
		/// and testing that its last content byte lies inside the data. Cursor, tag and length are
		/// restored before returning. Running out of bytes inside the header counts as incomplete;
		/// other parse errors propagate.
		/// </summary>
		internal bool IsComplete()
		{
			int positionBefore = _position;
			int lengthBefore = length;
			int tagBefore = tag;
			bool retVal;
			try
			{
				ReadHeader();
				// Example: cursor at 2 after the header with length 5 needs bytes 2 through 6, so
				// the data must be at least 7 bytes long.
				retVal = _position + length - 1 < _data.Length;
			}
			catch (CoreException e)
			{
				if (e.GetMessageType() == ErrorNoData)
				{
					retVal = false;
				}
				else
				{
					throw e;
				}
			}
			_position = positionBefore;
			length = lengthBefore;
			tag = tagBefore;
			return retVal;
		}

		/// <summary>
		/// Drops the bytes before the cursor so a streaming caller can release elements it has
		/// consumed; the cursor becomes 0.
		/// </summary>
		internal void DiscardRead()
		{
			_dataLength -= _position;
			byte[] tmp = _data;
			_data = new byte[_dataLength];
			SystemHelper.CopyArray(tmp, _position, _data, 0, _dataLength);
			_position = 0;
		}

		/// <summary>
		/// Appends already encoded bytes unchanged, such as a child element encoded by another
		/// BerBuffer.
		/// </summary>
		internal void WriteRaw(byte[] data)
		{
			try
			{
				_encoded.Write(data);
			}
			catch (System.IO.IOException e)
			{
				throw new CoreException(e);
			}
		}

		internal void WriteTaggedBytes(byte[] value, int code)
		{
			tag = code;
			WriteRawBytes(value);
		}

		internal void WriteOctetString(byte[] value)
		{
			tag = TagOctetString;
			WriteRawBytes(value);
		}

		internal void WriteIntegerTagged(int value, int code)
		{
			tag = code;
			WriteIntegerContent(value);
		}

		internal void WriteInteger(int value)
		{
			tag = TagInteger;
			WriteIntegerContent(value);
		}

		internal void WriteIntTagged(int value, int code)
		{
			tag = code;
			WriteSignedContent(value);
		}

		internal void WriteInt(int value)
		{
			tag = TagInteger;
			WriteSignedContent(value);
		}

		internal void WriteLongTagged(long value, int code)
		{
			tag = code;
			WriteLongContent(value);
		}

		internal void WriteLong(long value)
		{
			tag = TagInteger;
			WriteLongContent(value);
		}

		internal void WriteBoolTagged(bool value, int code)
		{
			tag = code;
			// True is encoded as the single content byte 0xFF and false as 0x00.
			WriteRawBytes(new byte[] { (byte) (value ? ByteMask : 0) });
		}

		internal void WriteBool(bool value)
		{
			tag = TagBoolean;
			WriteRawBytes(new byte[] { (byte) (value ? ByteMask : 0) });
		}

		internal void WriteUnsignedTagged(int value, int code)
		{
			tag = code;
			WriteIntegerContent(value);
		}

		internal void WriteEnumerated(int value)
		{
			tag = TagEnumerated;
			WriteSignedContent(value);
		}

		internal void WriteBytesTagged(byte[] value, int code)
		{
			tag = code;
			WriteRawBytes(value);
		}

		internal void WriteOctets(byte[] value)
		{
			tag = TagOctetString;
			WriteRawBytes(value);
		}

		/// <summary>
		/// Both this and WriteIpAddress go through WriteOid, which resolves the text as a host and
		/// writes its address bytes.
		/// </summary>
		internal void WriteOidTagged(StringValue value, int code)
		{
			tag = code;
			WriteOid(value);
		}

		internal void WriteIpAddress(StringValue value)
		{
			tag = TagOctetString;
			WriteOid(value);
		}

		internal void WriteEmptyTagged(int code)
		{
			tag = code;
			WriteEmpty();
		}

		internal void WriteNull()
		{
			tag = TagNull;
			WriteEmpty();
		}

		/// <summary>
		/// Converts dotted text to components with ParseDottedOid, then encodes them as OBJECT
		/// IDENTIFIER content.
		/// </summary>
		internal void WriteOidValueTagged(StringValue value, int code)
		{
			tag = code;
			WriteOidComponents(ParseDottedOid(value));
		}

		internal void WriteObjectId(StringValue value)
		{
			tag = TagOid;
			WriteOidComponents(ParseDottedOid(value));
		}

		/// <summary>
		/// Wrapper methods take everything written so far as their content, so the children must be
		/// written first and the wrapper called last.
		/// </summary>
		internal void WriteConstructedTagged(int code)
		{
			tag = code;
			WrapWithTag();
		}

		internal void WriteSequence()
		{
			tag = TagSequence | FormConstructed;
			WrapWithTag();
		}

		/// <summary>
		/// Replaces the input with the content of the element at the cursor, dropping its header
		/// and any trailing bytes, so later indexed reads address its children; fails with
		/// ErrorNoData if that content is not all present.
		/// </summary>
		internal void TrimToContent()
		{
			ReadHeader();
			if (length > _dataLength - _position)
			{
				throw new CoreException(ErrorNoData);
			}
			byte[] temp = new byte[length];
			SystemHelper.CopyArray(_data, _position, temp, 0, length);
			_data = temp;
			_dataLength = length;
			_position = 0;
		}

		internal void WriteContainerTagged(int code)
		{
			tag = code;
			WrapWithTag();
		}

		internal void WriteSet()
		{
			tag = TagSet | FormConstructed;
			WrapWithTag();
		}

		/// <summary>
		/// Splits on any non-digit character, so each separator ends a component and the extra pass
		/// at i == textLength flushes the last one. Example: "1.3.6" yields [1, 3, 6]. Each
		/// component is parsed as long and cast to int, and the scratch array holds at most 255
		/// components.
		/// </summary>
		internal static int[] ParseDottedOid(StringValue text)
		{
			int[] components = new int[255];
			int count = 0;
			int start = 0;
			int end = 0;
			int textLength = text.Length();
			for (int i = 0; i <= textLength; i++)
			{
				if (i < textLength && char.IsDigit(text.CharAt(i)))
				{
					end++;
				}
				else
				{
					components[count] = (int) long.Parse(text.SubstringRange(start, end));
					count++;
					start = end = i + 1;
				}
			}
			int[] result = new int[count];
			SystemHelper.CopyArray(components, 0, result, 0, count);
			return result;
		}

		internal static StringValue FormatDottedOid(int[] components)
		{
			System.Text.StringBuilder builder = new System.Text.StringBuilder();
			int count = components.Length;
			for (int i = 0; i < count; i++)
			{
				// Masking with 0xFFFFFFFF prints each int as unsigned, so -1 appears as
				// 4294967295.
				builder.Append(0xFFFFFFFFL & components[i]);
				if (i < count - 1)
				{
					builder.Append('.');
				}
			}
			return StringValue.FromText(builder.ToString());
		}

		/// <summary>
		/// Wraps the whole output written so far in one element and replaces the output stream with
		/// the result. It writes the tag, then the content length in one byte below 128 or as 0x82
		/// followed by two bytes otherwise, then the old contents. Example: 200 content bytes give
		/// the header tag, 0x82, 0x00, 0xC8.
		/// </summary>
		internal void WrapWithTag()
		{
			ContentStream temp = new ContentStream();
			byte[] sequence = _encoded.GetContents();
			uint sequenceLength = (uint) sequence.Length;
			temp.WriteByte(tag);
			if (sequenceLength < LengthLongForm)
			{
				temp.WriteByte((long) sequenceLength);
			}
			else
			{
				temp.WriteByte(LengthLongForm + 2);
				temp.WriteByte((long) (sequenceLength >> 8));
				temp.WriteByte((long) sequenceLength);
			}
			try
			{
				temp.Write(sequence);
			}
			catch (System.IO.IOException e)
			{
				throw new CoreException(e);
			}
			_encoded = temp;
		}

		/// <summary>
		/// Writes a two's complement integer in the fewest bytes. While the top nine bits are all
		/// zeros or all ones, the leading byte is redundant and is dropped by shifting left.
		/// Example: 128 stops at the two bytes 0x00 0x80, while -1 becomes the single byte 0xFF.
		/// </summary>
		internal void WriteIntegerContent(int value)
		{
			long mask = 0xFF800000L;
			length = 4;
			while (((value & mask) == 0 || (value & mask) == mask) && length > 1)
			{
				length--;
				value <<= 8;
			}
			WriteHeader();
			while (length > 0)
			{
				_encoded.WriteByte((byte) ((uint) value >> 24));
				value <<= 8;
				length--;
			}
		}

		/// <summary>
		/// Treats the int as unsigned: when the top bit is set a 0x00 byte is prepended so the
		/// value reads back as positive, and only leading zero bytes are trimmed. Example: 200
		/// gives 0x00 0xC8 and -1 gives 0x00 0xFF 0xFF 0xFF 0xFF.
		/// </summary>
		internal void WriteSignedContent(int value)
		{
			bool leadingZero = false;
			length = 4;
			if ((((uint) value >> 24) & FlagHighBit) != 0)
			{
				leadingZero = true;
				length++;
			}
			while ((value & 0xFF800000L) == 0 && length > 1)
			{
				length--;
				value <<= 8;
			}
			WriteHeader();
			if (leadingZero)
			{
				_encoded.WriteByte(0);
				length--;
			}
			while (length > 0)
			{
				_encoded.WriteByte((byte) ((uint) value >> 24));
				value <<= 8;
				length--;
			}
		}

		/// <summary>
		/// Always writes all eight bytes of the long, most significant first, feeding the low half
		/// into the high half as it shifts. A 0x00 byte is prepended when the top bit is set,
		/// making nine. Example: 1 is written as seven 0x00 bytes followed by 0x01.
		/// </summary>
		internal void WriteLongContent(long value)
		{
			bool leadingZero = false;
			length = 8;
			uint low = (uint) value;
			uint high = (uint) ((ulong) value >> 32);
			uint mask = 0xFF000000u;
			if ((((high & mask) >> 24) & 0x80u) > 0u)
			{
				leadingZero = true;
				length++;
			}
			WriteHeader();
			if (leadingZero)
			{
				_encoded.WriteByte(0);
				length--;
			}
			while (length > 0)
			{
				_encoded.WriteByte((byte) ((high & mask) >> 24));
				high = (high << 8) | ((low & mask) >> 24);
				low <<= 8;
				length--;
			}
		}

		/// <summary>
		/// Null content is rejected with ErrorInvalidParameter; an empty array gives a zero-length
		/// element.
		/// </summary>
		internal void WriteRawBytes(byte[] value)
		{
			if (value == null)
			{
				throw new CoreException(ErrorInvalidParameter);
			}
			length = value.Length;
			WriteHeader();
			try
			{
				_encoded.Write(value);
			}
			catch (System.IO.IOException e)
			{
				throw new CoreException(e);
			}
		}

		/// <summary>
		/// Uses the same first-byte limit that ReadOid enforces when reading.
		/// </summary>
		internal void WriteOidBytes(byte[] value)
		{
			if (value == null || value.Length == 0 || value[0] > 7)
			{
				throw new CoreException(ErrorInvalidParameter);
			}
			WriteRawBytes(value);
		}

		/// <summary>
		/// Resolves the text through AddressResolver and writes the resulting address bytes; a
		/// ConversionException on that path becomes ErrorInvalidParameter.
		/// </summary>
		internal void WriteOid(StringValue value)
		{
			try
			{
				WriteRawBytes(AddressResolver.GetAddressBytes(AddressResolver.ResolveHost(value)));
			}
			catch (ConversionException)
			{
				throw new CoreException(ErrorInvalidParameter);
			}
		}

		internal void WriteEmpty()
		{
			length = 0;
			WriteHeader();
		}

		private void WriteOidComponents(int[] components)
		{
			int count = components.Length;
			int i = 0;
			ContentStream content = new ContentStream();
			if (count < 2)
			{
				content.WriteByte(0);
				i++;
			}
			else
			{
				content.WriteByte(40 * components[0] + components[1]);
				i += 2;
			}
			while (i < count)
			{
				uint component = (uint) components[i++];
				if (component < 0x7Fu)
				{
					content.WriteByte((long) component);
				}
				else
				{
					uint mask = 0x7Fu;
					int shift = 0;
					uint test = 0x7Fu;
					int bits = 0;
					// Finds the highest non-empty 7-bit group; mask ends as that group's bits and
					// shift as its bit offset.
					while (test != 0)
					{
						if ((component & test) != 0)
						{
							mask = test;
							shift = bits;
						}
						test <<= 7;
						bits += 7;
					}
					while (mask != 0x7Fu)
					{
						// The top group of a uint has only four bits (mask 0xF0000000), so
						// shifting it right leaves 0x1E00000; this widens it back to the full
						// group at bits 21-27.
						if (mask == 0x1E00000u)
						{
							mask = 0xFE00000u;
						}
						content.WriteByte((long) (((component & mask) >> shift) | 0x80u));
						mask >>= 7;
						shift -= 7;
					}
					content.WriteByte((long) (component & mask));
				}
			}
			byte[] cont = content.GetContents();
			length = cont.Length;
			WriteHeader();
			try
			{
				_encoded.Write(cont);
			}
			catch (System.IO.IOException e)
			{
				throw new CoreException(e);
			}
		}

		/// <summary>
		/// Returns a buffer over the next complete element's content, carrying its tag, and
		/// advances past that element; returns null with the cursor untouched when more bytes are
		/// needed.
		/// </summary>
		internal BerBuffer TryReadContainer()
		{
			BerBuffer retVal = null;
			if (IsComplete())
			{
				ReadValue();
				retVal = new BerBuffer(valueBytes, tag);
			}
			return retVal;
		}

		internal void ReadTagged(int index)
		{
			ReadValueBytes(index);
			contentBuffer = new BerBuffer(valueBytes, tag);
		}

		/// <summary>
		/// Reads a signed integer of up to four bytes. A negative first byte seeds the accumulator
		/// with all ones, so shifting in the bytes sign-extends. Example: content 0xFF 0x38 gives
		/// -200.
		/// </summary>
		internal void ReadInt32(int index)
		{
			SeekElement(index);
			ReadHeader();
			if (length > 4)
			{
				throw new CoreException(ErrorBadData);
			}
			if (PeekByte() < 0)
			{
				intValue = -1;
			}
			else
			{
				intValue = 0;
			}
			for (int i = 0; i < length; i++)
			{
				intValue = (intValue << 8) | ReadByte();
			}
		}

		/// <summary>
		/// Accepts up to four significant bytes plus an optional leading 0x00, so 0x00 0xFF 0xFF
		/// 0xFF 0xFF reads as 4294967295.
		/// </summary>
		internal void ReadUInt32(int index)
		{
			SeekElement(index);
			ReadHeader();
			int first = PeekByte();
			if (length > 5 || (length == 5 && first != 0))
			{
				throw new CoreException(ErrorBadData);
			}
			if (first < 0)
			{
				unsignedValue = 0xFFFFFFFFul;
			}
			else
			{
				unsignedValue = 0ul;
			}
			for (int i = 0; i < length; i++)
			{
				unsignedValue = (unsignedValue << 8) | (uint) ReadByte();
			}
		}

		/// <summary>
		/// Uses the same scheme for 64 bits: up to eight bytes, or nine when the first is 0x00,
		/// with sign extension when the first byte is negative.
		/// </summary>
		internal void ReadInt64(int index)
		{
			SeekElement(index);
			ReadHeader();
			int first = PeekByte();
			if (length > 9 || (length == 9 && first != 0))
			{
				throw new CoreException(ErrorBadData);
			}
			if (first < 0)
			{
				longValue = -1L;
			}
			else
			{
				longValue = 0L;
			}
			for (int i = 0; i < length; i++)
			{
				longValue = (longValue << 8) | (ReadByte() & 0xFFL);
			}
		}

		/// <summary>
		/// Reads by sibling index, so index 0 is the first element in the data.
		/// </summary>
		internal void ReadValueBytes(int index)
		{
			SeekElement(index);
			ReadValue();
		}

		/// <summary>
		/// Copies the content of the element at the cursor into valueBytes and moves the cursor
		/// past it; content reaching beyond the data fails with ErrorNoData.
		/// </summary>
		internal void ReadValue()
		{
			ReadHeader();
			if (length > _dataLength - _position)
			{
				throw new CoreException(ErrorNoData);
			}
			valueBytes = new byte[length];
			SystemHelper.CopyArray(_data, _position, valueBytes, 0, length);
			_position += length;
		}

		internal void ReadIpAddress(int index)
		{
			ReadValueBytes(index);
			if (valueBytes.Length != 4)
			{
				throw new CoreException(ErrorBadData);
			}
			// Requires exactly four content bytes and formats them as dotted decimal.
			ipAddress = StringValue.FromText((valueBytes[0] & 0xFF) + "." + (valueBytes[1] & 0xFF) + "." + (valueBytes[2] & 0xFF) + "." + (valueBytes[3] & 0xFF));
		}

		internal void ReadOid()
		{
			ReadValue();
			if (length == 0 || valueBytes[0] > 7)
			{
				throw new CoreException(ErrorBadData);
			}
			oidBytes = new byte[length];
			SystemHelper.CopyArray(valueBytes, 0, oidBytes, 0, length);
		}

		/// <summary>
		/// Decodes base-128 subidentifiers and raises ErrorBadData before a shift would push bits
		/// out of 32. Filling starts at index 1, and the first decoded value is then split by 40
		/// into two components. Example: 0x2B 0x06 0x01 decodes to 43, 6, 1, and 43 splits into 1
		/// and 3, giving 1.3.6.1.
		/// </summary>
		internal void ReadOidArray(int index)
		{
			int component;
			int count = 1;
			int[] components = new int[255];
			SeekElement(index);
			ReadHeader();
			if (length == 0)
			{
				throw new CoreException(ErrorBadData);
			}
			int remaining = length;
			while (remaining > 0)
			{
				component = 0;
				int holder;
				do
				{
					holder = ReadByte();
					if ((component & 0xFE000000L) != 0)
					{
						throw new CoreException(ErrorBadData);
					}
					component = (component << 7) + (holder & ~0x80);
					remaining--;
				}
				while ((holder & 0x80) != 0);
				if (count >= components.Length)
				{
					throw new CoreException(ErrorBadData);
				}
				components[count++] = component;
			}
			oidComponents = new int[count];
			SystemHelper.CopyArray(components, 0, oidComponents, 0, count);
			component = oidComponents[1];
			oidComponents[0] = component / 40;
			oidComponents[1] = component % 40;
		}

		internal void ReadOidString(int index)
		{
			ReadOidArray(index);
			oidString = FormatDottedOid(oidComponents);
		}

		/// <summary>
		/// Succeeds only for a zero-length element.
		/// </summary>
		internal void ReadNullValue()
		{
			ReadHeader();
			if (length != 0)
			{
				throw new CoreException(ErrorBadData);
			}
		}

		internal void WriteHeader()
		{
			_encoded.WriteByte(tag);
			WriteLength();
		}

		/// <summary>
		/// Only single-byte tags are supported; a tag number of 31 raises ErrorLongFormTag.
		/// </summary>
		internal void ReadHeader()
		{
			tag = ReadByte();
			if ((tag & TagNumberMask) == TagNumberMask)
			{
				throw new CoreException(ErrorLongFormTag);
			}
			ReadLength();
		}

		/// <summary>
		/// Uses short form below 128, 0x81 plus one byte below 255, and otherwise 0x82 plus two
		/// bytes. Example: 200 encodes as 0x81 0xC8 and 300 as 0x82 0x01 0x2C.
		/// </summary>
		internal void WriteLength()
		{
			if (length < LengthLongForm)
			{
				_encoded.WriteByte(length);
			}
			else if (length < ByteMask)
			{
				_encoded.WriteByte(LengthLongForm + 1);
				_encoded.WriteByte(length);
			}
			else
			{
				_encoded.WriteByte(LengthLongForm + 2);
				_encoded.WriteByte((long) ((uint) length >> 8));
				_encoded.WriteByte(length);
			}
		}

		/// <summary>
		/// Accepts the short form or a long form of one to four length bytes; a bare 0x80, a count
		/// above 4, or a result that turns negative raises ErrorBadData.
		/// </summary>
		internal void ReadLength()
		{
			int first = ReadByte();
			if ((first & LengthLongForm) > 0)
			{
				first &= ~LengthLongForm;
				if (first == 0)
				{
					throw new CoreException(ErrorBadData);
				}
				if (first > 4)
				{
					throw new CoreException(ErrorBadData);
				}
				length = 0;
				for (int i = 0; i < first; i++)
				{
					length = (length << 8) | ReadByte();
				}
				if (length < 0)
				{
					throw new CoreException(ErrorBadData);
				}
			}
			else
			{
				length = first;
			}
		}

		/// <summary>
		/// Returns the byte at the cursor as a signed value without consuming it, which the integer
		/// readers use to detect a negative first byte.
		/// </summary>
		internal int PeekByte()
		{
			int retVal;
			if (_position < _dataLength)
			{
				retVal = (sbyte) _data[_position];
			}
			else
			{
				throw new CoreException(ErrorNoData);
			}
			return retVal;
		}

		/// <summary>
		/// Consumes one byte as 0-255; the ErrorNoData raised at the end is what IsComplete treats
		/// as incomplete input.
		/// </summary>
		internal int ReadByte()
		{
			int retVal;
			if (_position < _dataLength)
			{
				retVal = _data[_position++] & 0xFF;
			}
			else
			{
				throw new CoreException(ErrorNoData);
			}
			return retVal;
		}

		/// <summary>
		/// Moves the cursor to the start of the sibling element with the given index by skipping
		/// headers and contents. Forward seeks resume from the cached element, while backward seeks
		/// rescan from offset 0. Example: after SeekElement(2), SeekElement(3) skips one element,
		/// but SeekElement(1) restarts at 0 and skips one.
		/// </summary>
		internal void SeekElement(int index)
		{
			if (index < _elementIndex)
			{
				_elementIndex = _elementStart = 0;
			}
			_position = _elementStart;
			while (_elementIndex < index)
			{
				ReadHeader();
				_position += length;
				_elementIndex++;
			}
			_elementStart = _position;
		}

		internal byte[] GetEncoded()
		{
			return _encoded.GetContents();
		}
	}
}
