/*
 * Checks opening and decrypting password-protected workbooks. xUnit builds a new instance for each
 * test, so each test gets its own temporary folder. The folder is created in the constructor and
 * deleted with its contents in Dispose. Sample files come from the data folder beside the test
 * assembly.
 */
using System;
using System.IO;
using System.IO.Compression;
using JalvoRia.ExcelCreator;
using JalvoRia.ExcelCreator.Xlsx;
using JalvoRia.Xlsx;
using Xunit;

namespace JalvoRia.Xlsx.Tests
{
	public class CryptTests : IDisposable
	{
		private readonly string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());

		public CryptTests()
		{
			Directory.CreateDirectory(dir);
		}

		public void Dispose()
		{
			Directory.Delete(dir, true);
		}

		private static byte[] Data(string name)
		{
			return File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name));
		}

		[Fact]
		public void PasswordProtectedWorkbookOpensWithItsPasswordOnly()
		{
			XlsxCore core = new XlsxCore(800912677);
			Assert.Equal(0, core.OpenBookEmbed(Path.Combine(dir, "out.xlsx"), Data("encrypted.xlsx"), "jalvoria"));
			Assert.Equal("Hello", core.Pos(0, 0).Str);
			Assert.Equal(456, core.Pos(1, 1).Long);
			core.CloseBook(false);

			// A wrong password fails the same way unreadable bytes do: -1 and
			// XLSXERR_OPEN_FROM_BEGGINIG.
			Assert.Equal(-1, core.OpenBookEmbed(Path.Combine(dir, "out2.xlsx"), Data("encrypted.xlsx"), "wrong"));
			Assert.Equal(ErrorNo.XLSXERR_OPEN_FROM_BEGGINIG, core.ErrorNo);

			// A password given with an unencrypted workbook still lets it open.
			Assert.Equal(0, core.OpenBookEmbed(Path.Combine(dir, "out3.xlsx"), Data("libreoffice.xlsx"), "jalvoria"));
			core.CloseBook(false);
		}

		[Theory]
		[InlineData("encrypted.xlsx")]
		[InlineData("encrypted-agile.xlsx")]
		public void KeyFromPasswordDecryptsPackageToItsStatedSize(string name)
		{
			string source = Path.Combine(dir, name);
			File.WriteAllBytes(source, Data(name));
			string package = Path.Combine(dir, "package.xlsx");

			// The same output path is reused: the wrong password returns false and the right one
			// true.
			Assert.False(new Crypt().DecryptToPackage(source, package, "jalvoria2"));
			Assert.True(new Crypt().DecryptToPackage(source, package, "jalvoria"));
			using (ZipArchive zip = ZipFile.OpenRead(package))
			{
				Assert.NotNull(zip.GetEntry("xl/workbook.xml"));
			}
			// The decrypted length is not a multiple of 16, so the padding is expected to be cut
			// to the size the file states.
			Assert.NotEqual(0, new FileInfo(package).Length % 16);
		}
	}
}
