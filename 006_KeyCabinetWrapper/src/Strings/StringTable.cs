/*
 * Holds ten strings in one masked UTF-8 byte array, which the static constructor unmasks in place
 * once before any accessor can run. Each accessor decodes its own fixed offset and length slice on
 * first call and caches the result. The ten slices lie end to end and cover all 212 bytes.
 */
namespace Strings
{
	using System.Runtime.InteropServices;
	using System.Text;

	[StructLayout(LayoutKind.Auto, CharSet = System.Runtime.InteropServices.CharSet.Auto)]
	internal class StringTable
	{
		internal static byte[] EncodedBytes;
		internal static string[] StringCache;

		/// <summary>
		/// Relies on EncodedBytes already being unmasked; a range past the array's end makes
		/// GetString throw.
		/// </summary>
		private static string Decode(int index, int offset, int length)
		{
			string value = Encoding.UTF8.GetString(EncodedBytes, offset, length);
			StringCache[index] = value;
			return value;
		}

		public static string GetString0()
		{
			// A null slot means not yet decoded. Two threads that both call first may each decode,
			// but they write the same value.
			return StringCache[0] ?? Decode(0, 0, 32);
		}

		public static string GetString1()
		{
			return StringCache[1] ?? Decode(1, 32, 21);
		}

		public static string GetString2()
		{
			return StringCache[2] ?? Decode(2, 53, 34);
		}

		public static string GetString3()
		{
			return StringCache[3] ?? Decode(3, 87, 0);
		}

		public static string GetString4()
		{
			return StringCache[4] ?? Decode(4, 87, 15);
		}

		public static string GetString5()
		{
			return StringCache[5] ?? Decode(5, 102, 15);
		}

		public static string GetString6()
		{
			return StringCache[6] ?? Decode(6, 117, 15);
		}

		public static string GetString7()
		{
			return StringCache[7] ?? Decode(7, 132, 45);
		}

		public static string GetString8()
		{
			return StringCache[8] ?? Decode(8, 177, 14);
		}

		public static string GetString9()
		{
			return StringCache[9] ?? Decode(9, 191, 21);
		}

		static StringTable()
		{
			// One slot per accessor; every slot starts null.
			StringCache = new string[10];
			EncodedBytes = new byte[]
			{
				194, 223, 220, 217, 221, 149, 131, 130, 206, 202, 195, 196, 200, 212, 205, 203,
				221, 149, 220, 220, 217, 214, 200, 207, 211, 221, 195, 159, 213, 216, 217, 154,
				222, 228, 255, 206, 235, 224, 225, 198, 231, 250, 195, 224, 228, 238, 234, 224,
				238, 219, 169, 171, 173, 220, 166, 193, 206, 215, 245, 246, 255, 195, 230, 244,
				132, 152, 180, 181, 186, 128, 155, 170, 135, 140, 141, 189, 186, 145, 133, 137,
				147, 159, 214, 141, 146, 150, 159, 171, 147, 159, 153, 149, 151, 131, 145, 185,
				163, 168, 173, 167, 189, 170, 141, 174, 182, 170, 182, 160, 178, 162, 136, 172,
				185, 190, 182, 170, 187, 164, 236, 160, 242, 175, 240, 170, 231, 170, 244, 169,
				10, 80, 26, 84, 98, 70, 79, 72, 76, 80, 69, 1, 71, 68, 80, 76,
				76, 90, 76, 80, 81, 81, 28, 84, 65, 19, 94, 94, 66, 23, 71, 64,
				122, 123, 103, 123, 122, 106, 104, 45, 100, 113, 111, 108, 38, 124, 52, 120,
				52, 78, 118, 114, 112, 112, 107, 115, 50, 126, 117, 101, 126, 120, 112, 91,
				5, 75, 9, 27, 9, 26, 1, 8, 12, 23, 19, 65, 22, 21, 11, 19,
				19, 31, 29, 29
			};
			// The mask depends on position: the byte at index 1 is XORed with 1 ^ 0xAA, which is
			// 0xAB. XOR undoes itself, so this loop must run exactly once.
			for (int m = 0; m < EncodedBytes.Length; m++)
			{
				EncodedBytes[m] = (byte)(EncodedBytes[m] ^ m ^ 0xAA);
			}
		}
	}
}
