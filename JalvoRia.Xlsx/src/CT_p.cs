/*
 * Reads a text paragraph and keeps every child in mainNodeList in file order. a:pPr becomes
 * CT_pPr, a:r and a:br become CT_r, a:endParaRPr becomes CT_rPr, and anything else becomes a plain
 * XlsxBase. The Create methods build a new paragraph by adding a:pPr, runs and a:endParaRPr as
 * children through AddChild. They take text and font from drawValue.txBody.writeStringData.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// a:p (CT_TextParagraph)
	/// 子要素 a:pPr, a:r / a:br / a:fld, a:endParaRPr は順序を保つため全て mainNodeList に持つ
	/// </summary>
	internal class CT_p : XlsxBase
	{
		internal CT_pPr pPr;

		public CT_p() { }
		public CT_p(XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}
		protected override void Dispose(bool disposing)
		{
			if (!this.disposed && disposing)
			{
				pPr = null;
			}
			base.Dispose(disposing);
		}

		internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);

			if (reader.HasAttributes)
			{
				int attrCount = reader.AttributeCount;
				for (int i = 0; i < attrCount; ++i)
				{
					reader.MoveToAttribute(i);
					LearnAttribute(reader.Name, reader.Value);
				}
				reader.MoveToElement();
			}
			if (!reader.IsEmptyElement)
			{
				while (reader.Read())
				{
					if (reader.NodeType == XmlNodeType.EndElement) break;
					if (reader.NodeType != XmlNodeType.Element) continue;
					switch (reader.Name)
					{
						case "a:pPr":
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_pPr>(reader);
							// The macro has just added the node to mainNodeList, so the last entry
							// is the paragraph properties that were read. A second a:pPr would
							// replace this reference.
							pPr = (CT_pPr)mainNodeList[mainNodeList.Count - 1];
							break;
						case "a:r":
						case "a:br":
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_r>(reader);
							break;
						case "a:endParaRPr":
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_rPr>(reader);
							break;
						default:
							GET_ELEMNTDATA_MACRO_CHILD_ARRAY<XlsxBase>(reader);
							break;
					}
				}
			}
			return true;
		}

		// <a:pPr algn="..."/>
		internal CT_pPr CreatePPr(string algn)
		{
			var objPPr = new CT_pPr();
			objPPr.algn = new XlsxBaseAttr();
			objPPr.SetParent(this, "a:pPr");
			AddChild(objPPr, -1, null);

			objPPr.algn.value = algn;
			objPPr.LearnAttribute("algn", null, objPPr.algn);

			SetModify();
			return objPPr;
		}

		// <a:r><a:rPr .../><a:t>文字列</a:t></a:r>
		internal CT_r CreateR(string tagName, XlsxDrawValue drawValue)
		{
			// The same writeStringData supplies both the run's font through SetTextFont and its
			// a:t text.
			XlsxDrawTxBody_r data = drawValue.txBody.writeStringData;

			var objR = new CT_r();
			objR.SetParent(this, tagName);
			AddChild(objR, -1, null);

			objR.rPr = new CT_rPr();
			objR.rPr.SetParent(objR, "a:rPr");
			// rPr is attached before t, so the run holds a:rPr ahead of a:t.
			objR.AppendDefaultNodeList(null, objR.rPr);
			objR.rPr.SetTextFont(data);

			objR.t = new CT_t();
			objR.t.SetParent(objR, "a:t");
			objR.AppendDefaultNodeList(null, objR.t);
			objR.t.nodeValue = data.t;

			SetModify();
			return objR;
		}

		// <a:endParaRPr .../> 段落末の文字書式
		internal CT_rPr CreateEndParaRPr(string tagName, XlsxDrawValue drawValue)
		{
			var objRPr = new CT_rPr();
			objRPr.SetParent(this, tagName);
			AddChild(objRPr, -1, null);
			// The paragraph end receives the same font settings that CreateR gives a run.
			objRPr.SetTextFont(drawValue.txBody.writeStringData);

			SetModify();
			return objRPr;
		}
	}
}
