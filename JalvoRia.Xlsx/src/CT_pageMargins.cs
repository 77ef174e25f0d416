/*
 * Reads the pageMargins and pageSetup elements of worksheet XML, with one attribute field for each
 * known attribute name. The reader constructor sets the parent and then parses. GetElementData
 * walks the attributes by index, stores the recognized ones through
 * GET_ELEMNTDATA_MACRO_ATTRIBUTES and passes every other name to LearnAttribute. Neither class
 * reads past the element's start tag, so no child content is consumed here.
 */
using System.Xml;
using JalvoRia.ExcelCreator;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// pageMargins要素に対応するクラス。
	/// </summary>
	internal class CT_pageMargins :XlsxBase
	{
		/// <summary>
		/// Each margin field is set here only when the element carries an attribute of that name.
		/// </summary>
		internal XlsxBaseAttr bottom;
		internal XlsxBaseAttr footer;
		internal XlsxBaseAttr header;
		internal XlsxBaseAttr left;
		internal XlsxBaseAttr right;
		internal XlsxBaseAttr top;
		/// <summary>
		/// CT_pageMarginsクラスのインスタンスを作る。
		/// </summary>
		public CT_pageMargins()
		{
		}
        /// <summary>
        /// CT_pageMarginsクラスのインスタンスを作る。
        /// </summary>
        public CT_pageMargins(XmlReader reader, XlsxBase parent)
        {
            SetParent(parent, null);
            GetElementData(reader);
        }
		/// <summary>
		/// ノードの属性を読み込み学習する
		/// </summary>
		/// <param name="reader">
		/// XmlReaderのカレントノードが対象のノード</param>
		/// <returns>成功すればtrue</returns>
		internal override bool GetElementData(XmlReader reader)
		{
			SetOriginalNodeName(reader);

			//属性ノードの読み込み
			if(reader.HasAttributes)
			{
				int ct = reader.AttributeCount;
				// Attributes are visited by position, from 0 to AttributeCount - 1, so their order
				// in the XML does not matter.
				for(int i = 0 ; i < ct ; i++ )
				{
					reader.MoveToAttribute(i);
					// Names match exactly and case-sensitively. An attribute spelled any other way
					// is kept only through LearnAttribute.
					switch(reader.Name)
					{
						case "top": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref top, reader); break;
						case "left": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref left, reader); break;
						case "right": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref right, reader); break;
						case "bottom": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref bottom, reader); break;
						case "footer": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref footer, reader); break;
						case "header": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref header, reader); break;
						default:
							LearnAttribute(reader.Name, reader.Value, null, false, -1);
							break;
					}
				}
				// Moves back from the last attribute to the element, so the reader is positioned
				// on the element again when this returns.
				reader.MoveToElement();
			}
			return true;
		}
	}
	/// <summary>
	/// pageSetup要素に対応するクラス。
	/// </summary>
	internal class CT_pageSetup :XlsxBase
	{
        /// <summary>
        /// Holds the r:id attribute. The colon cannot appear in a field name, so it is written with
        /// an underscore.
        /// </summary>
        internal XlsxBaseAttr r_id;
		internal XlsxBaseAttr blackAndWhite;
		internal XlsxBaseAttr cellComments;
		internal XlsxBaseAttr copies;
		internal XlsxBaseAttr draft;
		internal XlsxBaseAttr errors;
		internal XlsxBaseAttr firstPageNumber;
		internal XlsxBaseAttr fitToHeight;
		internal XlsxBaseAttr fitToWidth;
		internal XlsxBaseAttr horizontalDpi;
		internal XlsxBaseAttr orientation;
		internal XlsxBaseAttr pageOrder;
		internal XlsxBaseAttr paperSize;
		internal XlsxBaseAttr printDriver;
		internal XlsxBaseAttr scale;
		internal XlsxBaseAttr useFirstPageNumber;
		internal XlsxBaseAttr verticalDpi;

		/// <summary>
		/// CT_pageSetupクラスのインスタンスを作る。
		/// </summary>
		public CT_pageSetup()
		{
		}
        /// <summary>
        /// CT_pageSetupクラスのインスタンスを作る。
        /// </summary>
        public CT_pageSetup(XmlReader reader, XlsxBase parent)
        {
            SetParent(parent, null);
            GetElementData(reader);
        }
		/// <summary>
		/// ノードの属性を読み込み学習する
		/// </summary>
		/// <param name="reader">
		/// XmlReaderのカレントノードが対象のノード</param>
		/// <returns>成功すればtrue</returns>
		internal override bool GetElementData(XmlReader reader)
		{
			SetOriginalNodeName(reader);

			//属性ノードの読み込み
			if(reader.HasAttributes)
			{
				int ct = reader.AttributeCount;
				// Same positional walk as in pageMargins. Each recognized name fills its own
				// field, and an attribute that is absent leaves its field unassigned.
				for(int i = 0 ; i < ct ; i++ )
				{
					reader.MoveToAttribute(i);
					switch(reader.Name)
					{
						case "paperSize": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref paperSize, reader); break;
						case "orientation": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref orientation, reader); break;
						case "scale": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref scale, reader); break;
						case "verticalDpi": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref verticalDpi, reader); break;
						case "blackAndWhite": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref blackAndWhite, reader); break;
						case "cellComments": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref cellComments, reader); break;
						// reader.Name is the qualified name, so this matches only when the prefix
						// is literally r. The same attribute under another prefix falls to the
						// default branch.
						case "r:id": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref r_id, reader); break;

						case "copies": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref copies, reader); break;
						case "draft": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref draft, reader); break;
						case "errors": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref errors, reader); break;
						case "firstPageNumber": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref firstPageNumber, reader); break;
						case "fitToHeight": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref fitToHeight, reader); break;
						case "fitToWidth": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref fitToWidth, reader); break;
						case "horizontalDpi": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref horizontalDpi, reader); break;
						case "pageOrder": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref pageOrder, reader); break;
						case "printDriver": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref printDriver, reader); break;
						case "useFirstPageNumber": GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref useFirstPageNumber, reader); break;
						default:
							LearnAttribute(reader.Name, reader.Value, null, false, -1);
							break;
					}
				}
				// The reader goes back to the element and no child nodes are read.
				reader.MoveToElement();
			}
			return true;
		}
	}
}
