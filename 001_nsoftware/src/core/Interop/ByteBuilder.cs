/*
 * A growable byte buffer. Used counts the valid bytes at the front of Data, and Capacity tracks
 * Data's length so the Append overloads know when to copy into a larger array. Text, chars and
 * other builders all end up in the byte-array Append: strings become bytes through StringValue and
 * MimeHeaderCodec's default conversion, and chars are cut to their low byte. ToArray copies out
 * exactly the Used bytes, and ToByteString turns that copy back into a StringValue by the same
 * codec. Length(int) can shrink or grow the valid region without appending.
 */
using System;

namespace nsoftware.core.Interop
{
	internal partial class ByteBuilder
	{
		protected const int DefaultCapacity = 2048;
        /// <summary>
        /// Number of valid bytes at the front of Data, and also the index where the next Append
        /// writes.
        /// </summary>
        protected int Used;

        [System.Runtime.CompilerServices.SpecialName]
        public int Length()
		{
			return Used;
		}

		protected byte[] Data;

        [System.Runtime.CompilerServices.SpecialName]
        public void Length(int length)
		{
			// When the new length is past Data's length, the new array is exactly that long and
			// only the Used bytes are copied over. Bytes between the old Used and the new length
			// are whatever the array holds, which is zero in a fresh array. A smaller length just
			// hides the trailing bytes without clearing them.
			if (length > Data.Length)
			{
				byte[] grown = new byte[length];
				System.Array.Copy(Data, 0, grown, 0, Used);
				Data = grown;
				// Keeps Capacity equal to Data.Length, which the Append overloads rely on when
				// they decide whether to grow.
				Capacity = length;
			}
			Used = length;
		}

		/// <summary>
		/// Mirrors Data.Length; the growth checks compare Used against this value rather than
		/// against the array.
		/// </summary>
		protected int Capacity;
        internal ByteBuilder()
        {
            Capacity = DefaultCapacity;
            Data = new byte[Capacity];
        }
        internal ByteBuilder(byte[] data)
            : this()
        {
            // Append is virtual, so an override in a subclass runs here before that subclass's own
            // constructor body.
            this.Append(data);
        }
        internal ByteBuilder(string text)
            : this(MimeHeaderCodec.ToDefaultBytes(StringValue.FromText(text)))
        {
        }
        internal void Resize(int length)
        {
            this.Length(length);
        }
        public virtual ByteBuilder Append(byte value)
        {
            byte[] previous;
            if (Used == Capacity)
            {
                // Grows by half, so Capacity 2048 becomes 3072, and the Used bytes are copied into
                // the new array before the write.
                Capacity += Capacity / 2;
                previous = Data;
                Data = new byte[Capacity];
                System.Array.Copy((Array)previous, 0, (Array)Data, 0, Used);
            }
            Data[Used++] = value;
            return this;
        }
        public virtual ByteBuilder Append(object value)
        {
            return this.Append(value.ToString());
        }
        public virtual ByteBuilder Append(ByteBuilder other)
        {
            // The other builder's bytes go to a StringValue, then to a native string, then back to
            // bytes by the default codec. The appended bytes are the result of that round trip,
            // not a direct array copy.
            return this.Append(StringValue.ToNativeString(other.ToByteString()));
        }
        public virtual ByteBuilder Append(byte[] data)
        {
            return this.Append(data, 0, data.Length);
        }
        public virtual ByteBuilder Append(byte[] data, int offset, int length)
        {
            byte[] previous;
            if (Used + length > Capacity)
            {
                // Adds the incoming length on top of half the capacity, so one reallocation fits
                // the data. For example, Used 2000, Capacity 2048 and length 100 give 2048 + 1024
                // + 100 = 3172.
                Capacity += Capacity / 2 + length;
                previous = Data;
                Data = new byte[Capacity];
                System.Array.Copy((Array)previous, 0, (Array)Data, 0, Used);
            }
            System.Array.Copy((Array)data, offset, (Array)Data, Used, length);
            Used += length;
            return this;
        }
        public virtual ByteBuilder Append(string text)
        {
            return this.Append(MimeHeaderCodec.ToDefaultBytes(StringValue.FromText(text)));
        }
        public virtual ByteBuilder Append(char value)
        {
            return this.Append((byte)value);
        }
        public virtual ByteBuilder Append(char[] chars, int offset, int length)
        {
            byte[] bytes = new byte[length];
            int index;
            for (index = 0; index < length; index++)
            {
                // Same truncation to the low byte; offset applies to chars only, and the copy into
                // the buffer starts at index 0.
                bytes[index] = (byte)chars[index + offset];
            }
            return this.Append(bytes, 0, length);
        }
        public char CharAt(int index)
        {
            // Reads Data directly; index is bounded only by the array's length, not by Used.
            return (char)Data[index];
        }
        public void SetCharAt(int index, char value)
        {
            Data[index] = (byte)value;
        }
		public virtual byte[] ToArray()
		{
			byte[] result = new byte[Used];
			System.Array.Copy(Data, 0, result, 0, Used);
            return result;
		}
        public StringValue ToByteString()
		{
			// ToArray is virtual, so a subclass's ToArray decides which bytes are converted here.
			return MimeHeaderCodec.ToDefaultStringRange(this.ToArray(), 0, Used);
		}
	}
}
