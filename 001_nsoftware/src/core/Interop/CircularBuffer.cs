/*
 * A fixed-size ring buffer built on ByteBuilder's Data and Capacity. Used is reused as the write
 * index, readIndex marks the oldest unread byte, and isEmpty tells an empty buffer from a full
 * one, since both have readIndex equal to Used. Appends wrap around the end of the array,
 * ReadableSize and FreeSpace measure the two arcs between the indices, and ReadUntilDelimiter
 * takes everything before the delimiter and skips past it. ToArray and ReadRange copy bytes
 * without moving readIndex.
 */
using System;

namespace nsoftware.core.Interop
{
	internal class CircularBuffer : ByteBuilder
	{
        [System.Runtime.CompilerServices.SpecialName]
        private int ReadableLength()
        {
           return this.ReadableSize();
        }

        private int readIndex = 0;
		/// <summary>
		/// An empty delimiter means none: FindDelimiter then reports no match, and
		/// ReadUntilDelimiter drains everything.
		/// </summary>
		private byte[] delimiter = new byte[0];
        private bool isEmpty = true;

        internal CircularBuffer()
		{
		}
        internal CircularBuffer(byte[] data)
		{
			this.Append(data);
		}

        public void SetDelimiter(byte[] value)
		{
			// Null and empty both clear the delimiter; any other value is copied, so later changes
			// to the caller's array have no effect.
			if (value == null || value.Length == 0)
			{
				delimiter = new byte[0];
			}
			else
			{
				delimiter = new byte[value.Length];
				System.Array.Copy(value, 0, delimiter, 0, value.Length);
			}
		}
        public byte[] GetDelimiter()
		{
            byte[] copy, result;
			if (delimiter.Length == 0)
			{
				result = new byte[0];
			}
			else
			{
                copy = new byte[delimiter.Length];
				System.Array.Copy(delimiter, 0, copy, 0, delimiter.Length);
				result = copy;
			}
            return result;
		}

        public void SetCapacity(int capacity)
		{
			// Reallocates to exactly capacity bytes and re-appends the unread bytes from index 0,
			// so capacity has to hold them. For example, a full 8-byte buffer resized to 8 ends
			// with readIndex and Used both 0 and isEmpty false, which means full.
			byte[] contents = this.ToArray();
			Data = new byte[capacity];
			Capacity = capacity;
			readIndex = (Used = 0);

			if (contents.Length > 0)
			{
				this.Append(contents, 0, contents.Length);
			}
		}

        internal int ReadableSize()
		{
            int size;
			if (isEmpty)
			{
				size = 0;
			}
			else if (!isEmpty && readIndex == Used)
			{
				// Equal indices with data present means the buffer is full.
				size = Capacity;
			}
			else if (readIndex < Used)
			{
				size = Used - readIndex;
			}
			else
			{
				// Wrapped data: Capacity 8, readIndex 6 and Used 2 give 8 - 6 + 2 = 4 bytes.
				size = Capacity - readIndex + Used;
			}
            return size;
		}

        public int MaxSize()
		{
			return Capacity;
		}

        /// <summary>
        /// Hides ByteBuilder's linear append, so only calls made through a CircularBuffer reference
        /// reach it. Nothing here compares length with FreeSpace(), so the caller has to keep
        /// length within it or unread bytes are overwritten.
        /// </summary>
        public new void Append(byte[] data, int offset, int length)
		{
			if (Used + length < Capacity)
			{
				System.Array.Copy(data, offset, Data, Used, length);
			}
			else
			{
				// Split copy: Capacity 8, Used 6 and length 4 put 2 bytes at 6..7 and 2 bytes at
				// 0..1, then Used becomes 10 % 8 = 2.
				System.Array.Copy(data, offset, Data, Used, Capacity - Used);
				System.Array.Copy(data, offset + (Capacity - Used), Data, 0, length - (Capacity - Used));
			}
			Used = (Used + length) % Capacity;
			isEmpty = false;
		}

        internal int FreeSpace()
		{
            int space;
			if (isEmpty)
			{
				space = Capacity;
			}
			else if (readIndex == Used)
			{
				// Full buffer; the empty case with the same indices was handled above.
				space = 0;
			}
			else if (readIndex < Used)
			{
				space = readIndex + (Capacity - Used);
			}
			else
			{
				space = readIndex - Used;
			}
            return space;
		}

        internal bool FindDelimiter(ref int start, ref int end)
		{
			int scanned, matched, available, position;
            bool found;
			if (delimiter.Length == 0)
			{
				found = false;
			}
			else
			{
				available = this.ReadableLength();
				position = readIndex;
				scanned = matched = 0;
				while (scanned < available && matched != delimiter.Length)
				{
					if (Data[position] == delimiter[matched])
					{
						matched++;
					}
					else
					{
						// On a mismatch the scan steps back to one past where the partial match
						// began, so overlapping starts are not missed. For example, delimiter XXY
						// is still found in XXXY.
						scanned -= matched;
						matched = 0;
					}
					position = (readIndex + (scanned = scanned + 1)) % Capacity;
				}

				if (matched != delimiter.Length)
				{
					found = false;
				}
				else
				{
					// Here position is one past the delimiter's last byte, and adding Capacity
					// keeps the result non-negative when the match wraps. For readable bytes abXY
					// from readIndex 0 with delimiter XY, the loop ends at position 4, giving
					// start 2 and end 4.
					start = (Capacity + position - matched) % Capacity;
					end = position;
					found = true;
				}
			}
            return found;
		}

        internal bool ReadUntilDelimiter(ref byte[] data)
		{
            int start, end;
            bool found, result;
			if (isEmpty)
			{
				result = false;
			}
			else
			{
				start = 0;
				end = 0;
				if (found = this.FindDelimiter(ref start, ref end))
				{
					// Returns the bytes before the delimiter and moves readIndex past it, so the
					// delimiter itself is dropped. A delimiter right at readIndex yields an empty
					// array.
					data = this.ReadRange(readIndex, start, false);
					readIndex = end;
				}
				else if (delimiter.Length == 0 || (readIndex == Used && !isEmpty))
				{
					data = this.ToArray();
					readIndex = (Used = 0);
				}

				isEmpty = readIndex == Used;
				result = found;
			}
            return result;
		}

        public override byte[] ToArray()
		{
			byte[] result;
			if (isEmpty)
			{
				result = new byte[0];
			}
			else
			{
				// Passing full=true makes equal indices read the whole Capacity instead of
				// nothing.
				result = this.ReadRange(readIndex, Used, readIndex == Used);
			}
            return result;
		}

        internal byte[] ReadRange(int start, int end, bool full)
		{
			int length;
			byte[] range, result;
			if (start == end && !full)
			{
				result = new byte[0];
			}
			else
			{
				length = start < end ? end - start : Capacity - start + end;
				range = new byte[length];
				if (start < end)
				{
					System.Array.Copy(Data, start, range, 0, length);
				}
				else
				{
					System.Array.Copy(Data, start, range, 0, Capacity - start);
					System.Array.Copy(Data, 0, range, Capacity - start, end);
				}
				result = range;
			}
            return result;
		}
	}
}
