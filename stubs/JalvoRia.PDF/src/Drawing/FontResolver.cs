// Stand-in for the JalvoRia.PDF library (the PDF writer ExcelCreator uses): finds the font files for PDFsharp with fontconfig.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using PdfSharp.Fonts;

namespace JalvoRia.PDF.Drawing
{
	/// <summary>
	/// Gives PDFsharp the TrueType file of a font family, as fontconfig's fc-match finds it.
	/// A family this machine lacks is replaced by a Japanese font (IPA Gothic or Mincho,
	/// proportional or fixed after the name), so Japanese text stays readable. A family name
	/// may start with FileFace and a file path (an EUDC font file); with Japanese, which asks
	/// for a face with Japanese characters (the replacement when the family's has none); and
	/// then with Legacy, which draws bold and italic by slanting and thickening the regular face.
	/// </summary>
	internal class FontResolver : IFontResolver
	{
		internal const string Legacy = "legacy|";
		internal const string FileFace = "file|";
		internal const string Japanese = "ja|";

		Dictionary<string, FontResolverInfo> infos = new Dictionary<string, FontResolverInfo>();
		Dictionary<string, byte[]> files = new Dictionary<string, byte[]>();

		public FontResolverInfo ResolveTypeface(string familyName, bool bold, bool italic)
		{
			lock (infos)
			{
				string key = familyName + "|" + bold + "|" + italic;
				FontResolverInfo info;
				if (infos.TryGetValue(key, out info))
				{
					return info;
				}
				string[] face;
				if (familyName.StartsWith(FileFace))
				{
					face = new string[] { familyName.Substring(FileFace.Length), "", "", "" };
				}
				else
				{
					bool japanese = familyName.StartsWith(Japanese);
					string name = japanese ? familyName.Substring(Japanese.Length) : familyName;
					bool legacy = name.StartsWith(Legacy);
					name = legacy ? name.Substring(Legacy.Length) : name;
					face = Match(Regex.Replace(name, @"[\\:,-]", @"\$0") + (bold && !legacy ? ":bold" : "") + (italic && !legacy ? ":italic" : ""));
					if (face == null || Array.FindIndex(face[1].Split(','), f => string.Equals(f, name, StringComparison.OrdinalIgnoreCase)) < 0
						|| japanese && Array.IndexOf(face[3].Split('|'), "ja") < 0)
					{
						bool serif = Regex.IsMatch(name, "明朝|mincho|(?<!sans )serif|times|century|georgia|cambria", RegexOptions.IgnoreCase);
						bool fixedPitch = Regex.IsMatch(name, "^(ＭＳ|MS) ?(ゴシック|明朝|gothic|mincho)$|courier|consolas|mono", RegexOptions.IgnoreCase);
						face = Match((fixedPitch ? "IPA" : "IPAP") + (serif ? "Mincho" : "Gothic")) ?? Match(":lang=ja") ?? Match("sans-serif");
					}
				}
				info = new FontResolverInfo(face[0], bold && face[2].IndexOf("bold", StringComparison.OrdinalIgnoreCase) < 0,
					italic && !Regex.IsMatch(face[2], "italic|oblique", RegexOptions.IgnoreCase));
				infos.Add(key, info);
				return info;
			}
		}

		/// <summary>The bytes of the font file, read once.</summary>
		public byte[] GetFont(string faceName)
		{
			lock (infos)
			{
				byte[] data;
				if (!files.TryGetValue(faceName, out data))
				{
					data = File.ReadAllBytes(faceName);
					files.Add(faceName, data);
				}
				return data;
			}
		}

		/// <summary>
		/// fc-match's best font for a fontconfig pattern as { file, families, style, languages }, or null
		/// when that is no TrueType file (the kind PDFsharp embeds).
		/// </summary>
		static string[] Match(string pattern)
		{
			ProcessStartInfo start = new ProcessStartInfo("fc-match", "-f \"%{file}\\n%{family}\\n%{style}\\n%{lang}\" \"" + pattern + "\"");
			start.UseShellExecute = false;
			start.RedirectStandardOutput = true;
			start.StandardOutputEncoding = Encoding.UTF8;
			using (Process process = Process.Start(start))
			{
				string[] face = process.StandardOutput.ReadToEnd().Split('\n');
				process.WaitForExit();
				if (face.Length < 4 || !face[0].EndsWith(".ttf", StringComparison.OrdinalIgnoreCase))
				{
					return null;
				}
				return face;
			}
		}
	}
}
