/*
 * Holds the XML state of one package part: a reader, a writer, the root namespace, a strict flag
 * and an optional temporary file.
 */
using System.Xml;

using JalvoRia;
using JalvoRia.ExcelCreator;

namespace JalvoRia.Xlsx
{
	internal class XlsxXml
	{
		internal TemporaryFile				temporaryFile;		// 対象xlsxオープン時の一時ファイル、Searchを優先で参照すること
		internal XmlReader					reader;				// リーダー
		internal XmlWriter					writer;				// ライター
		internal string						namespaceURI;		// 名前空間URL
		internal bool						isStrict;			// Strict形式

		public XlsxXml (
		)
		{
		}
		internal void Attach (
		)
		{
			if (reader == null)
				return;
			// Stops on the first element, so reader.NamespaceURI then gives the root element's
			// namespace.
			while (reader.Read ()) {
				XmlNodeType		nType = reader.NodeType;
				if (nType == XmlNodeType.Element)
					return;
			}
		}
		internal void CopyTo (
			ref XlsxXml		s
		)
		{
			s.temporaryFile	=temporaryFile;
			s.namespaceURI	=namespaceURI;
			s.isStrict		=isStrict;
		}
	}
}
