/*
 * Return codes and flags shared by Zip and UnZip: Z_OK is success, negative values are errors, and
 * Z_DEFLATED is the only compression method either accepts besides stored.
 */
namespace JalvoRia.Compression.Libs.zlib
{
	// zlib/minizip の定数
	internal sealed class Zlib
	{
		internal const int Z_OK						=0;
		internal const int Z_ERRNO					=-1;
		internal const int Z_DEFLATED				=8;

		internal const int Z_END_OF_LIST_OF_FILE	=-100;	// UNZ_END_OF_LIST_OF_FILE
		internal const int Z_BADZIPFILE				=-103;	// UNZ_BADZIPFILE
		internal const int Z_CRCERROR				=-105;	// UNZ_CRCERROR

		internal const int APPEND_STATUS_CREATE		=0;
	}
}
