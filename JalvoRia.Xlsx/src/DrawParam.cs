/*
 * Wraps one drawing object and exposes it through exactly one typed field, chosen by its runtime
 * class name; the other typed fields stay null and baseDrw always holds the object.
 */
namespace JalvoRia.Xlsx
{
    using System.Drawing.Imaging;

    internal class DrawParam
    {
        internal XlsxBaseDrw baseDrw;
        internal CT_graphicFrame graphicFrame;
        internal CT_cxnSp cxnSp;
        internal CT_grpSp grpSp;
        internal CT_pic pic;
        internal CT_sp sp;

        public DrawParam(XlsxBaseDrw child)
        {
            this.baseDrw = child;
            // The match is on the exact type name, so a class with any other name, including a
            // subclass of one of these, fills only baseDrw.
            string name = child.GetType().Name;
            if (name != null)
            {
                if (name == "CT_graphicFrame")
                {
                    this.graphicFrame = (CT_graphicFrame) child;
                }
                else if (name == "CT_cxnSp")
                {
                    this.cxnSp = (CT_cxnSp) child;
                }
                else if (name == "CT_grpSp")
                {
                    this.grpSp = (CT_grpSp) child;
                }
                else if (name == "CT_pic")
                {
                    this.pic = (CT_pic) child;
                }
                else if (name == "CT_sp")
                {
                    this.sp = (CT_sp) child;
                }
            }
        }
    }
}
