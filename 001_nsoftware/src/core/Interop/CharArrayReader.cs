/*
 * Reads sequentially from a char array, handing the characters out as bytes by keeping each one's
 * low 8 bits and signalling end of data with -1. Read and ReadChar share the position cursor, so
 * they can be mixed, and each continues where the other stopped.
 */
using System;

namespace nsoftware.core.Interop
{
	internal class CharArrayReader
	{
		private char[] chars;
		private int position;
        public int CharCount()
		{
            // Total length of the array, not the number of chars left to read.
            return chars.Length;
		}
        private int ReadChars(char[] buffer, int offset, int length)
		{
            int count;

			// Returns -1 once the cursor is at or past the end.
			if (position >= chars.Length)
			{
				count = -1;
			}
			else
			{
				if (position + length > chars.Length)
				{
					// Clips the request to what remains: 10 chars, position 8 and length 5 copy 2.
					length = chars.Length - position;
				}
				System.Array.Copy(chars, position, buffer, offset, length);
				position += length;
                count = length;
			}
            return count;
		}
        public int Read(byte[] buffer, int offset, int length)
		{
			char[] read = new Char[length];
			length = this.ReadChars(read, 0, length);
            byte[] bytes;
            int count;
			if (length == - 1)
			{
				count = -1;
			}
			else
			{
				bytes = new byte[length];
				for (int index = 0; index < length; index++)
				{
					bytes[index] = (byte)read[index];
				}
				System.Array.Copy((Array)bytes, 0, (Array)buffer, offset, length);
				count = length;
			}
            return count;
		}
        public int ReadChar()
        {
            int value;
            if (position < chars.Length)
            {
                // The & 255 keeps the low byte, matching the cast that Read uses.
                value = chars[position++] & 255;
            }
            else
            {
                value = -1;
            }
            return value;
        }
    }

}
