/*
 * Holds the fixed XML text of each part a new workbook starts with, in Transitional form and, for
 * the _S fields, Strict form. App, Workbook and Theme build the parts that differ by version from
 * a few parameters. Strict derives a Strict part by rewriting the namespace URIs of a finished
 * Transitional part. Versions whose text is the same reuse one string. The static readonly fields
 * are set in declaration order when the class is first used, so a field that reads another must
 * stay below it.
 */
namespace JalvoRia.Xlsx
{
	// 新規ブックの既定パーツ (ECMA-376)
	//	_S は Strict 形式。2010以降は fileVersion@lastEdited と app.xml の AppVersion で区別する。
	internal static class XlsxInitial
	{
		/// <summary>
		/// The default font name is used for both fonts in styles and as the Japanese script font
		/// in both theme font sets, so one change here reaches all of them.
		/// </summary>
		internal const string	DEFAULTFONTNAME		="ＭＳ Ｐゴシック";

		/// <summary>
		/// Every part starts with this declaration, which ends in CRLF, before its root element.
		/// </summary>
		private const string	XML_DECL	="<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?>\r\n";
		/// <summary>
		/// These six URIs are the Transitional namespaces that Strict searches for. A part spelled
		/// any other way passes through Strict unconverted.
		/// </summary>
		private const string	NS_MAIN		="http://schemas.openxmlformats.org/spreadsheetml/2006/main";
		private const string	NS_R		="http://schemas.openxmlformats.org/officeDocument/2006/relationships";
		private const string	NS_A		="http://schemas.openxmlformats.org/drawingml/2006/main";
		private const string	NS_XDR		="http://schemas.openxmlformats.org/drawingml/2006/spreadsheetDrawing";
		private const string	NS_EP		="http://schemas.openxmlformats.org/officeDocument/2006/extended-properties";
		private const string	NS_VT		="http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes";

		// printerSettings*.bin のコンテンツタイプ
		internal const string	printerSettings		="application/vnd.openxmlformats-officedocument.spreadsheetml.printerSettings";

		// [Content_Types].xml、*.rels は空で始め、要素はXlsxBookDataが作る
		internal const string	Content_Types		=XML_DECL +
			"<Types xmlns=\"http://schemas.openxmlformats.org/package/2006/content-types\"/>";
		/// <summary>
		/// Used for every .rels part other than the package root, starting with no Relationship
		/// children.
		/// </summary>
		internal const string	Relationships		=XML_DECL +
			"<Relationships xmlns=\"http://schemas.openxmlformats.org/package/2006/relationships\"/>";

		// _rels/.rels
		internal const string	RootRelationships	=XML_DECL +
			"<Relationships xmlns=\"http://schemas.openxmlformats.org/package/2006/relationships\">" +
			"<Relationship Id=\"rId3\" Type=\"" + NS_R + "/extended-properties\" Target=\"docProps/app.xml\"/>" +
			"<Relationship Id=\"rId2\" Type=\"http://schemas.openxmlformats.org/package/2006/relationships/metadata/core-properties\" Target=\"docProps/core.xml\"/>" +
			"<Relationship Id=\"rId1\" Type=\"" + NS_R + "/officeDocument\" Target=\"xl/workbook.xml\"/>" +
			"</Relationships>";
		/// <summary>
		/// For example, the extended-properties Type becomes the purl relationships URI through the
		/// NS_R replacement, and its suffix becomes extendedProperties. The core-properties Type is
		/// in the package namespace, so it is left as it is.
		/// </summary>
		internal static readonly string	RootRelationships_S	=Strict (RootRelationships);

		// docProps/core.xml
		internal const string	core				=XML_DECL +
			"<cp:coreProperties xmlns:cp=\"http://schemas.openxmlformats.org/package/2006/metadata/core-properties\"/>";

		// docProps/app.xml
		internal static readonly string	app			=App ("12.0000");
		/// <summary>
		/// These differ only in the AppVersion text, which App writes as given.
		/// </summary>
		internal static readonly string	app2010		=App ("14.0300");
		internal static readonly string	app2013		=App ("15.0300");
		internal static readonly string	app2016		=App ("16.0300");
		/// <summary>
		/// These read app2013 and app2016, so they must stay below them. A field read before its
		/// initializer runs is still null, and Strict would throw on it.
		/// </summary>
		internal static readonly string	app2013_S	=Strict (app2013);
		internal static readonly string	app2016_S	=Strict (app2016);

		// xl/workbook.xml (シートはCreateNewSheetで追加する)
		internal static readonly string	workbook		=Workbook ("4", "124226", "125725", "");
		/// <summary>
		/// The arguments are lastEdited, defaultThemeVersion, calcId and extra root attributes.
		/// lastEdited is written to lowestEdited as well. An empty last argument leaves the root
		/// with only its namespace declarations.
		/// </summary>
		internal static readonly string	workbook2010	=Workbook ("5", "124226", "145621", "");
		internal static readonly string	workbook2013	=Workbook ("6", "153222", "152511", "");
		internal static readonly string	workbook2016	=Workbook ("6", "153222", "162913", "");
		/// <summary>
		/// The conformance text begins with a space so it joins the other attributes of the start
		/// tag. Strict then rewrites the main and relationship namespaces.
		/// </summary>
		internal static readonly string	workbook2013_S	=Strict (Workbook ("6", "153222", "152511", " conformance=\"strict\""));
		internal static readonly string	workbook2016_S	=Strict (Workbook ("6", "153222", "162913", " conformance=\"strict\""));

		// xl/worksheets/sheetN.xml (phoneticPr、pageMarginsは要素追加の位置の目安になる)
		internal const string	worksheet			=XML_DECL +
			"<worksheet xmlns=\"" + NS_MAIN + "\" xmlns:r=\"" + NS_R + "\">" +
			"<dimension ref=\"A1\"/>" +
			"<sheetViews><sheetView workbookViewId=\"0\"/></sheetViews>" +
			"<sheetFormatPr defaultRowHeight=\"13.5\"/>" +
			"<sheetData/>" +
			"<phoneticPr fontId=\"1\"/>" +
			"<pageMargins left=\"0.7\" right=\"0.7\" top=\"0.75\" bottom=\"0.75\" header=\"0.3\" footer=\"0.3\"/>" +
			"</worksheet>";
		/// <summary>
		/// The worksheet skeleton is the same for every version, so these are plain aliases of one
		/// constant.
		/// </summary>
		internal const string	worksheet2010		=worksheet;
		internal const string	worksheet2013		=worksheet;
		internal const string	worksheet2016		=worksheet;
		/// <summary>
		/// Rewrites the two namespaces declared on the worksheet root. The 2016 Strict field reuses
		/// this result.
		/// </summary>
		internal static readonly string	worksheet2013_S	=Strict (worksheet);
		internal static readonly string	worksheet2016_S	=worksheet2013_S;

		// xl/styles.xml (フォント0が標準、フォント1がふりがな用。SetDefaultFontが両方を書き換える)
		internal const string	styles				=XML_DECL +
			"<styleSheet xmlns=\"" + NS_MAIN + "\">" +
			"<fonts count=\"2\">" +
			"<font><sz val=\"11\"/><color theme=\"1\"/><name val=\"" + DEFAULTFONTNAME + "\"/><family val=\"3\"/><charset val=\"128\"/><scheme val=\"minor\"/></font>" +
			"<font><sz val=\"6\"/><name val=\"" + DEFAULTFONTNAME + "\"/><family val=\"3\"/><charset val=\"128\"/><scheme val=\"minor\"/></font>" +
			"</fonts>" +
			"<fills count=\"2\"><fill><patternFill patternType=\"none\"/></fill><fill><patternFill patternType=\"gray125\"/></fill></fills>" +
			"<borders count=\"1\"><border><left/><right/><top/><bottom/><diagonal/></border></borders>" +
			"<cellStyleXfs count=\"1\"><xf numFmtId=\"0\" fontId=\"0\" fillId=\"0\" borderId=\"0\"><alignment vertical=\"center\"/></xf></cellStyleXfs>" +
			"<cellXfs count=\"1\"><xf numFmtId=\"0\" fontId=\"0\" fillId=\"0\" borderId=\"0\" xfId=\"0\"><alignment vertical=\"center\"/></xf></cellXfs>" +
			"<cellStyles count=\"1\"><cellStyle name=\"標準\" xfId=\"0\" builtinId=\"0\"/></cellStyles>" +
			"<dxfs count=\"0\"/>" +
			"<tableStyles count=\"0\"/>" +
			"</styleSheet>";
		/// <summary>
		/// Styles do not vary by version. Only the Strict form is derived separately, and 2013 and
		/// 2016 share it.
		/// </summary>
		internal const string	styles2010			=styles;
		internal const string	styles2013			=styles;
		internal const string	styles2016			=styles;
		internal static readonly string	styles2013_S	=Strict (styles);
		internal static readonly string	styles2016_S	=styles2013_S;

		// xl/theme/theme1.xml (2007/2010 と 2013以降の既定の配色)
		internal static readonly string	theme		=Theme ("1F497D EEECE1 4F81BD C0504D 9BBB59 8064A2 4BACC6 F79646 0000FF 800080", "Cambria");
		/// <summary>
		/// 2010 shares the 2007 colors and the Cambria heading font. 2013 and later use another
		/// color set with Calibri Light.
		/// </summary>
		internal static readonly string	theme2010	=theme;
		internal static readonly string	theme2013	=Theme ("44546A E7E6E6 5B9BD5 ED7D31 A5A5A5 FFC000 4472C4 70AD47 0563C1 954F72", "Calibri Light");
		internal static readonly string	theme2016	=theme2013;
		internal static readonly string	theme2013_S	=Strict (theme2013);
		internal static readonly string	theme2016_S	=theme2013_S;

		// xl/sharedStrings.xml
		internal const string	sharedString		=XML_DECL +
			"<sst xmlns=\"" + NS_MAIN + "\" count=\"0\" uniqueCount=\"0\"/>";
		/// <summary>
		/// The shared string table starts with both counts at zero.
		/// </summary>
		internal static readonly string	sharedString_S	=Strict (sharedString);

		// xl/calcChain.xml (空のまま保存されることはない)
		internal const string	calcChain			=XML_DECL +
			"<calcChain xmlns=\"" + NS_MAIN + "\"/>";
		internal static readonly string	calcChain_S		=Strict (calcChain);

		// xl/drawings/drawingN.xml
		internal const string	drawing				=XML_DECL +
			"<xdr:wsDr xmlns:xdr=\"" + NS_XDR + "\" xmlns:a=\"" + NS_A + "\"/>";
		/// <summary>
		/// The drawing root declares the xdr and a prefixes, and Strict rewrites both URIs.
		/// </summary>
		internal static readonly string	drawing_S		=Strict (drawing);

		/// <summary>
		/// Builds docProps/app.xml with the application name and the given version string as its
		/// only properties.
		/// </summary>
		private static string App (
			string		appVersion
		)
		{
			return (XML_DECL +
				"<Properties xmlns=\"" + NS_EP + "\" xmlns:vt=\"" + NS_VT + "\">" +
				"<Application>Microsoft Excel</Application>" +
				"<AppVersion>" + appVersion + "</AppVersion>" +
				"</Properties>");
		}
		/// <summary>
		/// The sheets element starts empty, and calcPr follows it.
		/// </summary>
		private static string Workbook (
			string		lastEdited,
			string		themeVersion,
			string		calcId,
			string		conformance
		)
		{
			return (XML_DECL +
				"<workbook xmlns=\"" + NS_MAIN + "\" xmlns:r=\"" + NS_R + "\"" + conformance + ">" +
				"<fileVersion appName=\"xl\" lastEdited=\"" + lastEdited + "\" lowestEdited=\"" + lastEdited + "\"/>" +
				"<workbookPr defaultThemeVersion=\"" + themeVersion + "\"/>" +
				"<bookViews><workbookView/></bookViews>" +
				"<sheets/>" +
				"<calcPr calcId=\"" + calcId + "\"/>" +
				"</workbook>");
		}
		// colors は dk2 lt2 accent1～6 hlink folHlink の順
		private static string Theme (
			string		colors,
			string		majorLatin
		)
		{
			// The ten slot names line up by index with the color values. colors must therefore
			// hold at least ten space-separated entries, or indexing rgb throws.
			string []	names	={ "dk2", "lt2", "accent1", "accent2", "accent3", "accent4", "accent5", "accent6", "hlink", "folHlink" };
			string []	rgb		=colors.Split (' ');
			// dk1 and lt1 are always system colors, so only the remaining ten slots come from the
			// colors argument.
			string		clr		="<a:dk1><a:sysClr val=\"windowText\" lastClr=\"000000\"/></a:dk1><a:lt1><a:sysClr val=\"window\" lastClr=\"FFFFFF\"/></a:lt1>";
			for (int i =0; i < names.Length; i ++)
				clr	+="<a:" + names [i] + "><a:srgbClr val=\"" + rgb [i] + "\"/></a:" + names [i] + ">";

			// The same placeholder-color fill fills each of the three slots of the fill, line and
			// background lists.
			string		fill	="<a:solidFill><a:schemeClr val=\"phClr\"/></a:solidFill>";
			// This shared tail of both font sets holds empty East Asian and complex script faces
			// plus the Japanese script font.
			string		minor	="<a:ea typeface=\"\"/><a:cs typeface=\"\"/><a:font script=\"Jpan\" typeface=\"" + DEFAULTFONTNAME + "\"/>";
			// Only the major Latin face varies. The minor Latin face is always Calibri.
			return (XML_DECL +
				"<a:theme xmlns:a=\"" + NS_A + "\" name=\"Office Theme\"><a:themeElements>" +
				"<a:clrScheme name=\"Office\">" + clr + "</a:clrScheme>" +
				"<a:fontScheme name=\"Office\">" +
				"<a:majorFont><a:latin typeface=\"" + majorLatin + "\"/>" + minor + "</a:majorFont>" +
				"<a:minorFont><a:latin typeface=\"Calibri\"/>" + minor + "</a:minorFont>" +
				"</a:fontScheme>" +
				"<a:fmtScheme name=\"Office\">" +
				"<a:fillStyleLst>" + fill + fill + fill + "</a:fillStyleLst>" +
				"<a:lnStyleLst><a:ln w=\"9525\">" + fill + "</a:ln><a:ln w=\"25400\">" + fill + "</a:ln><a:ln w=\"38100\">" + fill + "</a:ln></a:lnStyleLst>" +
				"<a:effectStyleLst><a:effectStyle><a:effectLst/></a:effectStyle><a:effectStyle><a:effectLst/></a:effectStyle><a:effectStyle><a:effectLst/></a:effectStyle></a:effectStyleLst>" +
				"<a:bgFillStyleLst>" + fill + fill + fill + "</a:bgFillStyleLst>" +
				"</a:fmtScheme>" +
				"</a:themeElements></a:theme>");
		}
		// Transitional の名前空間、リレーションの種類を Strict へ
		private static string Strict (
			string		part
		)
		{
			// Applies plain substring replacements in sequence. The extended-properties suffix
			// appears in both the old and new relationship URIs, so its replacement matches either
			// way. Parts that contain none of these strings, such as core and Content_Types, come
			// back unchanged.
			return (part
				.Replace (NS_MAIN,	"http://purl.oclc.org/ooxml/spreadsheetml/main")
				.Replace (NS_R,		"http://purl.oclc.org/ooxml/officeDocument/relationships")
				.Replace ("/relationships/extended-properties", "/relationships/extendedProperties")
				.Replace (NS_EP,	"http://purl.oclc.org/ooxml/officeDocument/extendedProperties")
				.Replace (NS_VT,	"http://purl.oclc.org/ooxml/officeDocument/docPropsVTypes")
				.Replace (NS_A,		"http://purl.oclc.org/ooxml/drawingml/main")
				.Replace (NS_XDR,	"http://purl.oclc.org/ooxml/drawingml/spreadsheetDrawing"));
		}
	}
}
