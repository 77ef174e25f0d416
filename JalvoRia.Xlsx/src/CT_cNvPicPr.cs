/*
 * Parses the non-visual picture properties of a drawing picture. It keeps a:picLocks as a typed
 * child and everything else as default nodes. CreatePicLocks adds a picLocks element that locks
 * the aspect ratio, then marks this node as modified.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// xdr:cNvPicPr (CT_NonVisualPictureProperties)
	/// a:picLocks, a:extLst
	/// </summary>
	internal class CT_cNvPicPr : XlsxBase
	{
		internal CT_picLocks picLocks;

		public CT_cNvPicPr() { }
		public CT_cNvPicPr(XmlReader reader, XlsxBase parent)
		{
			this.SetParent(parent);
			GetElementData(reader);
		}
		protected override void Dispose(bool disposing)
		{
			if (!this.disposed && disposing)
			{
				picLocks = null;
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
					// Text, whitespace and comment nodes inside the element are skipped.
					if (reader.NodeType != XmlNodeType.Element) continue;
					switch (reader.Name)
					{
						case "a:picLocks":
							this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_picLocks>(ref picLocks, reader);
							break;
						default:
							this.AppendDefaultNodeList(reader);
							break;
					}
				}
			}
			return true;
		}

		// <a:picLocks noChangeAspect="1"/> 画像の縦横比を固定
		internal CT_picLocks CreatePicLocks(string tagName, XlsxDrawValue drawValue)
		{
			var objPicLocks = new CT_picLocks();
			objPicLocks.noChangeAspect = new XlsxBaseAttr();
			objPicLocks.SetParent(this, tagName);
			AppendDefaultNodeList(null, objPicLocks);

			objPicLocks.noChangeAspect.value = "1";
			objPicLocks.LearnAttribute("noChangeAspect", null, objPicLocks.noChangeAspect);

			SetModify();
			return objPicLocks;
		}
	}
}
