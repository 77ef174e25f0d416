/*
 * Maps chart and drawing XML elements onto a tree of XlsxBase nodes, read forward-only from an
 * XmlReader. Each class handles one element. Its reader constructor sets the parent and then calls
 * GetElementData, which records the element name, routes known attributes into XlsxBaseAttr fields
 * and hands the rest to LearnAttribute. It then walks child elements until a closing tag, building
 * known children through the child-node or child-array helpers and passing any other child to
 * AppendDefaultNodeList. That yields chains such as bar chart, series, value, number reference and
 * formula, or body properties to 3D scene and shape settings.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
    /// <summary>
    /// Holds a parsed bar chart element. Only its c:ser child is kept in a typed field; every other
    /// child goes to AppendDefaultNodeList.
    /// </summary>
    internal class CT_barChart : XlsxBase
    {
        /// <summary>
        /// Series child. It stays null unless a c:ser element is read inside this element.
        /// </summary>
        internal CT_ser ser;

        /// <summary>
        /// Leaves every field null and sets no parent; nothing is read from XML.
        /// </summary>
        public CT_barChart()
        {
        }

        /// <summary>
        /// Sets the parent first and then parses. The reader must already be on this element's
        /// start tag, because GetElementData takes the name and attributes from the current node.
        /// </summary>
        public CT_barChart(XmlReader reader, XlsxBase parent)
        {
            SetParent(parent);

            GetElementData(reader);
        }

        /// <summary>
        /// Returns true on every path, so the result says nothing about the input. For a non-empty
        /// element the loop ends on the first closing tag it meets; for an empty one the reader
        /// stays on the element itself.
        /// </summary>
        internal override bool GetElementData(XmlReader reader)
        {
            // Captures the element name while the reader is still on the element, before the
            // attribute loop moves it onto attributes.
            SetOriginalNodeName(reader);
            if (reader.HasAttributes)
            {
                // dm_l0 holds AttributeCount once, and attributes are visited by index in document
                // order. Each one goes to LearnAttribute because this element has no attribute
                // fields.
                for (int i = 0, dm_l0 = reader.AttributeCount; i < dm_l0; ++i)
                {
                    reader.MoveToAttribute(i);
                    LearnAttribute(reader.Name, reader.Value, null, false);
                }
                // Moves the reader from the last attribute back to the element. IsEmptyElement
                // reports false while the reader is on an attribute, so without this an empty
                // element would look non-empty and the loop below would read on into the nodes
                // after it.
                reader.MoveToElement();
            }

            // An empty element such as <c:barChart/> has no end tag, so the loop is skipped and
            // the reader stays on it.
            if (!reader.IsEmptyElement)
                while (reader.Read())
                {
                    // Stops at the first closing tag seen. That is this element's own tag only if
                    // each child handler leaves the reader on its child's closing tag; otherwise
                    // parsing of this element would end at a child's end.
                    if (reader.NodeType == XmlNodeType.EndElement)
                        break;

                    // Text, whitespace and comment nodes between children are skipped; only start
                    // tags are dispatched.
                    if (reader.NodeType == XmlNodeType.Element)
                    {
                        // reader.Name is the qualified name with its prefix, so matching is on the
                        // literal c:ser. The same element under another prefix falls to the
                        // default branch.
                        switch(reader.Name)
                        {
                            case "c:ser":
                    this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_ser>(ref ser, reader);
                            break;
                            default:
                                // Unrecognised children are passed with the reader on their start
                                // tag and a null node, the reverse of CreateShade, which passes a
                                // built node and no reader.
                                AppendDefaultNodeList(reader, null);
                                break;
                        }
                    }
                }

            return true;
        }
    }

		/// <summary>
		/// Series element, parsed exactly as the bar chart element is. Its c:val child is kept and
		/// everything else is passed on.
		/// </summary>
		internal class CT_ser : XlsxBase
		{
			/// <summary>
			/// Value child. It stays null unless a c:val element is read.
			/// </summary>
			internal CT_val val;

			public CT_ser()
			{
			}

			public CT_ser(XmlReader reader, XlsxBase parent)
			{
				SetParent(parent);

				GetElementData(reader);
			}

			internal override bool GetElementData(XmlReader reader)
			{
				SetOriginalNodeName(reader);
				if (reader.HasAttributes)
				{
					for (int i = 0, dm_l0 = reader.AttributeCount; i < dm_l0; ++i)
					{
						reader.MoveToAttribute(i);
						LearnAttribute(reader.Name, reader.Value, null, false);
					}
					reader.MoveToElement();
				}

				if (!reader.IsEmptyElement)
					while (reader.Read())
					{
						if (reader.NodeType == XmlNodeType.EndElement)
							break;

						if (reader.NodeType == XmlNodeType.Element)
						{
							switch(reader.Name)
							{
								case "c:val":
						this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_val>(ref val, reader);
								break;
								default:
									AppendDefaultNodeList(reader, null);
									break;
							}
						}
					}

				return true;
			}
		}

		/// <summary>
		/// Wraps a series value; only the c:numRef child is typed.
		/// </summary>
		internal class CT_val : XlsxBase
		{
			internal CT_numRef numRef;

			public CT_val()
			{
			}

			public CT_val(XmlReader reader, XlsxBase parent)
			{
				SetParent(parent);

				GetElementData(reader);
			}

			internal override bool GetElementData(XmlReader reader)
			{
				SetOriginalNodeName(reader);
				if (reader.HasAttributes)
				{
					for (int i = 0, dm_l0 = reader.AttributeCount; i < dm_l0; ++i)
					{
						reader.MoveToAttribute(i);
						LearnAttribute(reader.Name, reader.Value, null, false);
					}
					reader.MoveToElement();
				}

				if (!reader.IsEmptyElement)
					while (reader.Read())
					{
						if (reader.NodeType == XmlNodeType.EndElement)
							break;

						if (reader.NodeType == XmlNodeType.Element)
						{
							switch(reader.Name)
							{
								case "c:numRef":
						this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_numRef>(ref numRef, reader);
								break;
								default:
									AppendDefaultNodeList(reader, null);
									break;
							}
						}
					}

				return true;
			}
		}

		/// <summary>
		/// Number reference element. Its c:f child ends the chain that starts at CT_barChart and is
		/// its only typed member.
		/// </summary>
		internal class CT_numRef : XlsxBase
		{
			internal CT_f f;

			public CT_numRef()
			{
			}

			public CT_numRef(XmlReader reader, XlsxBase parent)
			{
				SetParent(parent);

				GetElementData(reader);
			}

			internal override bool GetElementData(XmlReader reader)
			{
				SetOriginalNodeName(reader);
				if (reader.HasAttributes)
				{
					for (int i = 0, dm_l0 = reader.AttributeCount; i < dm_l0; ++i)
					{
						reader.MoveToAttribute(i);
						LearnAttribute(reader.Name, reader.Value, null, false);
					}
					reader.MoveToElement();
				}

				if (!reader.IsEmptyElement)
					while (reader.Read())
					{
						if (reader.NodeType == XmlNodeType.EndElement)
							break;

						if (reader.NodeType == XmlNodeType.Element)
						{
							switch(reader.Name)
							{
								case "c:f":
						this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_f>(ref f, reader);
								break;
								default:
									AppendDefaultNodeList(reader, null);
									break;
							}
						}
					}

				return true;
			}
		}

		/// <summary>
		/// Unlike the classes above, routes one attribute into its own field: uri goes to the
		/// attribute helper, while all other attributes still go to LearnAttribute.
		/// </summary>
		internal class CT_graphicData : XlsxBase
		{
			/// <summary>
			/// Filled by the attribute helper from the uri attribute; stays null when the element
			/// has none.
			/// </summary>
			internal XlsxBaseAttr uri;

			public CT_graphicData()
			{
			}

			public CT_graphicData(XmlReader reader, XlsxBase parent)
			{
				SetParent(parent);

				GetElementData(reader);
			}

			internal override bool GetElementData(XmlReader reader)
			{
				SetOriginalNodeName(reader);
				if (reader.HasAttributes)
				{
					for (int i = 0, dm_l0 = reader.AttributeCount; i < dm_l0; ++i)
					{
						reader.MoveToAttribute(i);
						// The switch runs while the reader is on the attribute, so reader.Name is
						// the attribute name, matched without a prefix.
						switch(reader.Name)
						{
							case "uri":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref uri, reader);
							break;
							default:
								LearnAttribute(reader.Name, reader.Value, null, false);
								break;
						}
					}
					reader.MoveToElement();
				}

				if (!reader.IsEmptyElement)
					while (reader.Read())
					{
						if (reader.NodeType == XmlNodeType.EndElement)
							break;

						if (reader.NodeType == XmlNodeType.Element)
						{
							switch(reader.Name)
							{
								case "c:chart":
						// The array helper takes no field reference, so chart children are not
						// held in any field of this class. Each c:chart start tag leads to one
						// helper call.
						this.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_chart>(reader);
								break;
								default:
									AppendDefaultNodeList(reader, null);
									break;
							}
						}
					}

				return true;
			}
		}

		/// <summary>
		/// Graphic element with no typed fields. Its a:graphicData children are gathered through
		/// the array helper.
		/// </summary>
		internal class CT_graphic : XlsxBase
		{

			public CT_graphic()
			{
			}

			public CT_graphic(XmlReader reader, XlsxBase parent)
			{
				SetParent(parent);

				GetElementData(reader);
			}

			/// <summary>
			/// Has no references of its own to drop, so it only forwards to the base dispose.
			/// </summary>
			protected override void Dispose(bool disposing)
			{
				if (!disposed)
				{
				}
        base.Dispose(disposing);
			}

			internal override bool GetElementData(XmlReader reader)
			{
				SetOriginalNodeName(reader);
				if (reader.HasAttributes)
				{
					for (int i = 0, dm_l0 = reader.AttributeCount; i < dm_l0; ++i)
					{
						reader.MoveToAttribute(i);
						LearnAttribute(reader.Name, reader.Value, null, false);
					}
					reader.MoveToElement();
				}

				if (!reader.IsEmptyElement)
					while (reader.Read())
					{
						if (reader.NodeType == XmlNodeType.EndElement)
							break;

						if (reader.NodeType == XmlNodeType.Element)
						{
							switch(reader.Name)
							{
								case "a:graphicData":
						// Uses the array form, as CT_graphicData does for charts, so every
						// a:graphicData child gets its own helper call.
						this.GET_ELEMNTDATA_MACRO_CHILD_ARRAY<CT_graphicData>(reader);
								break;
								default:
									AppendDefaultNodeList(reader, null);
									break;
							}
						}
					}

				return true;
			}
		}

		/// <summary>
		/// Element with a single typed attribute, val. CT_schemeClr reuses it for four different
		/// colour modifier children.
		/// </summary>
		internal class CT_shade : XlsxBase
		{
			internal XlsxBaseAttr val;

			public CT_shade()
			{
			}

			public CT_shade(XmlReader reader, XlsxBase parent)
			{
				SetParent(parent);

				GetElementData(reader);
			}

			/// <summary>
			/// Has no child loop; it returns with the reader still on the element after the
			/// attributes are read.
			/// </summary>
			internal override bool GetElementData(XmlReader reader)
			{
				SetOriginalNodeName(reader);
				if (reader.HasAttributes)
				{
					for (int i = 0, dm_l0 = reader.AttributeCount; i < dm_l0; ++i)
					{
						reader.MoveToAttribute(i);
						switch(reader.Name)
						{
							case "val":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref val, reader);
							break;
							default:
								LearnAttribute(reader.Name, reader.Value, null, false);
								break;
						}
					}
					reader.MoveToElement();
				}

				return true;
			}
		}

		/// <summary>
		/// Scheme colour with a val attribute and up to four modifier children, each stored as a
		/// CT_shade.
		/// </summary>
		internal class CT_schemeClr : XlsxBase
		{
			internal XlsxBaseAttr val;
			internal CT_shade shade;
			/// <summary>
			/// alpha, lumMod and lumOff share the CT_shade type with shade because each of them is
			/// read only for a val attribute.
			/// </summary>
			internal CT_shade alpha;
			internal CT_shade lumMod;
			internal CT_shade lumOff;

			public CT_schemeClr()
			{
			}

			public CT_schemeClr(XmlReader reader, XlsxBase parent)
			{
				SetParent(parent);

				GetElementData(reader);
			}

			/// <summary>
			/// When disposing, drops the four modifier references. base.Dispose runs in every case,
			/// after the fields are cleared.
			/// </summary>
			protected override void Dispose(bool disposing)
			{
				if (!disposed)
				{
				if (disposing)
				{
					shade = null;
					alpha = null;
					lumMod = null;
					lumOff = null;
					}
				}
        base.Dispose(disposing);
			}

			internal override bool GetElementData(XmlReader reader)
			{
				SetOriginalNodeName(reader);
				if (reader.HasAttributes)
				{
					for (int i = 0, dm_l0 = reader.AttributeCount; i < dm_l0; ++i)
					{
						reader.MoveToAttribute(i);
						switch(reader.Name)
						{
							case "val":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref val, reader);
							break;
							default:
								LearnAttribute(reader.Name, reader.Value, null, false);
								break;
						}
					}
					reader.MoveToElement();
				}

				if (!reader.IsEmptyElement)
					while (reader.Read())
					{
						if (reader.NodeType == XmlNodeType.EndElement)
							break;

						if (reader.NodeType == XmlNodeType.Element)
						{
							switch(reader.Name)
							{
								// Each modifier has its own case. The element name alone decides
								// which field the helper fills.
								case "a:shade":
						this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_shade>(ref shade, reader);
								break;
								case "a:alpha":
						this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_shade>(ref alpha, reader);
								break;
								case "a:lumMod":
						this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_shade>(ref lumMod, reader);
								break;
								case "a:lumOff":
						this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_shade>(ref lumOff, reader);
								break;
								default:
									AppendDefaultNodeList(reader, null);
									break;
							}
						}
					}

				return true;
			}

			/// <summary>
			/// Builds a new modifier child in memory instead of from XML. The node gets this
			/// element as parent under tagName, is registered through AppendDefaultNodeList with no
			/// reader, and gets an empty val. The returned node is not assigned to shade, alpha,
			/// lumMod or lumOff, so a caller that needs the typed field must store it there.
			/// </summary>
			internal CT_shade CreateShade(string tagName)
			{
				CT_shade tmp = new CT_shade();
				// val is created before anything else because LearnAttribute below is given this
				// object itself, together with a null value.
				tmp.val = new XlsxBaseAttr();
				tmp.SetParent(this, tagName);
				AppendDefaultNodeList(null, tmp);
				tmp.val.value = "";
				// Uses the three-argument form with a null value and the attribute object. The
				// parsing paths instead pass the reader's name and value with a null object and
				// false.
				tmp.LearnAttribute("val", null, tmp.val);
				// Called on this colour element, not on the new child, once the child is fully set
				// up.
				SetModify();
				return tmp;
			}
		}

		/// <summary>
		/// Bevel settings held only in the prst, w and h attributes. The same type serves both
		/// a:bevelB and a:bevelT in CT_sp3d.
		/// </summary>
		internal class CT_bevelB : XlsxBase
		{
			internal XlsxBaseAttr prst;
			internal XlsxBaseAttr w;
			internal XlsxBaseAttr h;

			public CT_bevelB()
			{
			}

			public CT_bevelB(XmlReader reader, XlsxBase parent)
			{
				SetParent(parent);

				GetElementData(reader);
			}

			/// <summary>
			/// Attribute order in the document does not matter: each name is matched on its own,
			/// wherever it appears.
			/// </summary>
			internal override bool GetElementData(XmlReader reader)
			{
				SetOriginalNodeName(reader);
				if (reader.HasAttributes)
				{
					for (int i = 0, dm_l0 = reader.AttributeCount; i < dm_l0; ++i)
					{
						reader.MoveToAttribute(i);
						switch(reader.Name)
						{
							case "w":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref w, reader);
							break;
							case "h":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref h, reader);
							break;
							case "prst":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref prst, reader);
							break;
							default:
								LearnAttribute(reader.Name, reader.Value, null, false);
								break;
						}
					}
					reader.MoveToElement();
				}

				return true;
			}
		}

		/// <summary>
		/// Backdrop element with no typed members.
		/// </summary>
		internal class CT_backdrop : XlsxBase
		{

			public CT_backdrop()
			{
			}

			public CT_backdrop(XmlReader reader, XlsxBase parent)
			{
				SetParent(parent);

				GetElementData(reader);
			}

			protected override void Dispose(bool disposing)
			{
				if (!disposed)
				{
				}
        base.Dispose(disposing);
			}

			internal override bool GetElementData(XmlReader reader)
			{
				SetOriginalNodeName(reader);
				if (reader.HasAttributes)
				{
					LearnAttribute(reader.Name, reader.Value, null, false);
					reader.MoveToElement();
				}

				if (!reader.IsEmptyElement)
					while (reader.Read())
					{
						if (reader.NodeType == XmlNodeType.EndElement)
							break;

						if (reader.NodeType == XmlNodeType.Element)
						{
							// Every start tag inside the backdrop is passed on without a switch,
							// so no child gets a typed field.
							AppendDefaultNodeList(reader, null);
						}
					}

				return true;
			}
		}

		/// <summary>
		/// Rotation held in the lat, lon and rev attributes, with no children read. CT_lightRig and
		/// CT_camera both use it for their a:rot child.
		/// </summary>
		internal class CT_rot : XlsxBase
		{
			internal XlsxBaseAttr lat;
			internal XlsxBaseAttr lon;
			internal XlsxBaseAttr rev;

			public CT_rot()
			{
			}

			public CT_rot(XmlReader reader, XlsxBase parent)
			{
				SetParent(parent);

				GetElementData(reader);
			}

			internal override bool GetElementData(XmlReader reader)
			{
				SetOriginalNodeName(reader);
				if (reader.HasAttributes)
				{
					for (int i = 0, dm_l0 = reader.AttributeCount; i < dm_l0; ++i)
					{
						reader.MoveToAttribute(i);
						switch(reader.Name)
						{
							case "lat":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref lat, reader);
							break;
							case "lon":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref lon, reader);
							break;
							case "rev":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref rev, reader);
							break;
							default:
								LearnAttribute(reader.Name, reader.Value, null, false);
								break;
						}
					}
					reader.MoveToElement();
				}

				return true;
			}
		}

		/// <summary>
		/// Light rig with dir and rig attributes and an optional a:rot child.
		/// </summary>
		internal class CT_lightRig : XlsxBase
		{
			internal XlsxBaseAttr dir;
			internal XlsxBaseAttr rig;
			internal CT_rot rot;

			public CT_lightRig()
			{
			}

			public CT_lightRig(XmlReader reader, XlsxBase parent)
			{
				SetParent(parent);

				GetElementData(reader);
			}

			/// <summary>
			/// Clears only rot; the attribute fields are left as they are.
			/// </summary>
			protected override void Dispose(bool disposing)
			{
				if (!disposed)
				{
				if (disposing)
				{
					rot = null;
					}
				}
        base.Dispose(disposing);
			}

			internal override bool GetElementData(XmlReader reader)
			{
				SetOriginalNodeName(reader);
				if (reader.HasAttributes)
				{
					for (int i = 0, dm_l0 = reader.AttributeCount; i < dm_l0; ++i)
					{
						reader.MoveToAttribute(i);
						switch(reader.Name)
						{
							case "dir":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref dir, reader);
							break;
							case "rig":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref rig, reader);
							break;
							default:
								LearnAttribute(reader.Name, reader.Value, null, false);
								break;
						}
					}
					reader.MoveToElement();
				}

				if (!reader.IsEmptyElement)
					while (reader.Read())
					{
						if (reader.NodeType == XmlNodeType.EndElement)
							break;

						if (reader.NodeType == XmlNodeType.Element)
						{
							switch(reader.Name)
							{
								case "a:rot":
						this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_rot>(ref rot, reader);
								break;
								default:
									AppendDefaultNodeList(reader, null);
									break;
							}
						}
					}

				return true;
			}
		}

		/// <summary>
		/// Camera element with fov, prst and zoom attributes plus an optional a:rot child, parsed
		/// the same way as CT_lightRig.
		/// </summary>
		internal class CT_camera : XlsxBase
		{
			internal XlsxBaseAttr fov;
			internal XlsxBaseAttr prst;
			internal XlsxBaseAttr zoom;
			internal CT_rot rot;

			public CT_camera()
			{
			}

			public CT_camera(XmlReader reader, XlsxBase parent)
			{
				SetParent(parent);

				GetElementData(reader);
			}

			protected override void Dispose(bool disposing)
			{
				if (!disposed)
				{
				if (disposing)
				{
					rot = null;
					}
				}
        base.Dispose(disposing);
			}

			internal override bool GetElementData(XmlReader reader)
			{
				SetOriginalNodeName(reader);
				if (reader.HasAttributes)
				{
					for (int i = 0, dm_l0 = reader.AttributeCount; i < dm_l0; ++i)
					{
						reader.MoveToAttribute(i);
						switch(reader.Name)
						{
							case "fov":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref fov, reader);
							break;
							case "prst":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref prst, reader);
							break;
							case "zoom":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref zoom, reader);
							break;
							default:
								LearnAttribute(reader.Name, reader.Value, null, false);
								break;
						}
					}
					reader.MoveToElement();
				}

				if (!reader.IsEmptyElement)
					while (reader.Read())
					{
						if (reader.NodeType == XmlNodeType.EndElement)
							break;

						if (reader.NodeType == XmlNodeType.Element)
						{
							switch(reader.Name)
							{
								case "a:rot":
						this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_rot>(ref rot, reader);
								break;
								default:
									AppendDefaultNodeList(reader, null);
									break;
							}
						}
					}

				return true;
			}
		}

		/// <summary>
		/// Extent element whose cx and cy attributes are its only typed data; no children are read.
		/// </summary>
		internal class CT_ext : XlsxBase
		{
			internal XlsxBaseAttr cx;
			internal XlsxBaseAttr cy;

			public CT_ext()
			{
			}

			public CT_ext(XmlReader reader, XlsxBase parent)
			{
				SetParent(parent);

				GetElementData(reader);
			}

			internal override bool GetElementData(XmlReader reader)
			{
				SetOriginalNodeName(reader);
				if (reader.HasAttributes)
				{
					for (int i = 0, dm_l0 = reader.AttributeCount; i < dm_l0; ++i)
					{
						reader.MoveToAttribute(i);
						switch(reader.Name)
						{
							case "cx":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref cx, reader);
							break;
							case "cy":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref cy, reader);
							break;
							default:
								LearnAttribute(reader.Name, reader.Value, null, false);
								break;
						}
					}
					reader.MoveToElement();
				}

				return true;
			}
		}

		/// <summary>
		/// Keeps the spid attribute in a field. Other attributes go to LearnAttribute and no
		/// children are read.
		/// </summary>
		internal class CT_compatExt : XlsxBase
		{
			internal XlsxBaseAttr spid;

			public CT_compatExt()
			{
			}

			public CT_compatExt(XmlReader reader, XlsxBase parent)
			{
				SetParent(parent);

				GetElementData(reader);
			}

			internal override bool GetElementData(XmlReader reader)
			{
				SetOriginalNodeName(reader);
				if (reader.HasAttributes)
				{
					for (int i = 0, dm_l0 = reader.AttributeCount; i < dm_l0; ++i)
					{
						reader.MoveToAttribute(i);
						switch(reader.Name)
						{
							case "spid":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref spid, reader);
							break;
							default:
								LearnAttribute(reader.Name, reader.Value, null, false);
								break;
						}
					}
					reader.MoveToElement();
				}

				return true;
			}
		}

		/// <summary>
		/// 3D shape settings: three typed attributes plus a:bevelB and a:bevelT children.
		/// </summary>
		internal class CT_sp3d : XlsxBase
		{
			internal XlsxBaseAttr contourW;
			internal XlsxBaseAttr extrusionH;
			internal XlsxBaseAttr prstMaterial;
			internal CT_bevelB bevelB;
			internal CT_bevelB bevelT;

			public CT_sp3d()
			{
			}

			public CT_sp3d(XmlReader reader, XlsxBase parent)
			{
				SetParent(parent);

				GetElementData(reader);
			}

			protected override void Dispose(bool disposing)
			{
				if (!disposed)
				{
				if (disposing)
				{
					bevelB = null;
					bevelT = null;
					}
				}
        base.Dispose(disposing);
			}

			internal override bool GetElementData(XmlReader reader)
			{
				SetOriginalNodeName(reader);
				if (reader.HasAttributes)
				{
					for (int i = 0, dm_l0 = reader.AttributeCount; i < dm_l0; ++i)
					{
						reader.MoveToAttribute(i);
						switch(reader.Name)
						{
							case "contourW":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref contourW, reader);
							break;
							case "extrusionH":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref extrusionH, reader);
							break;
							case "prstMaterial":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref prstMaterial, reader);
							break;
							default:
								LearnAttribute(reader.Name, reader.Value, null, false);
								break;
						}
					}
					reader.MoveToElement();
				}

				if (!reader.IsEmptyElement)
					while (reader.Read())
					{
						if (reader.NodeType == XmlNodeType.EndElement)
							break;

						if (reader.NodeType == XmlNodeType.Element)
						{
							switch(reader.Name)
							{
								case "a:bevelB":
						// Both bevels are parsed as CT_bevelB; only the case decides whether
						// bevelB or bevelT is filled.
						this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_bevelB>(ref bevelB, reader);
								break;
								case "a:bevelT":
						this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_bevelB>(ref bevelT, reader);
								break;
								default:
									AppendDefaultNodeList(reader, null);
									break;
							}
						}
					}

				return true;
			}
		}

		/// <summary>
		/// 3D scene element with no typed attributes and four optional children: backdrop, camera,
		/// ext and lightRig.
		/// </summary>
		internal class CT_scene3d : XlsxBase
		{
			internal CT_backdrop backdrop;
			internal CT_camera camera;
			internal CT_ext ext;
			internal CT_lightRig lightRig;

			public CT_scene3d()
			{
			}

			public CT_scene3d(XmlReader reader, XlsxBase parent)
			{
				SetParent(parent);

				GetElementData(reader);
			}

			/// <summary>
			/// Drops all four child references when disposing, before the base dispose runs.
			/// </summary>
			protected override void Dispose(bool disposing)
			{
				if (!disposed)
				{
				if (disposing)
				{
					backdrop = null;
					camera = null;
					ext = null;
					lightRig = null;
					}
				}
        base.Dispose(disposing);
			}

			internal override bool GetElementData(XmlReader reader)
			{
				SetOriginalNodeName(reader);
				if (reader.HasAttributes)
				{
					for (int i = 0, dm_l0 = reader.AttributeCount; i < dm_l0; ++i)
					{
						reader.MoveToAttribute(i);
						LearnAttribute(reader.Name, reader.Value, null, false);
					}
					reader.MoveToElement();
				}

				if (!reader.IsEmptyElement)
					while (reader.Read())
					{
						if (reader.NodeType == XmlNodeType.EndElement)
							break;

						if (reader.NodeType == XmlNodeType.Element)
						{
							switch(reader.Name)
							{
								case "a:backdrop":
						this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_backdrop>(ref backdrop, reader);
								break;
								case "a:camera":
						this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_camera>(ref camera, reader);
								break;
								case "a:ext":
						this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_ext>(ref ext, reader);
								break;
								case "a:lightRig":
						this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_lightRig>(ref lightRig, reader);
								break;
								default:
									AppendDefaultNodeList(reader, null);
									break;
							}
						}
					}

				return true;
			}
		}

		/// <summary>
		/// Text body properties. Nineteen attributes each go to their own field, and the a:scene3d
		/// and a:sp3d children lead into the 3D classes above.
		/// </summary>
		internal class CT_bodyPr : XlsxBase
		{
			internal XlsxBaseAttr anchor;
			internal XlsxBaseAttr anchorCtr;
			internal XlsxBaseAttr bIns;
			internal XlsxBaseAttr compatLnSpc;
			internal XlsxBaseAttr forceAA;
			internal XlsxBaseAttr fromWordArt;
			internal XlsxBaseAttr horzOverflow;
			internal XlsxBaseAttr lIns;
			internal XlsxBaseAttr numCol;
			internal XlsxBaseAttr rIns;
			/// <summary>
			/// rot here is a plain attribute, unlike the CT_rot child elements of the camera and
			/// light rig.
			/// </summary>
			internal XlsxBaseAttr rot;
			internal XlsxBaseAttr rtlCol;
			internal XlsxBaseAttr spcCol;
			internal XlsxBaseAttr spcFirstLastPara;
			internal XlsxBaseAttr tIns;
			internal XlsxBaseAttr upright;
			internal XlsxBaseAttr vert;
			internal XlsxBaseAttr vertOverflow;
			internal XlsxBaseAttr wrap;
			internal CT_sp3d sp3d;
			internal CT_scene3d scene3d;

			public CT_bodyPr()
			{
			}

			public CT_bodyPr(XmlReader reader, XlsxBase parent)
			{
				SetParent(parent);

				GetElementData(reader);
			}

			/// <summary>
			/// Clears the two 3D children; the nineteen attribute fields are left set.
			/// </summary>
			protected override void Dispose(bool disposing)
			{
				if (!disposed)
				{
				if (disposing)
				{
					sp3d = null;
					scene3d = null;
					}
				}
        base.Dispose(disposing);
			}

			internal override bool GetElementData(XmlReader reader)
			{
				SetOriginalNodeName(reader);
				if (reader.HasAttributes)
				{
					for (int i = 0, dm_l0 = reader.AttributeCount; i < dm_l0; ++i)
					{
						reader.MoveToAttribute(i);
						// The case order differs from the field order, but each name maps to
						// exactly one field, so the order has no effect.
						switch(reader.Name)
						{
							case "anchor":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref anchor, reader);
							break;
							case "anchorCtr":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref anchorCtr, reader);
							break;
							case "wrap":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref wrap, reader);
							break;
							case "bIns":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref bIns, reader);
							break;
							case "lIns":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref lIns, reader);
							break;
							case "rIns":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref rIns, reader);
							break;
							case "tIns":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref tIns, reader);
							break;
							case "rtlCol":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref rtlCol, reader);
							break;
							case "rot":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref rot, reader);
							break;
							case "vert":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref vert, reader);
							break;
							case "compatLnSpc":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref compatLnSpc, reader);
							break;
							case "forceAA":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref forceAA, reader);
							break;
							case "fromWordArt":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref fromWordArt, reader);
							break;
							case "horzOverflow":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref horzOverflow, reader);
							break;
							case "numCol":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref numCol, reader);
							break;
							case "spcCol":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref spcCol, reader);
							break;
							case "spcFirstLastPara":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref spcFirstLastPara, reader);
							break;
							case "upright":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref upright, reader);
							break;
							case "vertOverflow":
                    GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref vertOverflow, reader);
							break;
							default:
								LearnAttribute(reader.Name, reader.Value, null, false);
								break;
						}
					}
					reader.MoveToElement();
				}

				if (!reader.IsEmptyElement)
					while (reader.Read())
					{
						if (reader.NodeType == XmlNodeType.EndElement)
							break;

						if (reader.NodeType == XmlNodeType.Element)
						{
							switch(reader.Name)
							{
								// scene3d and sp3d are each kept in one field, and each opens a
								// further typed subtree.
								case "a:scene3d":
						this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_scene3d>(ref scene3d, reader);
								break;
								case "a:sp3d":
						this.GET_ELEMNTDATA_MACRO_CHILD_NODE<CT_sp3d>(ref sp3d, reader);
								break;
								default:
									AppendDefaultNodeList(reader, null);
									break;
							}
						}
					}

				return true;
			}
		}
}
