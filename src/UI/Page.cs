/*
 * Base class for screens: the constructor fills the page with a Body panel in the theme background
 * and adds an optional top subtitle drawn with an info icon. Subclasses add their controls to
 * Body; on first load, every top-docked FlowLayoutPanel among Body's direct children is restyled
 * as a toolbar card. RefreshData and HandleKey are empty hooks for subclasses to override.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Zenretra.Core;
using Zenretra.Reports;

namespace Zenretra.UI
{
    // Common base for a screen: a header area + content panel.
    public class Page : UserControl
    {
        public string Title;
        protected Panel Body;
        protected Label Subtitle;
        private bool _styled;

        public Page(string title, string subtitle = null)
        {
            Title = title;
            // Padding and font go through Ui scaling, so Ui.Init must have run before any page is
            // built.
            Dock = DockStyle.Fill; BackColor = Ui.Bg; Padding = new Padding(Ui.S(22), Ui.S(14), Ui.S(22), Ui.S(16)); Font = Ui.Body;
            Body = new Panel { Dock = DockStyle.Fill, BackColor = Ui.Bg };
            Controls.Add(Body);
            if (subtitle != null)
            {
                // The left padding of 24 scaled pixels leaves room for the 18-pixel icon drawn in
                // the Paint handler.
                Subtitle = new Label { Text = subtitle, Dock = DockStyle.Top, Height = Ui.S(30), ForeColor = Ui.Muted,
                    Font = Ui.F(9.5f, FontStyle.Regular), UseMnemonic = false, Padding = new Padding(Ui.S(24), 0, 0, 0),
                    TextAlign = System.Drawing.ContentAlignment.MiddleLeft };
                // small info icon to the left of the subtitle text
                Subtitle.Paint += delegate(object s, PaintEventArgs e)
                {
                    Icons.Draw(e.Graphics, "\uE946", "i", new Rectangle(0, 0, Ui.S(18), Subtitle.Height), Color.FromArgb(99, 102, 241), 10f);
                };
                Controls.Add(Subtitle);
            }
        }

        // All of a page's controls are added before it's parented, so this
        // walks the whole tree once the page is actually loaded - any
        // FlowLayoutPanel docked to the top is a filter toolbar.
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            // OnLoad can run again when the page is re-parented, and the flag keeps the styling
            // pass to one run.
            if (_styled) return; _styled = true;
            foreach (Control c in Body.Controls)
            {
                FlowLayoutPanel fl = c as FlowLayoutPanel;
                // Only direct children of Body are checked; nested panels and other dock styles
                // are left as they are.
                if (fl == null || fl.Dock != DockStyle.Top) continue;
                Ui.ToolbarCard(fl);
            }
        }

        public virtual void RefreshData() { }
        /// <summary>
        /// Returns false by default, meaning the key was not handled.
        /// </summary>
        public virtual bool HandleKey(Keys k) { return false; }

        /// <summary>
        /// Gives an empty string when the session has no financial-year object.
        /// </summary>
        protected string FyName { get { return App.Session.Fy == null ? "" : App.Session.Fy.Name; } }
    }
}
