/*
 * A laid-out page is an ordered list of fill, line and text instructions in points measured from
 * the top-left.
 */
using System;
using System.Collections.Generic;

namespace Zenretra.Reports
{
    public class DrawOp
    {
        public OpType Type;
        /// <summary>
        /// For a Line, PdfWriter reads W and H as the end point's x and y.
        /// </summary>
        public float X, Y, W, H;   // pont, bal-felső eredet
        public float Size;          // betűméret pt / vonalvastagság pt
        public float Gray;          // 0=fekete, 1=fehér (Fill)
        public bool Bold;
        public string Text;
        public int Align;           // 0 bal, 1 jobb, 2 közép
    }

    // Egy fizikai oldal rajzutasításai; tetszőleges méretű / felezett / fekvő előállítható.
    public class LayoutPage { public List<DrawOp> Ops = new List<DrawOp>(); }
}
