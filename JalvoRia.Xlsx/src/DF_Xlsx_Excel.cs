/*
 * Alignment and protection attribute sets that can be ordered and duplicated. Each Compare checks
 * the fields one by one in a fixed order and returns the first nonzero difference, or 0 when all
 * fields match, so the result can drive a sort or find duplicates. Unlike the drawing classes,
 * CopyTo here writes this object's values into its argument.
 */
namespace JalvoRia.Xlsx{
    internal class AlignmentKey {
        internal int horizontal;

        internal int indent;

        internal int justifyLastLine;

        internal int mergeCell;

        internal int readingOrder;

        internal int relativeIndent;

        internal int shrinkToFit;

        internal int textRotation;

        internal int vertical;

        internal int wrapText;

        /// <summary>
        /// Orders keys field by field in the order written. Example: horizontal 1 against 1 and
        /// indent 2 against 5 gives -3, and no later field is looked at. Both arguments must be
        /// non-null.
        /// </summary>
        internal static int Compare(AlignmentKey item1, AlignmentKey item2) {
            int result;
            if ((result = item1.horizontal - item2.horizontal) != 0) {
                return result;
            }
            if ((result = item1.indent - item2.indent) != 0) {
                return result;
            }
            if ((result = item1.justifyLastLine - item2.justifyLastLine) != 0) {
                return result;
            }
            if ((result = item1.mergeCell - item2.mergeCell) != 0) {
                return result;
            }
            if ((result = item1.readingOrder - item2.readingOrder) != 0) {
                return result;
            }
            if ((result = item1.relativeIndent - item2.relativeIndent) != 0) {
                return result;
            }
            if ((result = item1.shrinkToFit - item2.shrinkToFit) != 0) {
                return result;
            }
            if ((result = item1.textRotation - item2.textRotation) != 0) {
                return result;
            }
            if ((result = item1.vertical - item2.vertical) != 0) {
                return result;
            }
            if ((result = item1.wrapText - item2.wrapText) != 0) {
                return result;
            }
            return result;
        }
        /// <summary>
        /// Overwrites every field of s with this object's values, and does nothing when s is null.
        /// s itself is never reassigned, so the caller's reference stays the same.
        /// </summary>
        internal void CopyTo(ref AlignmentKey s) {
            if (s == null) {
                return;
            }
            s.horizontal = this.horizontal;
            s.indent = this.indent;
            s.justifyLastLine = this.justifyLastLine;
            s.mergeCell = this.mergeCell;
            s.readingOrder = this.readingOrder;
            s.relativeIndent = this.relativeIndent;
            s.shrinkToFit = this.shrinkToFit;
            s.textRotation = this.textRotation;
            s.vertical = this.vertical;
            s.wrapText = this.wrapText;
        }
    }
    internal class ProtectionKey {
        internal int hidden;

        internal int valid;

        /// <summary>
        /// locked is compared first even though it is declared last, then hidden, then valid.
        /// </summary>
        internal static int Compare(ProtectionKey item1, ProtectionKey item2) {
            int result;
            if ((result = item1.locked - item2.locked) != 0) {
                return result;
            }
            if ((result = item1.hidden - item2.hidden) != 0) {
                return result;
            }
            if ((result = item1.valid - item2.valid) != 0) {
                return result;
            }
            return result;
        }
        internal void CopyTo(ref ProtectionKey s) {
            if (s == null) {
                return;
            }
            s.locked = this.locked;
            s.hidden = this.hidden;
            s.valid = this.valid;
        }
        /// <summary>
        /// Starts at 1, while hidden and valid start at 0, so two new keys compare equal.
        /// </summary>
        internal int locked = 1;
    }
}
