namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// 新規作成するブックの形式（負の値は Strict Open XML）
    /// </summary>
    public enum xlsxVersion
    {
        Excel2007 = 2007,
        Excel2010 = 2010,
        Excel2013 = 2013,
        Excel2016 = 2016,
        Excel2013Strict = -2013,
        Excel2016Strict = -2016,
    }
}
