/*
 * Reads a formula element, keeping t, ref and si as fields and its text in nodeValue; other
 * attributes go to LearnAttribute. SetSharedRef turns si and ref into a shared index and a cell
 * range, and when both are present it raises maxSharedIndex on the CT_sheetData three parents up.
 * On write, a modified formulaCtrl is flushed into nodeValue and parsed again.
 */
using System.Xml;

namespace JalvoRia.Xlsx
{
	internal class CT_f:XlsxBase
	{
		#region internal clasee
		internal XlsxBaseAttr		t;
		internal XlsxBaseAttr		reference;
		internal XlsxBaseAttr		si;
		internal XlsxBaseAttr		ca;
		internal XlsxBaseAttr		ce;
		internal XlsxBaseAttr		d;
		internal XlsxBaseAttr		dt2D;
		internal XlsxBaseAttr		dtr;
		internal XlsxBaseAttr		fill;
		internal XlsxBaseAttr		r1;
		internal XlsxBaseAttr		r2;

		internal FormulaCtrl formulaCtrl	= new FormulaCtrl();
		/// <summary>
		/// Shared index parsed from si: -1 when si is absent, but 0 when its text is not a number,
		/// since int.TryParse writes 0 on failure.
		/// </summary>
		internal int 	internalsi	= -1;
		/// <summary>
		/// Range start and end parsed from ref by A1toXYW; rsx stays -1 when ref is absent or fails
		/// to parse, and the maxSharedIndex update checks rsx.
		/// </summary>
		internal int	rsx	= -1;
		internal int	rsy	= -1;
		internal int	rex	= -1;
		internal int	rey = -1;

		public CT_f()
		{
		}
		public CT_f(XmlReader reader, XlsxBase parent)
		{
			SetParent(parent,null);

			GetElementData(reader);
		}
		internal override bool GetElementData(XmlReader reader)
		{
			SetOriginalNodeName(reader);

			int		max;
			if(reader.HasAttributes)
			{
				for(int n=reader.AttributeCount,i=0 ; i < n ; i++)
				{
					reader.MoveToAttribute(i);
					switch(reader.Name)
					{
					case "t":			GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref	t,			reader);	continue;

					case "ref":			GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref	reference,	reader);	continue;

					case "si":			GET_ELEMNTDATA_MACRO_ATTRIBUTES(ref	si,			reader);	continue;
					}
					LearnAttribute(reader.Name,reader.Value,null,false,-1);
				}
				reader.MoveToElement();
			}
			// si attributes
			SetSharedRef();
			// maxSharedIndex only grows, so it ends as the largest si among formulas that also
			// carry a parsable ref; the cast expects this element three levels under sheetData.
			if(internalsi >= 0)
			{
				if(rsx >= 0)
				{
					max	= ((CT_sheetData)(parent.parent.parent)).maxSharedIndex;
					if(max < internalsi)
					{
						((CT_sheetData)(parent.parent.parent)).maxSharedIndex = internalsi;
					}
				}
			}

			if( reader.IsEmptyElement )	return(true);

			while(reader.Read())
			{
				if( reader.NodeType == XmlNodeType.EndElement )	break;
				// Each text or whitespace node overwrites nodeValue, so the last one read before
				// the end tag is kept.
				if( (reader.NodeType == XmlNodeType.Text) ||
					(reader.NodeType == XmlNodeType.Whitespace) ||
					(reader.NodeType == XmlNodeType.SignificantWhitespace))
				{
					nodeValue = reader.Value;
				}
			}
			return(true);
		}
		internal override bool SetElementData(XlsxXml xml,string namespaceURI)
		{
			// FlashString runs first so nodeValue holds the edited formula before LoadCtrlString
			// parses it again.
			if( formulaCtrl.isModify )
			{
				FlashString();
				LoadCtrlString();
			}
			return(true);
		}
		internal void SetSharedRef()
		{
			internalsi		= rsx	= rsy	= rex	= rey	= -1;
			int busyFlagX	= 0;
			int busyFlagY	= 0;

			if(XlsxBaseAttr.IsValid(si))
			{
				int.TryParse(si.value,out internalsi);
			}
			if(XlsxBaseAttr.IsValid(reference))
			{
				if(!XlsxShared.A1toXYW(reference.value,ref rsx,ref rsy,ref rex,ref rey,ref busyFlagX,ref busyFlagY))
				{
					rsx	= -1;
				}
			}
		}
		#endregion

		internal void LoadCtrlString()
		{
			formulaCtrl.AnalysString(nodeValue,((CT_worksheet)parent.parent.parent.parent).xlsxSheetData,null);
		}
		internal void FlashString()
		{
			formulaCtrl.FlashString(ref nodeValue);
		}
		internal bool ChangeCtrlAddress	( int targetSheetId
										, int baseX
										, int	baseY
										, int deleteXCount
										, int deleteYCount
										, int	moveXCount
										, int	moveYCount
										, bool	absoluteChange
										, bool	isChangeRefSheet )
		{
			return(formulaCtrl.ChangeCtrlAddress(targetSheetId,baseX,baseY,deleteXCount,deleteYCount,moveXCount,moveYCount,absoluteChange,isChangeRefSheet));
		}
		internal bool ChangeSheetName(int targetSheetId)
		{
			return(formulaCtrl.ChangeSheetName(targetSheetId));
		}
	}
}
