/*
 * Keeps bytes in an array that grows to a quarter more than is needed, so a run of appends copies
 * the existing content only now and then. Every append, removal and search works against the
 * length count rather than the array size. ToArray and Slice hand out fresh copies, while GetData
 * exposes the backing array itself. SetBuffer adopts the caller's array as the backing store, so
 * later appends that fit write straight into that array. Text conversion goes through
 * MimeHeaderCodec, and DecodeString uses the charset stored by SetEncoding.
 */
namespace nsoftware.core {
    using System;
    using nsoftware.core.Interop;
    /// <summary>
    /// Growable byte array in which only the first length bytes are valid; the array may be longer.
    /// buffer starts as an empty 256-byte array.
    /// </summary>
    internal class ByteBuffer {
        private int length;
        /// <summary>
        /// Charset passed to DecodeSegment by DecodeString; it stays unset until SetEncoding is
        /// called, and Reset does not clear it.
        /// </summary>
        private StringValue encoding;
        internal ByteBuffer SetEncoding(StringValue charset) {
            this.encoding = charset;
            return this;
        }

        /// <summary>
        /// Any array whose size is not 256, larger after growth or smaller after SetBuffer, is
        /// replaced by a fresh 256-byte one. A 256-byte array is kept, and its old bytes are left
        /// to be overwritten.
        /// </summary>
        internal void Reset() {
            this.length = 0;
            if (this.buffer.Length != 256) {
                this.buffer = new byte[256];
            }
        }

        /// <summary>
        /// Adopts data itself without copying, and count says how many leading bytes are valid.
        /// Appends write in place while there is room, so a caller that keeps using data shares it
        /// with this buffer.
        /// </summary>
        internal ByteBuffer SetBuffer(byte[] data, int count) {
            this.buffer = data;
            this.length = count;
            return this;
        }

        internal ByteBuffer SetBuffer(byte[] data) {
            return this.SetBuffer(data, data.Length);
        }

        /// <summary>
        /// When the buffer is empty, data is adopted without a copy as in SetBuffer; otherwise its
        /// bytes are copied after the current content.
        /// </summary>
        internal ByteBuffer SetOrAppend(byte[] data) {
            return (this.length == 0) ? this.SetBuffer(data) : this.Append(data);
        }

        internal ByteBuffer Append(ByteBuffer other) {
            this.Append(other.ToArray());
            return this;
        }

        /// <summary>
        /// Null is ignored. A too-small array is replaced by one of required + required / 4 bytes
        /// and the old content is copied over. For example, 250 valid bytes plus 10 new need 260,
        /// so a 256-byte array becomes a 325-byte one.
        /// </summary>
        internal ByteBuffer Append(byte[] data) {
            int required;
            if (data != null) {
                required = this.length + data.Length;
                if (this.buffer.Length < required) {
                    SystemHelper.CopyArray(this.buffer, 0, this.buffer = new byte[required + required / 4], 0, this.length);
                }

                SystemHelper.CopyArray(data, 0, this.buffer, this.length, data.Length);
                this.length += data.Length;
            }

            return this;
        }

        /// <summary>
        /// Appends data[start] up to but not including data[end], using the same growth rule and
        /// null handling as the whole-array Append.
        /// </summary>
        internal ByteBuffer Append(byte[] data, int start, int end) {
            if (data != null) {
                int count = end - start;
                int required = this.length + count;
                if (this.buffer.Length < required) {
                    SystemHelper.CopyArray(this.buffer, 0, this.buffer = new byte[required + required / 4], 0, this.length);
                }

                SystemHelper.CopyArray(data, start, this.buffer, this.length, count);
                this.length += count;
            }

            return this;
        }

        internal ByteBuffer AppendInt(int value) {
            return this.Append(MimeHeaderCodec.ToMinimalBytes(value));
        }

        /// <summary>
        /// Grows only when full, to length + length / 4 + 1. The + 1 makes an adopted empty array
        /// grow to 1 byte instead of staying at 0, and a full 256-byte array becomes 321 bytes.
        /// </summary>
        internal ByteBuffer Append(byte value) {
            if (this.buffer.Length == this.length) {
                SystemHelper.CopyArray(this.buffer, 0, this.buffer = new byte[this.length + this.length / 4 + 1], 0, this.length);
            }

            this.buffer[this.length++] = value;
            return this;
        }

        /// <summary>
        /// Deletes the bytes from start up to, not including, end by moving the tail down over
        /// them. An empty, reversed or out-of-range span leaves the buffer unchanged, and the array
        /// never shrinks.
        /// </summary>
        internal ByteBuffer Remove(int start, int end) {
            if (0 <= start && start < end && end <= this.length) {
                SystemHelper.CopyArray(this.buffer, end, this.buffer, start, this.length - end);
                this.length -= end - start;
            }

            return this;
        }

        /// <summary>
        /// Keeps the first start bytes; a start at or past the length changes nothing.
        /// </summary>
        internal ByteBuffer Truncate(int start) {
            return this.Remove(start, this.length);
        }

        /// <summary>
        /// Forward search for a match lying wholly within data[from] to data[to - 1], returning its
        /// first index or -1. last is one past the final start that still fits: with to 10 and a
        /// 3-byte pattern, starts 0 to 7 are tried. An empty pattern returns -1.
        /// </summary>
        internal static int IndexOf(byte[] data, byte[] pattern, int from, int to) {
            int last = to - pattern.Length + 1;
            int found;
            if (pattern.Length == 0 || last < 0) {
                found = -1;
            }
            else {
                byte first = pattern[0];
                for (int position = from; position < last; position++) {
                    if (data[position] == first) {
                        int matched;
                        for (matched = 1; matched < pattern.Length; matched++) {
                            if (data[position + matched] != pattern[matched]) {
                                break;
                            }
                        }

                        if (matched == pattern.Length) {
                            return position;
                        }
                    }
                }

                found = -1;
            }

            return found;
        }

        internal static int IndexOf(byte[] data, byte[] pattern) {
            return ByteBuffer.IndexOf(data, pattern, 0, data.Length);
        }

        /// <summary>
        /// The search stops at the valid length, so stale bytes past it never match.
        /// </summary>
        internal int IndexOf(byte[] pattern, int from) {
            return ByteBuffer.IndexOf(this.buffer, pattern, from, this.length);
        }

        internal int IndexOf(byte[] pattern) {
            return ByteBuffer.IndexOf(this.buffer, pattern, 0, this.length);
        }

        /// <summary>
        /// Backward search in which from is the last index a match may end at and to is an
        /// exclusive lower bound, with -1 meaning down to index 0. With from 9 and a 3-byte
        /// pattern, the first start tried is 7. The result is -1 when the pattern cannot end by
        /// from.
        /// </summary>
        internal static int LastIndexOf(byte[] data, byte[] pattern, int from, int to) {
            from -= pattern.Length - 1;
            int found;
            if (from < 0) {
                found = -1;
            }
            else {
                byte first = pattern[0];
                for (int position = from; position > to; position--) {
                    if (data[position] == first) {
                        int matched;
                        for (matched = 1; matched < pattern.Length; matched++) {
                            if (data[position + matched] != pattern[matched]) {
                                break;
                            }
                        }

                        if (matched == pattern.Length) {
                            return position;
                        }
                    }
                }

                found = -1;
            }

            return found;
        }

        internal static int LastIndexOf(byte[] data, byte[] pattern) {
            return ByteBuffer.LastIndexOf(data, pattern, data.Length - 1, -1);
        }

        internal int LastIndexOf(byte[] pattern, int from) {
            return ByteBuffer.LastIndexOf(this.buffer, pattern, from, -1);
        }

        internal int LastIndexOf(byte[] pattern) {
            return ByteBuffer.LastIndexOf(this.buffer, pattern, this.length - 1, -1);
        }

        /// <summary>
        /// A new array of exactly the valid bytes, so later edits to this buffer do not show in it.
        /// </summary>
        internal byte[] ToArray() {
            byte[] copy = new byte[this.length];
            SystemHelper.CopyArray(this.buffer, 0, copy, 0, this.length);
            return copy;
        }

        internal byte[] Slice(int start, int end) {
            byte[] copy = new byte[end - start];
            SystemHelper.CopyArray(this.buffer, start, copy, 0, end - start);
            return copy;
        }

        internal byte[] Slice(int start) {
            return this.Slice(start, this.length);
        }

        internal int Length() {
            return this.length;
        }

        /// <summary>
        /// Returns the backing array, not a copy, so later edits to this buffer change what the
        /// caller holds.
        /// </summary>
        internal byte[] GetData() {
            return this.buffer;
        }

        public StringValue ToStringValue() {
            return MimeHeaderCodec.ToDefaultStringRange(this.buffer, 0, this.length);
        }

        public StringValue DecodeString() {
            return MimeHeaderCodec.DecodeSegment(this.buffer, 0, this.length, this.encoding);
        }

        private byte[] buffer = new byte[256];
    }
}
