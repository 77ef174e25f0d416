namespace JalvoRia.Xlsx
{
	/// <summary>
	/// リレーションの種類（XlsxBookData.GetRelationType が Type の URI から判定する）
	/// </summary>
	internal enum XlsxRelationType
	{
		Unknown = 0,
		Drawing,
		CtrlProp,
		VmlDrawing,
		Chart,
		PivotTable,
		Comments,
		Table,
		Hyperlink,
		ChartUserShapes,
	}
}
