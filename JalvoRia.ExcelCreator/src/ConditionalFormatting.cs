using System.Collections.Generic;

namespace JalvoRia.ExcelCreator
{
    /// <summary>
    /// 条件付き書式
    /// </summary>
    public class ConditionalFormatting
    {
        /// <summary>
        /// 対象セル範囲
        /// </summary>
        public CellPosition cellPosition;
        /// <summary>
        /// ルール
        /// </summary>
        public List<ConditionalFormattingRule> cfRules = new List<ConditionalFormattingRule>();
    }

    /// <summary>
    /// 条件付き書式のルール（属性がないときは -1）
    /// </summary>
    public class ConditionalFormattingRule
    {
        /// <summary>
        /// 種類（ST_CfType の番号）
        /// </summary>
        public int type;
        /// <summary>
        /// 条件を満たすときの書式
        /// </summary>
        public Formatting dxf;
        /// <summary>
        /// 条件を満たす場合は停止（0／1）
        /// </summary>
        public int stopIfTrue;
        /// <summary>
        /// 比較方法（ST_ConditionalFormattingOperatorType の番号）
        /// </summary>
        public int _operator;
        /// <summary>
        /// 優先順位
        /// </summary>
        public int priority;
        /// <summary>
        /// 数式
        /// </summary>
        public string[] formula;
    }
}
