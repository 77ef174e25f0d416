/*
 * Holds one colour as several optional parts (indexed, auto, rgb, theme and tint), with validFlgs
 * recording which parts have been set. Each Set_ method stores its value and turns on its own bit.
 * Compare gives an ordering and CopyTo copies the fields, so colours can be used as comparable
 * keys.
 */
using System;

namespace JalvoRia.Xlsx{
    internal class ColorDefine {
        internal const int DEF_CorderValid_indexed = 0x00000001;
        internal const int DEF_CorderValid_auto = 0x00000002;
        internal const int DEF_CorderValid_rgb = 0x00000004;
        internal const int DEF_CorderValid_theme = 0x00000008;
        internal const int DEF_CorderValid_tint = 0x00000010;
        /// <summary>
        /// The KEY_VALID_ names are aliases with the same bit values as the DEF_CorderValid_ names.
        /// </summary>
        internal const int KEY_VALID_indexed = DEF_CorderValid_indexed;
        internal const int KEY_VALID_auto = DEF_CorderValid_auto;
        internal const int KEY_VALID_rgb = DEF_CorderValid_rgb;
        internal const int KEY_VALID_theme = DEF_CorderValid_theme;
        internal const int KEY_VALID_tint = DEF_CorderValid_tint;
        internal UInt32 validFlgs;
        internal UInt32 indexed;
        internal bool _auto;             //Indicates that the IcvFore/IcvBack value provided is the default system color for the fill foreground.
        internal UInt32 rgb;
        internal UInt32 theme;
        internal double tint;

        internal void Set_indexed(UInt32 param) { this.validFlgs |= DEF_CorderValid_indexed; this.indexed = param; }
        internal void Set_rgb(UInt32 param) { this.validFlgs |= DEF_CorderValid_rgb; this.rgb = param; }
        internal void Set_tint(double param) { this.validFlgs |= DEF_CorderValid_tint; this.tint = param; }
        internal void Set_theme(UInt32 param) { this.validFlgs |= DEF_CorderValid_theme; this.theme = param; }
        /// <summary>
        /// Any nonzero param means auto. The auto bit is set even when param is 0.
        /// </summary>
        internal void Set_auto(UInt32 param) { this.validFlgs |= DEF_CorderValid_auto; this._auto = (param == 0 ? false : true); }
        /// <summary>
        /// Orders by validFlgs first, then by indexed, rgb, theme and tint, and _auto is not
        /// compared. For example, flags 0x04 against 0x08 give -1 before any value is looked at.
        /// </summary>
        internal static int Compare(ColorDefine item1, ColorDefine item2) {
            int i;
            if((i = item1.validFlgs.CompareTo(item2.validFlgs)) != 0) {
                return i;
            }
            if((i = item1.indexed.CompareTo(item2.indexed)) != 0) {
                return i;
            }
            if((i = item1.rgb.CompareTo(item2.rgb)) != 0) {
                return i;
            }
            if((i = item1.theme.CompareTo(item2.theme)) != 0) {
                return i;
            }
            if((i = item1.tint.CompareTo(item2.tint)) != 0) {
                return i;
            }
            return 0;       //same
        }
        /// <summary>
        /// A null target leaves nothing copied. The caller's object is never replaced; only its
        /// fields are overwritten.
        /// </summary>
        internal void CopyTo(ref ColorDefine s) {
            if(s == null) {
                return;
            }
            s._auto = this._auto;
            s.indexed = this.indexed;
            s.rgb = this.rgb;
            s.theme = this.theme;
            s.tint = this.tint;
            s.validFlgs = this.validFlgs;
        }
    }
}
