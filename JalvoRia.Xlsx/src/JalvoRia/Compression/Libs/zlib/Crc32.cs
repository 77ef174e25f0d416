/*
 * Computes the CRC-32 used by zip entries from a 256-entry table built once when the type is first
 * used; Zip and UnZip feed it data chunk by chunk.
 */
namespace JalvoRia.Compression.Libs.zlib
{
	internal sealed class Crc32
	{
		private static readonly uint []	table	=MakeTable ();

		private static uint [] MakeTable ()
		{
			uint []		t	=new uint [256];
			for (uint n =0; n < 256; n ++) {
				uint	c	=n;
				for (int k =0; k < 8; k ++)
					c	=(c & 1) != 0 ? 0xedb88320 ^ (c >> 1) : c >> 1;
				t [n]	=c;
			}
			return (t);
		}

		// crc32 (0, ...) から始めて、続きは前回の値を渡す
		internal static uint crc32 (uint crc, byte [] buf, int index, int len)
		{
			// Inverting on entry and on exit lets a returned value be passed back in, so chunked
			// calls give the same result as one call over all the bytes.
			crc	=~crc;
			while (len -- > 0)
				crc	=table [(crc ^ buf [index ++]) & 0xff] ^ (crc >> 8);
			return (~crc);
		}
	}
}
