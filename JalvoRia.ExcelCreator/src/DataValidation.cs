namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// データの入力規則
    /// </summary>
    public class DataValidation
    {
        /// <summary>
        /// 入力値の種類
        /// </summary>
        public DataValidationType type;
        /// <summary>
        /// 比較方法
        /// </summary>
        public DataValidationOperator _operator;
        /// <summary>
        /// 空白を無視する（0／1）
        /// </summary>
        public int allowBlank;
        /// <summary>
        /// 入力時メッセージを表示する（0／1）
        /// </summary>
        public int showInputMessage;
        /// <summary>
        /// エラーメッセージを表示する（0／1）
        /// </summary>
        public int showErrorMessage;
        /// <summary>
        /// 入力時メッセージのタイトル
        /// </summary>
        public string promptTitle;
        /// <summary>
        /// 入力時メッセージ
        /// </summary>
        public string prompt;
        /// <summary>
        /// エラーメッセージのタイトル
        /// </summary>
        public string errorTitle;
        /// <summary>
        /// エラーメッセージ
        /// </summary>
        public string error;
        /// <summary>
        /// 対象セル
        /// </summary>
        public CellPositionCollection cellPositions;
        /// <summary>
        /// リストの値、数式、または数値でない条件の文字列
        /// </summary>
        public string[] data;
        /// <summary>
        /// 最小値（formula1 が数値のとき）
        /// </summary>
        public double min;
        /// <summary>
        /// 最大値（formula2 が数値のとき）
        /// </summary>
        public double max;
    }

    /// <summary>
    /// 入力値の種類（ST_DataValidationType の番号）
    /// </summary>
    public enum DataValidationType
    {
        none = 0,
        whole,
        @decimal,
        list,
        date,
        time,
        textLength,
        custom,
    }

    /// <summary>
    /// 比較方法（ST_DataValidationOperatorType の番号）
    /// </summary>
    public enum DataValidationOperator
    {
        between = 0,
        notBetween,
        equal,
        notEqual,
        greaterThan,
        lessThan,
        greaterThanOrEqual,
        lessThanOrEqual,
    }
}
