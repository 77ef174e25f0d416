/*
 * Holds the settings of one DrawingML drawing object as plain mutable records: anchors, transform,
 * fills, outline, 3D scene, text body, shape guides and embedded binary data, all gathered in
 * XlsxDrawValue. The classes that hold nested lists derive from XlsxDisposable, whose Dispose
 * clears the list and sets it to null, so such an object must not be copied from or into after
 * disposal. Each CopyTo copies from its argument into the receiver and returns the receiver. It
 * appends to the receiver's existing list rather than replacing it, and it puts the source's own
 * element objects into that list, so both holders share and can change the same items.
 */
using System;

namespace JalvoRia.Xlsx{
    /// <summary>
    /// Three rotation angles that each start at 0; the camera uses one instance and the light rig
    /// uses another.
    /// </summary>
    internal class XlsxDrawScene3d_rot {
        internal int lat = 0, lon = 0, rev = 0;
    }
    internal class XlsxDrawScene3d {
        internal string camera_prst;
        internal XlsxDrawScene3d_rot camera_rot = new XlsxDrawScene3d_rot();
        internal string lightRig_rig;
        internal string lightRig_dir;
        internal XlsxDrawScene3d_rot lightRig_rot = new XlsxDrawScene3d_rot();
    }
    internal class XlsxDrawSp3d {
        internal int extrusionH, contourW, bevelB_w, bevelB_h, bevelT_w, bevelT_h;
    }
    /// <summary>
    /// Picture fill. Besides the offset, scale, flip and alignment fields, it can carry the picture
    /// bytes in entry, with their length kept separately in size.
    /// </summary>
    internal class XlsxDrawBlipFill {
        internal int tx, ty, sx, sy;
        internal string flip, algn;
        internal string r_embed;
        internal string fileName;
        internal byte [] entry;
        internal UInt32 size;
    }
    internal class XlsxDrawLn {
        internal XlsxDrawSolidFill solidFill = new XlsxDrawSolidFill();
        internal int w;
        /// <summary>
        /// Starts true, unlike XlsxDrawValue.isNoFill, which starts false, so a new outline has
        /// isNoFill set until code clears it.
        /// </summary>
        internal bool isNoFill = true;
        internal int cmpd;
        internal string prstDash;          //a:ST_PresetLineDashVal
        internal string headEnd_type, headEnd_w, headEnd_len;
        internal string tailEnd_type, tailEnd_w, tailEnd_len;
    }
    internal class XlsxDrawGradFillGs {
        internal int pos;
        internal string srgbClr_val;
    }
    /// <summary>
    /// Base of the dispose pattern used by the list-holding classes below. Dispose runs
    /// Dispose(true) and suppresses finalization, and the disposed flag turns every later call into
    /// a no-op. Nothing is released here; subclasses override Dispose(bool) to clear their lists.
    /// </summary>
    internal class XlsxDisposable : IDisposable {
        protected bool disposed;

        public void Dispose() {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) {
            if(!this.disposed) {
                this.disposed = true;
            }
        }
    }
    internal class XlsxDrawGradFill : XlsxDisposable {
        internal int rotWithShape;
        internal bool lin_Valid;
        internal int lin_ang, lin_scaled;
        internal string path;               //shape circle rect
        /// <summary>
        /// Rectangle is a struct, so the assignments in CopyTo copy these values instead of sharing
        /// them.
        /// </summary>
        internal System.Drawing.Rectangle path_fillToRect = new System.Drawing.Rectangle(0, 0, 0, 0);
        internal string flip;               //none x y xy
        internal System.Drawing.Rectangle tileRect = new System.Drawing.Rectangle(0, 0, 0, 0);
        internal System.Collections.Generic.List<XlsxDrawGradFillGs> gsLst = new System.Collections.Generic.List<XlsxDrawGradFillGs>();

        /// <summary>
        /// Only a call with disposing set to true clears and drops the stop list. Afterwards gsLst
        /// is null, and CopyTo with this object on either side would throw a
        /// NullReferenceException.
        /// </summary>
        protected override void Dispose(bool disposing) {
            if(!this.disposed) {
                if(disposing) {
                    this.gsLst.Clear();
                    this.gsLst = null;
                }
                this.disposed = true;
            }
        }
        /// <summary>
        /// Appends the source's stops, then overwrites the scalar fields. The XlsxDrawGradFillGs
        /// created in the loop is replaced at once by the source's element, so the stops are
        /// shared, not duplicated. Example: a target holding 1 stop and a source holding 2 leave
        /// the target with 3 stops, and the last two are the same objects as in the source.
        /// </summary>
        internal XlsxDrawGradFill CopyTo(XlsxDrawGradFill s) {
            XlsxDrawGradFillGs item;
            int cnt = s.gsLst.Count;

            for(int i = 0; i < cnt; i++) {
                item = new XlsxDrawGradFillGs();
                item = s.gsLst[i];
                this.gsLst.Add(item);
            }
            this.rotWithShape = s.rotWithShape;
            this.lin_Valid = s.lin_Valid;
            this.lin_ang = s.lin_ang;
            this.lin_scaled = s.lin_scaled;
            this.path = s.path;
            this.path_fillToRect = s.path_fillToRect;
            this.flip = s.flip;
            this.tileRect = s.tileRect;
            return this;
        }
    }
    internal class XlsxDrawTxBody_font {
        internal string typeface;
        internal int charset = -1;
        internal int pitchFamily = -1;
    }
    internal class XlsxDrawTxBody_r {
        internal string t;
        internal string u;
        internal string align;
        internal int sz;
        internal int i, b;
        internal XlsxDrawTxBody_font latin = new XlsxDrawTxBody_font();
        internal XlsxDrawTxBody_font ea = new XlsxDrawTxBody_font();
        internal XlsxDrawSolidFill rPr_solidFill = new XlsxDrawSolidFill();
    }
    internal class XlsxDrawTxBody_p : XlsxDisposable {
        internal string pPr_algn;
        internal System.Collections.Generic.List<XlsxDrawTxBody_r> rs = new System.Collections.Generic.List<XlsxDrawTxBody_r>();

        protected override void Dispose(bool disposing) {
            if(!this.disposed) {
                if(disposing) {
                    this.rs.Clear();
                    this.rs = null;
                }
                this.disposed = true;
            }
        }
        /// <summary>
        /// Appends the source's runs by reference, as XlsxDrawGradFill.CopyTo does with its stops,
        /// then copies the paragraph alignment.
        /// </summary>
        internal XlsxDrawTxBody_p CopyTo(XlsxDrawTxBody_p s) {
            XlsxDrawTxBody_r itemD;
            int cnt = s.rs.Count;

            for(int i = 0; i < cnt; i++) {
                itemD = new XlsxDrawTxBody_r();
                itemD = s.rs[i];
                this.rs.Add(itemD);
            }
        this.pPr_algn = s.pPr_algn;
            return this;
        }
    }
    internal class XlsxDrawTxBody : XlsxDisposable {
        internal int wrap;                                  //ST_TextWrappingType
        internal int rtlCol;                                //0    LtoR
        internal int anchor;                                //ST_TextAnchoringType
        internal int anchorCtr;
        internal int vert;                                  //ST_TextVerticalType

        /// <summary>
        /// Left and right insets start equal, as do top and bottom; CopyTo copies all four.
        /// </summary>
        internal int lIns = 0x00015F90, tIns = 0x0000B6C0, rIns = 0x00015F90, bIns = 0x0000B6C0;     //left…right, top…bottom
        internal System.Collections.Generic.List<XlsxDrawTxBody_p> ps = new System.Collections.Generic.List<XlsxDrawTxBody_p>();

        /// <summary>
        /// A run held outside ps. CopyTo leaves the receiver's own instance as it is.
        /// </summary>
        internal XlsxDrawTxBody_r writeStringData = new XlsxDrawTxBody_r();

        protected override void Dispose(bool disposing) {
            if(!this.disposed) {
                if(disposing) {
                    this.ps.Clear();
                    this.ps = null;
                }
                this.disposed = true;
            }
        }
        /// <summary>
        /// Appends paragraphs by reference, so the receiver and the source share the same
        /// XlsxDrawTxBody_p objects and, through them, the same run lists. It then copies the wrap,
        /// direction, anchor, vertical and inset fields.
        /// </summary>
        internal XlsxDrawTxBody CopyTo(XlsxDrawTxBody s) {
            XlsxDrawTxBody_p itemD;
            int cnt = s.ps.Count;

            for(int i = 0; i < cnt; i++) {
                itemD = new XlsxDrawTxBody_p();
                itemD = s.ps[i];
                this.ps.Add(itemD);
            }
            this.wrap = s.wrap;
            this.rtlCol = s.rtlCol;
            this.anchor = s.anchor;
            this.vert = s.vert;
            this.lIns = s.lIns;
            this.rIns = s.rIns;
            this.tIns = s.tIns;
            this.bIns = s.bIns;
            this.anchorCtr = s.anchorCtr;
            return this;
        }
    }
    internal class XlsxDrawAvLst_gd {
        internal string name;           //Name of Guide
        internal string fmla;           //Formula for Guide
    }
    internal class XlsxDrawAvLst : XlsxDisposable {         //a:t_AvLst
        internal System.Collections.Generic.List<XlsxDrawAvLst_gd> gd = new System.Collections.Generic.List<XlsxDrawAvLst_gd>();

        protected override void Dispose(bool disposing) {
            if(!this.disposed) {
                if(disposing) {
                    this.gd.Clear();
                    this.gd = null;
                }
                this.disposed = true;
            }
        }
        /// <summary>
        /// Appends the source's guide objects by reference; the guide list is the only state
        /// copied.
        /// </summary>
        internal XlsxDrawAvLst CopyTo(XlsxDrawAvLst s) {
            XlsxDrawAvLst_gd itemD;
            int cnt = s.gd.Count;

            for(int i = 0; i < cnt; i++) {
                itemD = new XlsxDrawAvLst_gd();
                itemD = s.gd[i];
                this.gd.Add(itemD);
            }
            return this;
        }
    }
    internal class XlsxDrawValue {
        internal const int MAX_YellowPoint = 5;
        /// <summary>
        /// Equals int.MaxValue.
        /// </summary>
        internal const int INT32_HIGHVALUE = 2147483647;            // 0x7FFFFFFF
        internal string fileName;
        internal string name;
        internal string descr;
        internal int id;
        internal XlsxDrawType DrawType;
        internal int ShapeType;
        internal int GroupLevelNo;
        internal XlsxDrawPos from = new XlsxDrawPos();
        internal XlsxDrawPos to = new XlsxDrawPos();
        internal Byte[] pEntry;          //図形バイナリー用エントリー
        internal UInt32 dwSize;           //図形バイナリーデータのサイズ
        internal int off_x, off_y, ext_cx, ext_cy;
        /// <summary>
        /// Starts at -1, unlike the offset and extent fields, which start at 0.
        /// </summary>
        internal int xfrm_rot = -1;
        internal XlsxDrawSolidFill solidFill = new XlsxDrawSolidFill();
        internal XlsxDrawGradFill gradFill = new XlsxDrawGradFill();
        internal XlsxDrawBlipFill blipFill = new XlsxDrawBlipFill();
        internal XlsxDrawScene3d scene3d = new XlsxDrawScene3d();
        internal XlsxDrawSp3d sp3d = new XlsxDrawSp3d();
        internal XlsxDrawLn ln = new XlsxDrawLn();
        internal XlsxDrawStyle style = new XlsxDrawStyle();
        internal XlsxDrawTxBody txBody = new XlsxDrawTxBody();
        internal XlsxDrawAvLst avLst= new XlsxDrawAvLst();
        internal bool isTextBox, isFlipH, isFlipV;
        internal bool isNoFill;
        internal CT_txBody txBody_DontTouch;
        /// <summary>
        /// Five slots, each starting at the same value as INT32_HIGHVALUE. The length is a literal
        /// that matches MAX_YellowPoint, so changing that constant does not resize this array.
        /// </summary>
        internal int[] YellowPoints = new int[5] { 0x7FFFFFFF, 0x7FFFFFFF, 0x7FFFFFFF, 0x7FFFFFFF, 0x7FFFFFFF };
        internal bool fPrintsWithSheet = true;
    }
}
