// Stand-in for the JalvoRia.PDF library (the PDF writer ExcelCreator uses): the document information.
namespace JalvoRia.PDF.Objects
{
	/// <summary>
	/// The document information entries; the writer puts those that are not null into the file.
	/// </summary>
	public class InfoObject
	{
		public string Title { get; set; }
		public string Author { get; set; }
		public string Subject { get; set; }
		public string Creator { get; set; }
		public string Producer { get; set; }
	}
}
