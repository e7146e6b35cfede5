/*
 * Builds, formats and checks license keys. A checksum is the SHA-1 of three byte parts, turned
 * into 12 symbols from a 32-symbol alphabet. ValidateRegistration takes a 129-byte hex license and
 * decodes it in place. It then passes the 40-byte data field, the bytes from 40 and the 12-symbol
 * key at 50 to CheckLicenseKey, which recomputes and compares the checksum. A type letter at byte
 * 5 then picks further checks, such as a host fingerprint or a date window. Most methods change
 * the caller's arrays in place and return integer codes, with 0 meaning success.
 */
using System;
using System.Text;
using nsoftware.core.Interop;

namespace nsoftware.core {
	internal partial class LicenseCodec {
		public const int ZeroCode         = 0;
		public const int OneCode          = 1;
		public const int TwoCode          = 2;
		public const int ThreeCode        = 3;
		public const int FourCode         = 4;
		public const int FiveCode         = 5;
		public const int SixCode          = 6;
		public const int SevenCode        = 7;
		public const int EightCode        = 8;
		public const int NineCode         = 9;
		public const int TwelveIndex      = 12;
		public const int TenIndex         = 10;
		public const int ElevenIndex      = 11;
		public const int SeventeenIndex   = 17;
		public const int EighteenIndex    = 18;
		public const int NineteenIndex    = 19;
		public const int TwentyIndex      = 20;
		public const int TwentyFiveIndex  = 25;

        internal static byte[] Base32Alphabet=new byte[32]{(byte)'0',(byte)'1',(byte)'2',(byte)'3',(byte)'4',(byte)'5',(byte)'6',(byte)'7',(byte)'8',(byte)'9',(byte)'A',(byte)'B',(byte)'C',(byte)'D',(byte)'E',(byte)'F',(byte)'G',(byte)'H',(byte)'J',(byte)'K',(byte)'M',(byte)'N',(byte)'P',(byte)'R',(byte)'S',(byte)'T',(byte)'U',(byte)'V',(byte)'W',(byte)'X',(byte)'Y',(byte)'Z'};

		/// <summary>
		/// Runs 32 rounds over a two-word block using four key words, updating both halves each
		/// round with shifts, adds and XOR against a running sum; all arithmetic wraps modulo 2^32.
		/// </summary>
		internal static void EncipherBlock(uint[] block,uint[] key)
		{
			uint a2=block[0], b2=block[1], sum=0, delta=unchecked((uint)0x9E3779B9);
			uint n=32;
			while(n-->0)
			{
				sum+=delta;
				a2+=unchecked(((b2<<4)+key[0])^(b2+sum)^((b2>>5)+key[1]));
				b2+=unchecked(((a2<<4)+key[2])^(a2+sum)^((a2>>5)+key[3]));
			}
			block[0]=a2; block[1]=b2;
		}

		/// <summary>
		/// Starts sum at delta &lt;&lt; 5, the value EncipherBlock ends with after 32 rounds, and
		/// runs the rounds backwards, second half first. With the same key this undoes
		/// EncipherBlock.
		/// </summary>
		internal static void DecipherBlock(uint[] block,uint[] key)
		{
			uint a2=block[0], b2=block[1], sum=0, delta=unchecked((uint)0x9E3779B9);
			uint n=32;
			sum=unchecked(delta<<5);
			while(n-->0)
			{
				b2-=unchecked(((a2<<4)+key[2])^(a2+sum)^((a2>>5)+key[3]));
				a2-=unchecked(((b2<<4)+key[0])^(b2+sum)^((b2>>5)+key[1]));
				sum-=delta;
			}
			block[0]=a2; block[1]=b2;
		}

		
		/// <summary>
		/// Reads four bytes as a little-endian unsigned value, so bytes 01 02 03 04 give
		/// 0x04030201.
		/// </summary>
		internal static uint ReadUInt32(byte[] data, int offset)
		{
			uint v;
			v = (uint)((int)(data[offset + 3]) & 0xFF);
			v = unchecked(v*256 + (uint)((data[offset + 2]) & 0xFF));
			v = unchecked(v*256 + (uint)((data[offset + 1]) & 0xFF));
			v = unchecked(v*256 + (uint)((data[offset + 0]) & 0xFF));
			uint result = v;
			return result;
		}

		/// <summary>
		/// Writes the lowest byte first, the inverse of ReadUInt32.
		/// </summary>
		internal static void WriteUInt32(uint value, byte[] data, int offset)
		{
			data[offset++] = (byte)(value);
			data[offset++] = (byte)((value >> 8) & 0xFF);
			data[offset++] = (byte)((value >> 16) & 0xFF);
			data[offset++] = (byte)((value >> 24) & 0xFF);
		}
		
		/// <summary>
		/// Reads 8 bytes at offset as two little-endian words and the first 16 key bytes as four
		/// words, passes them to DecipherBlock and writes the two words back at the same offset.
		/// </summary>
		internal static void EncipherBytes(byte[] data, int offset, byte[] key)
		{
			uint[] block = new uint[2];
			uint[] words = new uint[4];
			int i;
			for (i = 0; i < 2; i++)
			{
				block[i] = ReadUInt32(data, offset + (i*4));
			}
			for (i = 0; i < 4; i++)
			{
				words[i] = ReadUInt32(key, (i*4));
			}
			DecipherBlock(block, words);
			for (i = 0; i < 2; i++)
			{
				WriteUInt32(block[i], data, offset + (i*4));
			}
		}

		internal static void DecipherBytes(byte[] data, int offset, byte[] key)
		{
			uint[] block = new uint[2];
			uint[] words = new uint[4];
			for (int i = 0; i < 2; i++)
			{
				block[i] = ReadUInt32(data, offset + (i*4));
			}
			for (int i = 0; i < 4; i++)
			{
				words[i] = ReadUInt32(key, offset +  (i*4));
			}
			EncipherBlock(block, words);
			for (int i = 0; i < 2; i++)
			{
				WriteUInt32(block[i], data, (i*4));
			}
		}
		
		/// <summary>
		/// Reduces the value modulo 32 first, so every byte maps to a symbol; for example 33 gives
		/// '1'.
		/// </summary>
		internal static byte ToBase32Char(byte value)
		{
			byte result;
			result = value;
			result = Base32Alphabet[result % 32];
			return result;
		}
		/// <summary>
		/// Returns a symbol index from 0 to 31 after folding lowercase to uppercase, or -1 for any
		/// other byte. For example, 'k' becomes 'K' at index 19.
		/// </summary>
		internal static sbyte FromBase32Char(byte value)
		{
			sbyte index;
			if (value >= 'a' && value <= 'z')
			{
				value -= 32;
			}
			if (value == 'I')
			{
				value = (byte)'1';
			}
			if (value == 'L')
			{
				value = (byte)'1';
			}
			if (value == 'O')
			{
				value = (byte)'0';
			}
			for (index = 0; index < 32; index++)
			{
				if (value == Base32Alphabet[index])
				{ 
					return index;
				}
			}
			return -1;
		}
		internal static byte ToUpperAscii(byte value)
		{
			byte result;
			if (value >= 'a' && value <= 'z')
			{
				value -= 32;
			}
			result = value;
			return result;
		}
		/// <summary>
		/// Scans a zero-terminated run from start and keeps only bytes that decode, rewritten in
		/// uppercase and packed toward start. Rejected bytes and the freed tail are set to zero,
		/// and the kept count is returned. For example, "a-b" becomes "AB" with 2. The scan needs a
		/// zero byte after start.
		/// </summary>
		internal static int StripInvalidBase32(byte[] data, int start)
		{
			int read, write;
			read = write = start;
			for (; data[read] != 0; read++)
			{
				sbyte digit = FromBase32Char(data[read]);
				if (-1 != digit)
				{
					data[write++] = ToBase32Char((byte)digit);
				}
				else
				{
					data[read] = (byte)0;
					continue;
				}
			}
			for (int i = write; i < read; i++)
			{
				data[i] = 0;
			}
			return (write -= start);
		}
		/// <summary>
		/// Pads data with zeros up to a multiple of 5 and writes a zero just after the padding, so
		/// data needs that many bytes plus one. Each 5 bytes become 8 symbols; length 8 pads to 10
		/// and yields 16 symbols plus a terminator.
		/// </summary>
		internal static byte[] EncodeBase32(byte[] data, int length)
		{
			while(length%5 != 0)
				data[length++]=0;
			data[length]=0;
			int j  = length / 5 * 8;
			byte[] encoded = new byte[j + 1];
			int i;
			for (i = 0; i < length; i++)
			{
				encoded[i]=data[i];
			}
			ToQuintets(encoded, length * 8);
			for (i = 0; i < j; i++)
			{
				encoded[i] = ToBase32Char(encoded[i]);
			}
			encoded[j]=(byte)0;
			byte[] result = encoded;
			return result;
		}
		/// <summary>
		/// Strips invalid symbols, pads with '0' to a multiple of 8, replaces each symbol with its
		/// 5-bit value and packs the values into bytes in place. It returns the byte count; for
		/// example, 12 symbols pad to 16 and give 10 bytes.
		/// </summary>
		internal static int DecodeBase32(byte[] data)
		{
			int j;
			int i = StripInvalidBase32(data, 0);
			while (i % 8 != 0)
			{
				data[i++] = (byte)'0';
			}
			for (j = 0; j < i; j++)
			{
				data[j] = (byte)FromBase32Char(data[j]);
			}
			int length = i / 8 * 5;
			FromQuintets(data, i * 5);
			int result = length;
			return result;
		}


		/// <summary>
		/// Adds (first - '0') + (second - '0') to each of the first 16 bytes, wrapping at 256.
		/// </summary>
		protected internal static void MixKeyDigits(byte[] data, byte first, byte second)
		{
			for (int i = 0; i < 16; i++)
			{
				data[i] = (byte)(data[i] + (first - '0') + (second - '0'));
			}
		}

		/// <summary>
		/// Hashes the three parts and base32-encodes the first 8 digest bytes into 16 symbols.
		/// Writing a zero at 12 keeps only 12 symbols, which is the checksum that every key
		/// comparison uses.
		/// </summary>
		internal static byte[] ComputeLicenseBytes(byte[] first, byte[] second, byte[] key)
		{
			byte[] digest;
			digest = ComputeDigest(first, second, key);
			digest = EncodeBase32(digest, 8);
			digest[12] = (byte)0;

			byte[] result;
			result = digest;
			return result;
		}

		/// <summary>
		/// Shifts bytes right starting from the end, so nothing is overwritten before it is copied.
		/// Hyphens go in at 4 and 9, giving the 14-byte form XXXX-XXXX-XXXX.
		/// </summary>
		internal static StringValue FormatLicenseKey(byte[] first, byte[] second, byte[] key)
		{
			byte[] lic;
			lic = ComputeLicenseBytes(first, second, key);

			lic[13] = lic[11];
			lic[12] = lic[10];
			lic[11] = lic[9];
			lic[10] = lic[8];
			lic[9] = (byte)'-';
			lic[8] = lic[7];
			lic[7] = lic[6];
			lic[6] = lic[5];
			lic[5] = lic[4];
			lic[4] = (byte)'-';

			StringValue result;
			result = new StringValue(lic, 0, 14);
			return result;
		}

        /// <summary>
        /// Copies prefix up to its first zero into a 31-byte buffer, canonicalises it and compares
        /// 12 symbols with the recomputed checksum. A key that ends early returns 1 before any
        /// mismatch is looked at, and the first differing symbol returns 2. A 13th symbol returns
        /// 3, and a full match returns 0.
        /// </summary>
        public static int CheckLicenseKey(byte[] first, byte[] second, byte[] prefix, byte[] key)
        {
            byte[] lic = new byte[31];

            int i = 0;
            for (; i < prefix.Length && prefix[i] != 0; i++)
            {
                lic[i] = prefix[i];
            }
            lic[i] = 0;

            StripInvalidBase32(lic, 0);

            byte[] checksum = ComputeLicenseBytes(first, second, key);

            int isZero = 1;

            for (i = 0; i < 12; ++i)
            {
                if (lic[i] != 0)
                {
                    isZero = 0;
                }
                if (lic[i] == 0)
                {			 
                    return 1;
                }
                if (lic[i] != checksum[i])
                {			 
                    return 2;
                }
            }

            if (lic[12] != 0)
            {		 
                return 3;
            }
            if (isZero == 1)
            {
                return 4;
            }
            return 0;
        }
        /// <summary>
        /// Derives an 8-symbol host fingerprint. The host name goes after an 'A' in a zero-filled
        /// 100-byte buffer, and the whole buffer, trailing zeros included, is hashed with an
        /// embedded key. If the host name cannot be read, "00000000" is returned instead.
        /// </summary>
        public static StringValue GetHostLicense()
        {
            byte[] magicval = new byte[100];
            byte[] localBytes = null;
            StringValue localHashInByteStr = null;
            try
            {
                StringValue localHostName = StringValue.FromText(System.Net.Dns.GetHostName());
                localBytes = localHostName.GetBytes();
            }
            catch (System.Exception)
            {
                return StringValue.FromText("00000000");
            }

            SystemHelper.CopyArray(localBytes, 0, magicval, 1, localBytes.Length);
            magicval[0] = (byte)'A';
            byte[] key = Encoding.ASCII.GetBytes("KEY-PLACEHOLDER2");
            byte[] hashtxt = ComputeLicenseBytes(magicval, new byte[0], key);
            localHashInByteStr = new StringValue(hashtxt, 0, 8);

            return localHashInByteStr;
        }

		/// <summary>
		/// Splits the first bitCount bits into 5-bit values, one a byte, in place (most
		/// significant bit first). data needs room for bitCount / 5 bytes.
		/// </summary>
		internal static void ToQuintets(byte[] data, int bitCount)
		{
			int count = bitCount / 5;
			byte[] values = new byte[count];
			for (int i = 0; i < count; i++)
			{
				int value = 0;
				for (int bit = i * 5; bit < i * 5 + 5; bit++)
				{
					// Bit index b is taken from byte b / 8, counting from the top, so value 0 is
					// the top five bits of byte 0; for example, 0xF8 gives 31.
					value = (value << 1) | ((data[bit / 8] >> (7 - bit % 8)) & 1);
				}
				values[i] = (byte)value;
			}
			System.Array.Copy(values, data, count);
		}

		/// <summary>
		/// The inverse of ToQuintets: packs the 5-bit values that make up bitCount bits back
		/// into bytes, in place.
		/// </summary>
		internal static void FromQuintets(byte[] data, int bitCount)
		{
			byte[] bytes = new byte[(bitCount + 7) / 8];
			for (int bit = 0; bit < bitCount; bit++)
			{
				// Value bit / 5 supplies its low five bits from the top down, so the values 31 and
				// 0 pack into 0xF8 0x00.
				if (((data[bit / 5] >> (4 - bit % 5)) & 1) != 0)
				{
					bytes[bit / 8] |= (byte)(0x80 >> (bit % 8));
				}
			}
			System.Array.Copy(bytes, data, System.Math.Min(bytes.Length, data.Length));
		}

		/// <summary>The SHA-1 digest of the three parts in turn.</summary>
		internal static byte[] ComputeDigest(byte[] first, byte[] second, byte[] key)
		{
			// The parts are joined in the order first, second, key before hashing, so swapping any
			// two arguments changes the checksum.
			byte[] all = new byte[first.Length + second.Length + key.Length];
			System.Array.Copy(first, 0, all, 0, first.Length);
			System.Array.Copy(second, 0, all, first.Length, second.Length);
			System.Array.Copy(key, 0, all, first.Length + second.Length, key.Length);
			return new Sha1Hasher().ComputeHash(all);
		}

		/// <summary>
		/// The inverse of ToHexString: decodes length hex digits in place into length / 2 bytes.
		/// </summary>
		public static byte[] FromHexString(byte[] data, int length)
		{
			// Output byte i is built from digits 2i and 2i+1, which are never before i, so
			// decoding front to back never overwrites an unread digit. For example, "0A" becomes
			// 10.
			for (int i = 0; i < length / 2; i++)
			{
				data[i] = (byte)(System.Convert.ToInt32(((char)data[2 * i]).ToString() + (char)data[2 * i + 1], 16));
			}
			return data;
		}

		/// <summary>
		/// Runs back to front because byte i expands into positions 2i and 2i+1, which only hold
		/// bytes already expanded. data needs 2 * length bytes; for example, 0x3C becomes "3C".
		/// </summary>
		public static byte[] ToHexString(byte[] data, int length)
		{
			int i;
			int j;
			byte[] digits = { (byte)'0', (byte)'1', (byte)'2', (byte)'3', (byte)'4', (byte)'5', (byte)'6', (byte)'7',
					(byte)'8', (byte)'9', (byte)'A', (byte)'B', (byte)'C', (byte)'D', (byte)'E', (byte)'F' };
			for (i = length - 1; i >= 0; i--)
			{
				j = data[i];
				data[2*i + 1] = digits[j & 0xf];
				j >>= 4;
				data[2*i + 0] = digits[(int)j];
			} 		
			return data;
		}

		/// <summary>
		/// Same as BuildKeyBlock, with this host's fingerprint as the third part.
		/// </summary>
		public static byte[] BuildKeyBlockForHost(byte[] seta, byte[] setb, byte[] setc)
		{
            byte[] ap = GetHostLicense().GetBytes();
            byte[] result = BuildKeyBlock(seta, setb, ap, setc);
            return result;
		}

		/// <summary>
		/// Builds a license image in seta: canonicalised setb at 0-39, 8 bytes of setc at 40, and
		/// the 12-symbol checksum of setb, setc and setd at 50. The first 64 bytes are then
		/// hex-encoded into 128 characters followed by a zero, so seta needs at least 129 bytes. If
		/// setb is empty after stripping, seta comes back with only its first byte zeroed.
		/// </summary>
		public static byte[] BuildKeyBlock(byte[] seta, byte[] setb, byte[] setc, byte[] setd)
		{
            byte[] result;

            if (seta != null)
            {
                seta[0] = (byte)0;
            }

            StripInvalidBase32(setb, 0);
            if (setb[0] == 0) 
            {
                result = seta;
                return result;
            }

            byte[] checksum = ComputeLicenseBytes(setb, setc, setd);
            int i = 0;
            for (i = 0; i < 40; i++)
            {
                seta[i] = setb[i];
            }
            for (i = 40; i < 48; i++)
            {
                seta[i] = setc[i - 40];
            }
            for (i = 50; i < 62; i++)
            {
                seta[i] = checksum[i - 50];
            }
            seta = ToHexString(seta, 64);
            seta[128] = (byte)0;

            result = seta;
            return result;

		}

		/// <summary>
		/// Requires exactly 129 bytes and returns 17 otherwise, or for null. It decodes the 128 hex
		/// digits in place in the caller's array and returns 18 if the first decoded byte is zero.
		/// It then checks the key at 50 against bytes 0-39 and the nine bytes from 40, returning
		/// any nonzero code from CheckLicenseKey.
		/// </summary>
		public static int ValidateRegistration(byte[] license, byte[] setb, int version)
		{
            if (license == null)
            {
                return 17;
            }

            if ((license.Length - 1) != 128)
            {
                return 17;
            }
            license = FromHexString(license, 128);
            license[64] = 0;

            if (license[0] == 0)
            {
                return 18;
            }

            byte[] data = new byte[40];
            byte[] f_ws = new byte[9];
            byte[] f_ls = new byte[16];

            int i = 0;
            for (i = 0; i < 40; i++)
            {
                data[i] = license[i];
            }
            for (i = 40; i < 49; i++)
            {
                f_ws[i - 40] = license[i];
            }
            for (i = 50; i < 62; i++)
            {
                f_ls[i - 50] = license[i];
            }

            int retcode = CheckLicenseKey(data, f_ws, f_ls, setb);

            if (retcode != 0)
            {
                return retcode;
            }

            // The type letter at byte 5, case-folded, decides the rest. A, J, V and B pass. X
            // requires bytes 40-47 to match this host's fingerprint and then runs the date check.
            // Z runs the date check and, if that passes, still returns 25. Y, W and unlisted
            // letters return 10.
            switch (ToUpperAscii(license[5]))
            {
                case (byte)'A':
                    break;

                case (byte)'J':
                    break;

                case (byte)'V':
                    break;
                    
                case (byte)'B':
                    break;

                case (byte)'X':
                    byte[] fingerprint = GetHostLicense().GetBytes();
                    for (i = 0; i < 8; ++i)
                    {
                        if (fingerprint[i] != license[40 + i]) 
                        {
                            return 20;
                        }
                    }
                    return CheckExpiryDate(license);

                case (byte)'Z':
                    retcode = CheckExpiryDate(license);
                    if (retcode != 0)
                    {
                        return retcode;
                    }
                    return 25;

                case (byte)'Y':
                case (byte)'W':
                    return 10;

                case (byte)'C':
                case (byte)'D':
                    // With version 0, C and D skip the version check and return 0.
                    if (version == 0)
                    {
                        return retcode;
                    }
                    // Bytes 6 and 7 are read as two decimal digits, so version 7 matches "07".
                    if (version != ((license[6] - '0') * 10 + license[7] - '0'))
                    {
                        return 11;
                    }
                    break;

                default:
                    return 10;
            }

            /* all checks have passed */
            return 0;
		}

		/// <summary>
		/// Zeroes the last byte and canonicalises the license in place. For types X and Z it
		/// compares an approximate day count for today (365 per year since 2000, 30 per month, plus
		/// the day) with one built from digit pairs in the license, with a margin each way. Digits
		/// 01 at 6-7, 02 at 8-9 and 01 at 10-11 give 365 + 30 + 2 = 397. It returns 9 when today is
		/// past the window and 12 when before it.
		/// </summary>
		public static int CheckExpiryDate(byte[] license)
		{
            license[license.Length - 1] = 0;
            StripInvalidBase32(license, 0);
            if (license[5] == 'X' || license[5] == 'Z')
            {

                int addyears = (license[12] - '0') * 10 + (license[11] - '7');
                DateTime today = DateTime.Now;
                long now = (today.Year - 2000) * 365 + today.Month * 30 + today.Day;
                long lictime = ((license[10] - '0') * 10 + (license[11] -'0')) * 365 + 
                    ((license[6] - '0') * 10 + (license[7] - '0')) * 30 +
                    ((license[8] - '0') * 10 + (license[9] - '0'));
                            
                if (now > (lictime + addyears))
                {
                    return 9;
                }
                else if (now < (lictime - addyears))
                {
                    return 12;
                }
            }
            return 0;
		}
		
	} 
}
