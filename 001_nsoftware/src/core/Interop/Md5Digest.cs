using System;

namespace nsoftware.core.Interop
{
	internal class Md5Digest
	{
		/// <summary>
		/// Left-rotation amounts for the four steps of round one; the S2x, S3x and S4x values serve
		/// rounds two to four, and each round cycles through its own four.
		/// </summary>
		private const int S11 = 7;
		private const int S12 = 12;
		private const int S13 = 17;
		private const int S14 = 22;
		private const int S21 = 5;
		private const int S22 = 9;
		private const int S23 = 14;
		private const int S24 = 20;
		private const int S31 = 4;
		private const int S32 = 11;
		private const int S33 = 16;
		private const int S34 = 23;
		private const int S41 = 6;
		private const int S42 = 10;
		private const int S43 = 15;
		private const int S44 = 21;

		/// <summary>
		/// The four chaining words A to D, carried across blocks and output as the digest.
		/// </summary>
		private uint[] state;
		/// <summary>
		/// Message length in bits as a 64-bit number split across two words, with the low word in
		/// count[0].
		/// </summary>
		private uint[] count;
		/// <summary>
		/// Holds the bytes of an unfinished 64-byte block between Update calls.
		/// </summary>
		private byte[] buffer;

		private uint RotateLeft(uint value, int bits)
		{
			// Masking keeps the shift count in 0..31. With bits 0, C# also masks the right shift
			// by 32 down to 0, so value | value returns value unchanged.
			bits &= 31;
			return ((value << bits) | (value >> (32 - bits)));
		}
		private uint F(uint x, uint y, uint z)
		{
			// Takes each bit from y where x is set and from z elsewhere.
			return ((x & y) | (~x & z));
		}
		private uint G(uint x, uint y, uint z)
		{
			// Takes each bit from x where z is set and from y elsewhere.
			return ((x & z) | (y & ~z));
		}
		private uint H(uint x, uint y, uint z)
		{
			return (x ^ y ^ z);
		}
		private uint I(uint x, uint y, uint z)
		{
			return (y ^ (x | ~z));
		}
		private uint FF(uint target, uint x, uint y, uint z, uint word, int shift, uint constant)
		{
			// Adds the round function, a message word and a constant to the target, rotates, then
			// adds x. All additions wrap modulo 2^32 in C#'s default unchecked context.
			target += F(x, y, z) + word + constant;
			target = RotateLeft(target, shift);
			target += x;
			return target;
		}
		private uint GG(uint target, uint x, uint y, uint z, uint word, int shift, uint constant)
		{
			target += G(x, y, z) + word + constant;
			target = RotateLeft(target, shift);
			target += x;
			return target;
		}
		private uint HH(uint target, uint x, uint y, uint z, uint word, int shift, uint constant)
		{
			target += H(x, y, z) + word + constant;
			target = RotateLeft(target, shift);
			target += x;
			return target;
		}
		private uint II(uint target, uint x, uint y, uint z, uint word, int shift, uint constant)
		{
			target += I(x, y, z) + word + constant;
			target = RotateLeft(target, shift);
			target += x;
			return target;
		}
		public byte[] ComputeHash(byte[] input)
		{
			// Resetting first lets a reused instance start fresh; the result is 16 bytes, four per
			// state word.
			Reset();
			Update(input);
			return Finish();
		}
		public void Reset()
		{
			count[0] = count[1] = 0;
			// Standard MD5 starting values for A to D, which every block then transforms.
			state[0] = 0x67452301u;
			state[1] = 0xefcdab89u;
			state[2] = 0x98badcfeu;
			state[3] = 0x10325476u;
		}
		public uint[] GetState()
		{
			// Returns the live array, so the caller sees later changes.
			return state;
		}
		private void Update(byte[] input)
		{
			int length = input.Length;
			int offset;
			// Counts the bytes already buffered as bit count / 8 mod 64. After 100 bytes, count[0]
			// is 800, so index = 100 & 63 = 36.
			int index = (int) ((count[0] >> 3) & 0x3f);
			int partLength;
			byte[] block;
			// Adds length * 8 to the 64-bit counter. A wrap of the low word carries into count[1],
			// and length >> 29 supplies the bits of length * 8 that do not fit in 32.
			uint bitCount = (uint)(length << 3);
			count[0] += bitCount;
			if (count[0] < bitCount)
			{
				count[1]++;
			}
			count[1] += (uint) (length >> 29);
			partLength = 64 - index;
			// Here partLength bytes complete the buffered block: with index 36, 28 more bytes fill
			// it. That block is transformed before the rest of the input is taken in whole 64-byte
			// blocks.
			if (length >= partLength)
			{
				System.Array.Copy((Array) input, 0, (Array) buffer, index, partLength);
				Transform(buffer);
				block = new byte[64];
				offset = partLength;
				// The condition offset + 63 < length holds only while a full 64-byte block
				// remains.
				for (; offset + 63 < length; offset += 64)
				{
					System.Array.Copy((Array) input, offset, (Array) block, 0, block.Length);
					Transform(block);
				}
				index = 0;
			}
			else
			{
				offset = 0;
			}
			// The remainder, under 64 bytes, goes into buffer after the bytes already there.
			System.Array.Copy((Array) input, offset, (Array) buffer, index, length - offset);
		}
		private byte[] Finish()
		{
			uint index, padLength;
			// The length is captured before padding, because the Update calls below advance count.
			byte[] bits = ToBytes(count);
			index = ((count[0] >> 3) & 0x3f);
			// Pads to 56 mod 64 so the 8 length bytes finish a block. Index 36 pads 20 bytes;
			// index 60 pads 60 and spills into a second block.
			padLength = index < 56 ? 56 - index : 120 - index;
			byte[] padding = new byte[padLength];
			// The first pad byte is a single 1 bit, followed by zeros.
			padding[0] = 128;
			int position;
			for (position = 1; position < padLength; position++)
			{
				padding[position] = 0;
			}
			Update(padding);
			// Eight length bytes, low word first, complete the final block.
			Update(bits);
			return ToBytes(state);
		}
		private void Transform(byte[] block)
		{
			uint stateA = state[0], stateB = state[1], stateC = state[2], stateD = state[3];
			uint[] words = ToWords(block);
			// Round one uses F with words 0 to 15 in order. Roles rotate each step, so A, D, C and
			// B take turns as the target, and the word just updated becomes x for the next step.
			stateA = FF(stateA, stateB, stateC, stateD, words[0], S11,   0xd76aa478);
			stateD = FF(stateD, stateA, stateB, stateC, words[1], S12,  0xe8c7b756);
			stateC = FF(stateC, stateD, stateA, stateB, words[2], S13,  0x242070db);
			stateB = FF(stateB, stateC, stateD, stateA, words[3], S14,  0xc1bdceee);
			stateA = FF(stateA, stateB, stateC, stateD, words[4], S11,   0xf57c0faf);
			stateD = FF(stateD, stateA, stateB, stateC, words[5], S12,  0x4787c62a);
			stateC = FF(stateC, stateD, stateA, stateB, words[6], S13,  0xa8304613);
			stateB = FF(stateB, stateC, stateD, stateA, words[7], S14,  0xfd469501);
			stateA = FF(stateA, stateB, stateC, stateD, words[8], S11,   0x698098d8);
			stateD = FF(stateD, stateA, stateB, stateC, words[9], S12,  0x8b44f7af);
			stateC = FF(stateC, stateD, stateA, stateB, words[10], S13, 0xffff5bb1);
			stateB = FF(stateB, stateC, stateD, stateA, words[11], S14, 0x895cd7be);
			stateA = FF(stateA, stateB, stateC, stateD, words[12], S11,  0x6b901122);
			stateD = FF(stateD, stateA, stateB, stateC, words[13], S12, 0xfd987193);
			stateC = FF(stateC, stateD, stateA, stateB, words[14], S13, 0xa679438e);
			stateB = FF(stateB, stateC, stateD, stateA, words[15], S14, 0x49b40821);
			// Round two takes words starting at 1 and stepping by 5 mod 16.
			stateA = GG(stateA, stateB, stateC, stateD, words[1], S21,   0xf61e2562);
			stateD = GG(stateD, stateA, stateB, stateC, words[6], S22,   0xc040b340);
			stateC = GG(stateC, stateD, stateA, stateB, words[11], S23,  0x265e5a51);
			stateB = GG(stateB, stateC, stateD, stateA, words[0], S24,   0xe9b6c7aa);
			stateA = GG(stateA, stateB, stateC, stateD, words[5], S21,   0xd62f105d);
			stateD = GG(stateD, stateA, stateB, stateC, words[10], S22,  0x2441453);
			stateC = GG(stateC, stateD, stateA, stateB, words[15], S23,  0xd8a1e681);
			stateB = GG(stateB, stateC, stateD, stateA, words[4], S24,   0xe7d3fbc8);
			stateA = GG(stateA, stateB, stateC, stateD, words[9], S21,   0x21e1cde6);
			stateD = GG(stateD, stateA, stateB, stateC, words[14], S22,  0xc33707d6);
			stateC = GG(stateC, stateD, stateA, stateB, words[3], S23,   0xf4d50d87);
			stateB = GG(stateB, stateC, stateD, stateA, words[8], S24,   0x455a14ed);
			stateA = GG(stateA, stateB, stateC, stateD, words[13], S21,  0xa9e3e905);
			stateD = GG(stateD, stateA, stateB, stateC, words[2], S22,   0xfcefa3f8);
			stateC = GG(stateC, stateD, stateA, stateB, words[7], S23,   0x676f02d9);
			stateB = GG(stateB, stateC, stateD, stateA, words[12], S24,  0x8d2a4c8a);
			// Round three takes words starting at 5 and stepping by 3 mod 16.
			stateA = HH(stateA, stateB, stateC, stateD, words[5], S31,   0xfffa3942);
			stateD = HH(stateD, stateA, stateB, stateC, words[8], S32,   0x8771f681);
			stateC = HH(stateC, stateD, stateA, stateB, words[11], S33,  0x6d9d6122);
			stateB = HH(stateB, stateC, stateD, stateA, words[14], S34,  0xfde5380c);
			stateA = HH(stateA, stateB, stateC, stateD, words[1], S31,   0xa4beea44);
			stateD = HH(stateD, stateA, stateB, stateC, words[4], S32,   0x4bdecfa9);
			stateC = HH(stateC, stateD, stateA, stateB, words[7], S33,   0xf6bb4b60);
			stateB = HH(stateB, stateC, stateD, stateA, words[10], S34,  0xbebfbc70);
			stateA = HH(stateA, stateB, stateC, stateD, words[13], S31,  0x289b7ec6);
			stateD = HH(stateD, stateA, stateB, stateC, words[0], S32,   0xeaa127fa);
			stateC = HH(stateC, stateD, stateA, stateB, words[3], S33,   0xd4ef3085);
			stateB = HH(stateB, stateC, stateD, stateA, words[6], S34,   0x4881d05);
			stateA = HH(stateA, stateB, stateC, stateD, words[9], S31,   0xd9d4d039);
			stateD = HH(stateD, stateA, stateB, stateC, words[12], S32,  0xe6db99e5);
			stateC = HH(stateC, stateD, stateA, stateB, words[15], S33,  0x1fa27cf8);
			stateB = HH(stateB, stateC, stateD, stateA, words[2], S34,   0xc4ac5665);
			// Round four takes words starting at 0 and stepping by 7 mod 16.
			stateA = II(stateA, stateB, stateC, stateD, words[0], S41,   0xf4292244);
			stateD = II(stateD, stateA, stateB, stateC, words[7], S42,  0x432aff97);
			stateC = II(stateC, stateD, stateA, stateB, words[14], S43, 0xab9423a7);
			stateB = II(stateB, stateC, stateD, stateA, words[5], S44,  0xfc93a039);
			stateA = II(stateA, stateB, stateC, stateD, words[12], S41,  0x655b59c3);
			stateD = II(stateD, stateA, stateB, stateC, words[3], S42,  0x8f0ccc92);
			stateC = II(stateC, stateD, stateA, stateB, words[10], S43, 0xffeff47d);
			stateB = II(stateB, stateC, stateD, stateA, words[1], S44,   0x85845dd1);
			stateA = II(stateA, stateB, stateC, stateD, words[8], S41,   0x6fa87e4f);
			stateD = II(stateD, stateA, stateB, stateC, words[15], S42, 0xfe2ce6e0);
			stateC = II(stateC, stateD, stateA, stateB, words[6], S43,  0xa3014314);
			stateB = II(stateB, stateC, stateD, stateA, words[13], S44, 0x4e0811a1);
			stateA = II(stateA, stateB, stateC, stateD, words[4], S41,   0xf7537e82);
			stateD = II(stateD, stateA, stateB, stateC, words[11], S42, 0xbd3af235);
			stateC = II(stateC, stateD, stateA, stateB, words[2], S43,  0x2ad7d2bb);
			stateB = II(stateB, stateC, stateD, stateA, words[9], S44,   0xeb86d391);
			// Adding the round output to the previous state chains this block onto the ones before
			// it.
			state[0] += stateA;
			state[1] += stateB;
			state[2] += stateC;
			state[3] += stateD;
		}
		public byte[] ToBytes(uint[] words)
		{
			uint wordIndex, byteIndex;
			int length = words.Length * 4;
			byte[] output = new byte[length];
			wordIndex = 0;
			byteIndex = 0;
			while (byteIndex < length)
			{
				// Little-endian output, so 0x67452301 becomes 01 23 45 67.
				output[byteIndex++] = (byte) (words[wordIndex] & 0xff);
				output[byteIndex++] = (byte) ((words[wordIndex] >> 8) & 0xff);
				output[byteIndex++] = (byte) ((words[wordIndex] >> 16) & 0xff);
				output[byteIndex++] = (byte) ((words[wordIndex] >> 24) & 0xff);
				wordIndex++;
			}
			return output;
		}
		public uint[] ToWords(byte[] data)
		{
			// Bytes beyond a multiple of 4 are ignored; Transform passes 64 bytes, giving 16
			// words.
			int length = data.Length/4;
			uint[] words = new uint[length];
			uint wordIndex = 0;
			uint byteIndex = 0;
			for (; wordIndex < length; wordIndex++)
			{
				// Assembles little-endian: the shifts bind tighter than |, and the byteIndex
				// increments run left to right.
				words[wordIndex] = (uint) (data[byteIndex++] | data[byteIndex++] << 8 | data[byteIndex++] << 16) | (uint) data[byteIndex++] << 24;
			}
			return words;
		}
	}
}
