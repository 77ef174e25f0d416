/*
 * Holds the identity of one cell format record: the numFmt, font, fill, border and style-xf
 * indexes, the apply bits, and nested alignment and protection keys. Compare gives an order over
 * all of these, so keys can be sorted and searched. CopyTo copies one key's values into another
 * existing key.
 */
namespace JalvoRia.Xlsx
{
	/// <summary>
	/// セル書式(xf)の検索キー
	/// </summary>
	internal class XFKey
	{
		// ApplyFlags のビット
		//	0x01:applyAlignment 0x02:applyBorder 0x04:applyFill
		//	0x08:applyFont 0x10:applyNumberFormat 0x20:applyProtection
		internal int ApplyFlags;
		internal int numFmtId;
		internal int fontId;
		internal int fillId;
		internal int borderId;
		internal int xfId;
		internal AlignmentKey alignmentKey = new AlignmentKey();
		internal ProtectionKey protectionKey = new ProtectionKey();

		/// <summary>
		/// Compares field by field and returns at the first difference, checking ApplyFlags after
		/// the five ids. For example, numFmtId 5 against 3 returns 2, so the first key sorts after
		/// the second. The result is zero only when every field and both nested keys match.
		/// </summary>
		internal static int Compare(XFKey item1, XFKey item2)
		{
			int result;
			if ((result = item1.numFmtId - item2.numFmtId) != 0)
			{ return result;}
			if ((result = item1.fontId - item2.fontId) != 0)
			{ return result;}
			if ((result = item1.fillId - item2.fillId) != 0)
			{ return result;}
			if ((result = item1.borderId - item2.borderId) != 0)
			{ return result;}
			if ((result = item1.xfId - item2.xfId) != 0)
			{ return result;}
			if ((result = item1.ApplyFlags - item2.ApplyFlags) != 0)
			{ return result;}
			if ((result = AlignmentKey.Compare(item1.alignmentKey, item2.alignmentKey)) != 0)
			{ return result;}
			return ProtectionKey.Compare(item1.protectionKey, item2.protectionKey);
		}

		/// <summary>
		/// A null target is left alone and nothing is copied. The nested keys are copied through
		/// their own CopyTo.
		/// </summary>
		internal void CopyTo(ref XFKey s)
		{
			if (s == null)
			{ return;}
			s.ApplyFlags = this.ApplyFlags;
			s.numFmtId = this.numFmtId;
			s.fontId = this.fontId;
			s.fillId = this.fillId;
			s.borderId = this.borderId;
			s.xfId = this.xfId;
			this.alignmentKey.CopyTo(ref s.alignmentKey);
			this.protectionKey.CopyTo(ref s.protectionKey);
		}
	}
}
