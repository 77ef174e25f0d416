/*
 * Holds one border definition from styles.xml. It works in two directions. Parsing fills the typed
 * attribute and side fields, then TagToKey condenses them into borderKey. KeyToTag goes the other
 * way, building attributes and side elements from a borderKey for a newly added border. Compare
 * orders two keys, and CT_borders uses it for sorted lookup and deduplication.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	/// <summary>
	/// 罫線（styles.xml の borders/border、dxf/border）
	/// </summary>
	internal class CT_border : XlsxBase
	{
		// c_AttributeMember
		internal XlsxBaseAttr diagonalDown;
		internal XlsxBaseAttr diagonalUp;

		// c_ChildNodeMember
		internal CT_COMMON_has_BorderStyle left;
		internal CT_COMMON_has_BorderStyle right;
		internal CT_COMMON_has_BorderStyle top;
		internal CT_COMMON_has_BorderStyle bottom;
		internal CT_COMMON_has_BorderStyle diagonal;
		internal CT_COMMON_has_BorderStyle vertical;
		internal CT_COMMON_has_BorderStyle horizontal;

		/// <summary>
		/// Index of this border in its parent's child list, set by CT_borders when it builds its
		/// search table or adds a border; -1 until then.
		/// </summary>
		internal int orgTblNo = -1;
		/// <summary>
		/// Comparable summary of the border: a diagonal bit mask plus one BorderDefine per side,
		/// indexed by the BorderKey.DEF_BorderIndex constants.
		/// </summary>
		internal BorderKey borderKey = new BorderKey();

		public CT_border()
		{
		}

		/// <summary>
		/// The parent is set before parsing so that children created while reading can reach it.
		/// </summary>
		public CT_border(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent);
			this.GetElementData(reader);
		}

		/// <summary>
		/// Only the side references are dropped here; the base class handles the rest of the
		/// teardown.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposed == false)
			{
				if (disposing == true)
				{
					// c_DisposeMember
					this.left = null;
					this.right = null;
					this.top = null;
					this.bottom = null;
					this.diagonal = null;
					this.vertical = null;
					this.horizontal = null;
				}
			}
			base.Dispose(disposing);
		}

		internal override bool GetElementData(XmlReader reader)
		{
			this.SetOriginalNodeName(reader);

			if (reader.HasAttributes == true)
			{
				int count = reader.AttributeCount;
				for (int loop = 0; loop < count; loop++)
				{
					reader.MoveToAttribute(loop);
					switch (reader.Name)
					{
						// c_AttributeMaker
						case "diagonalDown":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.diagonalDown, reader);
							break;

						// c_AttributeMaker
						case "diagonalUp":
							this.GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref this.diagonalUp, reader);
							break;

						// c_OtherAttributeMaker
						default:
							this.LearnAttribute(reader.Name, reader.Value, null, false, -1);
							break;
					}
				}
				reader.MoveToElement();
			}

			if (reader.IsEmptyElement == false)
			{
				while (reader.Read())
				{
					if (reader.NodeType == XmlNodeType.EndElement)
					{ break;}

					if (reader.NodeType == XmlNodeType.Element)
					{
						switch (reader.Name)
						{
							// c_ChildNodeMaker
							case "left":
								this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_BorderStyle>(ref this.left, reader);
								break;
							case "right":
								this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_BorderStyle>(ref this.right, reader);
								break;
							case "top":
								this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_BorderStyle>(ref this.top, reader);
								break;
							case "bottom":
								this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_BorderStyle>(ref this.bottom, reader);
								break;
							case "diagonal":
								this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_BorderStyle>(ref this.diagonal, reader);
								break;
							case "vertical":
								this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_BorderStyle>(ref this.vertical, reader);
								break;
							case "horizontal":
								this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_COMMON_has_BorderStyle>(ref this.horizontal, reader);
								break;

							// c_ChildNode_AnyMaker
							default:
								this.AppendDefaultNodeList(reader, null, -1, false);
								break;
						}
					}
				}
			}

			// The key is derived after all children are read, so every side found in the XML is
			// reflected in borderKey.
			TagToKey();

			return true;
		}

		internal void TagToKey()
		{
			// The array order must match the BorderKey.DEF_BorderIndex values, because the loop
			// copies by position while KeyToTag reads by the named indexes.
			CT_COMMON_has_BorderStyle[] nodes = { left, right, top, bottom, diagonal, vertical, horizontal };
			for (int loop = 0; loop < BorderKey.DEF_BorderIndex_Count; loop++)
			{
				// A missing side leaves that slot of borderKey.pos as it already was.
				if (nodes[loop] != null)
				{ borderKey.pos[loop] = nodes[loop].borderDefine;}
			}

			// diagonal: 1=右下がり(diagonalDown) 2=右上がり(diagonalUp)
			borderKey.diagonal = 0;
			if (XlsxBaseAttr.IsValid(diagonalDown) && (diagonalDown.value == "1" || diagonalDown.value == "true"))
			{ borderKey.diagonal |= 1;}
			if (XlsxBaseAttr.IsValid(diagonalUp) && (diagonalUp.value == "1" || diagonalUp.value == "true"))
			{ borderKey.diagonal |= 2;}
		}

		// 罫線の子要素（left など）を作って追加
		private CT_COMMON_has_BorderStyle CreateBorderPr(string tagName, BorderDefine borderDefine)
		{
			CT_COMMON_has_BorderStyle node = new CT_COMMON_has_BorderStyle();
			node.SetParent(this, tagName);
			borderDefine.CopyTo(ref node.borderDefine);
			if (borderDefine.styleNo > 0)
			{
				node.style = new XlsxBaseAttr();
				node.style.value = ST_BorderStyle.GetName(borderDefine.styleNo);
				node.LearnAttribute("style", null, node.style, false, -1);
				if (borderDefine.col.validFlgs != 0)
				{ node.color = node.CreateColor(borderDefine.col, "color");}
			}
			this.AppendDefaultNodeList(null, node, -1, false);
			return node;
		}

		// borderKey から属性と子要素を作る（新しい罫線用）
		internal void KeyToTag()
		{
			if ((borderKey.diagonal & 2) != 0)
			{
				diagonalUp = new XlsxBaseAttr();
				diagonalUp.value = "1";
				LearnAttribute("diagonalUp", null, diagonalUp, false, -1);
			}
			if ((borderKey.diagonal & 1) != 0)
			{
				diagonalDown = new XlsxBaseAttr();
				diagonalDown.value = "1";
				LearnAttribute("diagonalDown", null, diagonalDown, false, -1);
			}

			// 子要素の順序は left, right, top, bottom, diagonal (, vertical, horizontal)
			left = CreateBorderPr("left", borderKey.pos[BorderKey.DEF_BorderIndex_left]);
			right = CreateBorderPr("right", borderKey.pos[BorderKey.DEF_BorderIndex_right]);
			top = CreateBorderPr("top", borderKey.pos[BorderKey.DEF_BorderIndex_top]);
			bottom = CreateBorderPr("bottom", borderKey.pos[BorderKey.DEF_BorderIndex_bottom]);
			diagonal = CreateBorderPr("diagonal", borderKey.pos[BorderKey.DEF_BorderIndex_diagonal]);
			if (borderKey.pos[BorderKey.DEF_BorderIndex_vertical].styleNo > 0)
			{ vertical = CreateBorderPr("vertical", borderKey.pos[BorderKey.DEF_BorderIndex_vertical]);}
			if (borderKey.pos[BorderKey.DEF_BorderIndex_horizontal].styleNo > 0)
			{ horizontal = CreateBorderPr("horizontal", borderKey.pos[BorderKey.DEF_BorderIndex_horizontal]);}

			SetModify();
		}

		/// <summary>
		/// Compares diagonal first, then each side in index order, and returns the first nonzero
		/// result. 0 means the keys are equal in every compared part, which is how CT_borders
		/// detects an existing border.
		/// </summary>
		internal static int Compare(BorderKey item1, BorderKey item2)
		{
			int result;
			if ((result = item1.diagonal.CompareTo(item2.diagonal)) != 0)
			{ return result;}
			for (int loop = 0; loop < BorderKey.DEF_BorderIndex_Count; loop++)
			{
				if ((result = BorderDefine.Compare(item1.pos[loop], item2.pos[loop])) != 0)
				{ return result;}
			}
			return 0;
		}
	}
}
