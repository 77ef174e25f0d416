// Stand-in for the JalvoRia.PDF library (the PDF writer ExcelCreator uses): the transform of a page's drawing surface.
namespace JalvoRia.PDF.Drawing
{
	/// <summary>A world transform, held as a copy of a System.Drawing matrix.</summary>
	public class Matrix
	{
		System.Drawing.Drawing2D.Matrix matrix;

		public Matrix(System.Drawing.Drawing2D.Matrix matrix)
		{
			this.matrix = matrix.Clone();
		}

		/// <summary>A copy of the transform; changing it changes nothing drawn.</summary>
		public System.Drawing.Drawing2D.Matrix TransformMatrix
		{
			get { return matrix.Clone(); }
		}
	}
}
