/*
 * Updates the formula references of a chart part by editing its XML in place, without building the
 * object tree, and writes the result back into the entry's data. Each method loads the entry into
 * an XmlDocument that keeps whitespace and visits every element whose local name is f. It saves
 * only when some formula text actually changed, and returns false when nothing changed or there is
 * no data. Two methods parse each formula with FormulaCtrl, while the rename by name edits the
 * text directly.
 */
using System.IO;
using System.Text;
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// グラフ（xl/charts/chartN.xml）の参照式（c:f）をツリーを作らずに直接書き換え、エントリのデータを置き換える
	/// </summary>
	internal class DirectChangeChart
	{
		// 行・列の挿入／削除を targetSheetId のシートを指す参照に反映する
		internal bool ChangeCtrlAddress(XmlsEntry entry, XlsxBookData book, int targetSheetId, int baseX, int baseY,
			int deleteXCount, int deleteYCount, int moveXCount, int moveYCount, bool absoluteChange)
		{
			XmlDocument doc = Load(entry);
			if (doc == null)
			{
				return false;
			}
			bool changed = false;
			// Matching on the local name finds f elements whatever namespace prefix they carry.
			foreach (XmlNode f in doc.GetElementsByTagName("*"))
			{
				if (f.LocalName != "f")
				{
					continue;
				}
				FormulaCtrl formulaCtrl = new FormulaCtrl();
				formulaCtrl.AnalysString(f.InnerText, null, book);
				if (formulaCtrl.ChangeCtrlAddress(targetSheetId, baseX, baseY, deleteXCount, deleteYCount,
					moveXCount, moveYCount, absoluteChange, false))
				{
					// Using |= keeps changed true once any formula has been rewritten.
					changed |= SetFormula(f, formulaCtrl);
				}
			}
			return changed && Save(entry, doc);
		}

		// シートのコピー：sourceSheetId のシートを指す参照を destinationSheetId のシートへ付け替える
		internal bool ChangeSheetName(XmlsEntry entry, XlsxBookData book, int sourceSheetId, int destinationSheetId)
		{
			XmlDocument doc = Load(entry);
			if (doc == null)
			{
				return false;
			}
			bool changed = false;
			foreach (XmlNode f in doc.GetElementsByTagName("*"))
			{
				if (f.LocalName != "f")
				{
					continue;
				}
				FormulaCtrl formulaCtrl = new FormulaCtrl();
				formulaCtrl.AnalysString(f.InnerText, null, book);
				if (formulaCtrl.ChangeSheetId(sourceSheetId, destinationSheetId))
				{
					changed |= SetFormula(f, formulaCtrl);
				}
			}
			return changed && Save(entry, doc);
		}

		// シート名の変更：参照式のシート名 oldSheetName を newSheetName にする（どちらも GetSheetNameString の形）
		internal bool ChangeSheetName(XmlsEntry entry, XlsxBookData book, string newSheetName, string oldSheetName)
		{
			XmlDocument doc = Load(entry);
			if (doc == null || string.IsNullOrEmpty(oldSheetName))
			{
				return false;
			}
			// The search is for the name followed by "!", so the same name without a reference
			// suffix is left alone.
			string oldPrefix = oldSheetName + "!";
			bool changed = false;
			foreach (XmlNode f in doc.GetElementsByTagName("*"))
			{
				if (f.LocalName != "f")
				{
					continue;
				}
				string s = f.InnerText;
				StringBuilder sb = new StringBuilder();
				bool inString = false;
				for (int i = 0; i < s.Length; i++)
				{
					// Each double quote toggles inString, so a doubled quote inside a string
					// toggles twice and ends back inside the string.
					if (s[i] == '"')
					{
						inString = !inString;
					}
					// シート名の前は区切り（先頭、'('、','、空白など）であること
					if (!inString && string.CompareOrdinal(s, i, oldPrefix, 0, oldPrefix.Length) == 0
						&& (i == 0 || !(char.IsLetterOrDigit(s[i - 1]) || s[i - 1] == '_' || s[i - 1] == '.' || s[i - 1] == '\'')))
					{
						sb.Append(newSheetName).Append('!');
						// Skips the rest of the matched prefix; the -1 allows for the loop's own
						// increment.
						i += oldPrefix.Length - 1;
						continue;
					}
					sb.Append(s[i]);
				}
				if (sb.ToString() != s)
				{
					f.InnerText = sb.ToString();
					changed = true;
				}
			}
			return changed && Save(entry, doc);
		}

		private static bool SetFormula(XmlNode f, FormulaCtrl formulaCtrl)
		{
			string s = f.InnerText;
			formulaCtrl.FlashString(ref s);
			// FlashString turns the parsed formula back into text. An unchanged result reports no
			// change, so the entry is not saved for that formula.
			if (s == f.InnerText)
			{
				return false;
			}
			f.InnerText = s;
			return true;
		}

		private static XmlDocument Load(XmlsEntry entry)
		{
			if (entry == null || entry.fileData == null)
			{
				return null;
			}
			XmlDocument doc = new XmlDocument();
			// Whitespace is kept so that the layout outside the changed formulas survives the load
			// and save.
			doc.PreserveWhitespace = true;
			// Only the first fileDataSize bytes of fileData are parsed, because the buffer may be
			// larger than the data it holds.
			doc.Load(new MemoryStream(entry.fileData, 0, (int)entry.fileDataSize));
			return doc;
		}

		private static bool Save(XmlsEntry entry, XmlDocument doc)
		{
			MemoryStream ms = new MemoryStream();
			XmlWriterSettings settings = new XmlWriterSettings();
			// Writes UTF-8 without a byte order mark.
			settings.Encoding = new UTF8Encoding(false);
			using (XmlWriter writer = XmlWriter.Create(ms, settings))
			{
				doc.Save(writer);
			}
			// Replaces the entry's data and size with the saved document.
			entry.fileData = ms.ToArray();
			entry.fileDataSize = (uint)entry.fileData.Length;
			return true;
		}
	}
}
