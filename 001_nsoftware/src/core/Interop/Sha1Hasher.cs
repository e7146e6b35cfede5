namespace nsoftware.core.Interop {
using System;
using System.Security.Cryptography;
	internal partial class Sha1Hasher
	{
		private const int HashSize = 20;
		private uint[] state = new uint[5];
		private int bufferOffset;
		private byte[] buffer = new byte[64];
		private uint lengthHigh;
		private uint lengthLow;
		private bool computed;
		private bool corrupted;

		/// <summary>
		/// The count is masked to 0..31. At 0, C# reduces the 32-bit right shift to 0, so the value
		/// comes back unchanged.
		/// </summary>
		private uint RotateLeft(int A_0, uint A_1)
		{
			A_0 &= 31;
			uint num = A_1 << A_0 | A_1 >> 32 - A_0;
			return num;
		}

		/// <summary>Runs the SHA-1 compression over the 64 buffered bytes and empties the buffer.</summary>
		private void ProcessBlock()
		{
			uint[] w = new uint[80];
			for (int i = 0; i < 16; i++)
			{
				w[i] = (uint)this.buffer[i * 4] << 24 | (uint)this.buffer[i * 4 + 1] << 16 | (uint)this.buffer[i * 4 + 2] << 8 | this.buffer[i * 4 + 3];
			}
			for (int i = 16; i < 80; i++)
			{
				w[i] = this.RotateLeft(1, w[i - 3] ^ w[i - 8] ^ w[i - 14] ^ w[i - 16]);
			}
			uint a = this.state[0], b = this.state[1], c = this.state[2], d = this.state[3], e = this.state[4];
			for (int i = 0; i < 80; i++)
			{
				uint f, k;
				if (i < 20) { f = (b & c) | (~b & d); k = 0x5A827999u; }
				else if (i < 40) { f = b ^ c ^ d; k = 0x6ED9EBA1u; }
				else if (i < 60) { f = (b & c) | (b & d) | (c & d); k = 0x8F1BBCDCu; }
				else { f = b ^ c ^ d; k = 0xCA62C1D6u; }
				uint t = this.RotateLeft(5, a) + f + e + k + w[i];
				e = d; d = c; c = this.RotateLeft(30, b); b = a; a = t;
			}
			this.state[0] += a; this.state[1] += b; this.state[2] += c; this.state[3] += d; this.state[4] += e;
			this.bufferOffset = 0;
		}

		public byte[] ComputeHash(byte[] A_0)
		{
			// Resetting first makes each call independent of earlier input.
			this.Reset();
			this.Update(A_0);
			byte[] array = this.GetDigest();
			return array;
		}

		public void Reset()
		{
			this.lengthLow = 0u;
			this.lengthHigh = 0u;
			this.bufferOffset = 0;
			// These are the standard SHA-1 initial hash values.
			this.state[0] = 1732584193u;
			this.state[1] = 4023233417u;
			this.state[2] = 2562383102u;
			this.state[3] = 271733878u;
			this.state[4] = 3285377520u;
			this.computed = false;
			this.corrupted = false;
		}

		private byte[] GetDigest()
		{
			byte[] array = new byte[20];
			// Padding runs only once. Later calls reread the finished state.
			if (!this.computed)
			{
				this.PadMessage();
				for (int i = 0; i < 64; i++)
				{
					this.buffer[i] = 0;
				}
				this.lengthLow = 0u;
				this.lengthHigh = 0u;
				this.computed = true;
			}
			for (int i = 0; i < 20; i++)
			{
				// Big-endian output: byte 5 is bits 16..23 of state[1].
				array[i] = (byte)(this.state[i >> 2] >> 8 * (3 - (i & 3)));
			}
			byte[] result = array;
			return result;
		}

		private void Update(byte[] A_0)
		{
			if (A_0 == null)
			{
				throw new Exception("Null input.");
			}
			int num = A_0.Length;
			int num2 = 0;
			while (num > 0 && !this.corrupted)
			{
				num--;
				this.buffer[this.bufferOffset++] = A_0[num2++];
				// The message length is kept in bits as a 64-bit counter. Going past 2^64 bits
				// sets corrupted, which stops further input.
				this.lengthLow += 8u;
				if (this.lengthLow == 0u)
				{
					this.lengthHigh += 1u;
					if (this.lengthHigh == 0u)
					{
						this.corrupted = true;
					}
				}
				if (this.bufferOffset == 64)
				{
					this.ProcessBlock();
				}
			}
		}

		private void PadMessage()
		{
			// Above 55 bytes there is no room for 0x80 plus the 8-byte length, so an extra block
			// is needed.
			if (this.bufferOffset > 55)
			{
				this.buffer[this.bufferOffset++] = 128;
				while (this.bufferOffset < 64)
				{
					this.buffer[this.bufferOffset++] = 0;
				}
				this.ProcessBlock();
				while (this.bufferOffset < 56)
				{
					this.buffer[this.bufferOffset++] = 0;
				}
			}
			else
			{
				this.buffer[this.bufferOffset++] = 128;
				while (this.bufferOffset < 56)
				{
					this.buffer[this.bufferOffset++] = 0;
				}
			}
			// Bit length, stored big-endian. For "abc" only buffer[63] is nonzero, holding 0x18.
			this.buffer[56] = (byte)(this.lengthHigh >> 24 & 255u);
			this.buffer[57] = (byte)(this.lengthHigh >> 16 & 255u);
			this.buffer[58] = (byte)(this.lengthHigh >> 8 & 255u);
			this.buffer[59] = (byte)(this.lengthHigh & 255u);
			this.buffer[60] = (byte)(this.lengthLow >> 24 & 255u);
			this.buffer[61] = (byte)(this.lengthLow >> 16 & 255u);
			this.buffer[62] = (byte)(this.lengthLow >> 8 & 255u);
			this.buffer[63] = (byte)(this.lengthLow & 255u);
			this.ProcessBlock();
		}
	}
}
