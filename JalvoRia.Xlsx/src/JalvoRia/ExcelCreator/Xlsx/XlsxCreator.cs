namespace JalvoRia.ExcelCreator.Xlsx
{
	/// <summary>
	/// ブッククラス（コンポーネントキーを渡して XlsxCore を作る）
	/// </summary>
	public class XlsxCreator : XlsxCore
	{
		public XlsxCreator() : base(_COMPONENT_KEY)
		{
		}
	}
}
