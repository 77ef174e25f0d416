/*
 * Holds one element attribute as a name and value pair. IsValid tells whether an attribute carries
 * a usable value.
 */
namespace JalvoRia.Xlsx
{
	/*----------------------------------------------------------------------*/
	// 要素の属性（名前と値）
	class XlsxBaseAttr
	{
		internal string name;
		internal string value;

		/*------------------------------------------------------------*/
		// 値を持つ属性か
		internal static bool IsValid(XlsxBaseAttr attr)
		{
			// Returns false for a missing attribute, a null value or an empty value. The name is
			// not checked.
			return attr != null && !string.IsNullOrEmpty(attr.value);
		}
	}
	/*----------------------------------------------------------------------*/
}
