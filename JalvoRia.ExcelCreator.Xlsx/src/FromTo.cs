/*
 * Parses a comma-separated page list such as "1-3,5,8-" into inclusive ranges and reports whether
 * a 1-based page falls in any of them. A null or empty list keeps no ranges, so every page passes.
 */
using System;
using System.Collections.Generic;

namespace JalvoRia.ExcelCreator.Xlsx
{
	/// <summary>
	/// 出力するページの範囲（"1-3,5,8-" 形式、空は全ページ）
	/// </summary>
	public class FromTo
	{
		private readonly List<int[]> ranges = new List<int[]>();

		public FromTo(string area)
		{
			if (string.IsNullOrEmpty(area))
			{
				return;
			}
			foreach (string item in area.Split(','))
			{
				// "n" は 1 ページ、"n-m" は n から m まで（n, m を省くと先頭、最後まで）
				string[] fromTo = item.Split('-');
				int from = fromTo[0].Trim().Length == 0 ? 1 : int.Parse(fromTo[0]);
				// A lone number is a one-page range, and an open end runs to int.MaxValue: "8-"
				// gives {8, MaxValue}, "-3" gives {1, 3}, "5" gives {5, 5}.
				int to = fromTo.Length == 1 ? from : fromTo[1].Trim().Length == 0 ? int.MaxValue : int.Parse(fromTo[1]);
				ranges.Add(new int[] { from, to });
			}
		}

		/// <summary>ページ（1 から）が範囲内か</summary>
		public bool Check(int page)
		{
			if (ranges.Count == 0)
			{
				return true;
			}
			foreach (int[] range in ranges)
			{
				if (page >= range[0] && page <= range[1])
				{
					return true;
				}
			}
			return false;
		}
	}
}
