/*
 * The titled section cards of the Settings and Backup pages. Sections and gaps are docked to the
 * top; docking would put the last one added on top, so each brings itself to the front when it
 * gets a parent and the cards appear in the order they were added. An Auto section follows the
 * height of its content, a Make section has a fixed height that its content fills.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Zenretra.UI
{
    public static class Section
    {
        static Panel Card(string title, out Label head)
        {
            Panel p = new Panel { Dock = DockStyle.Top, BackColor = Ui.Card, Padding = new Padding(Ui.S(18), Ui.S(10), Ui.S(18), Ui.S(14)) };
            p.Paint += delegate(object s, PaintEventArgs e)
            {
                e.Graphics.Clear(Ui.Bg);   // the shadow and the corners show the page colour
                Gfx.Card(e.Graphics, new Rectangle(0, 0, p.Width, p.Height), Ui.S(12));
            };
            p.Resize += delegate { p.Invalidate(); };
            head = new Label { Text = title, Dock = DockStyle.Top, Height = Ui.S(32), Font = Ui.F(11.5f, FontStyle.Bold),
                               ForeColor = Ui.Text, BackColor = Ui.Card, TextAlign = ContentAlignment.MiddleLeft, UseMnemonic = false };
            p.ParentChanged += delegate { if (p.Parent != null) p.BringToFront(); };
            return p;
        }

        /// <summary>A section whose height follows its content.</summary>
        public static Panel Auto(string title, Control content)
        {
            Label head;
            Panel p = Card(title, out head);
            content.Dock = DockStyle.Top;
            content.AutoSize = true;
            if (content is Panel) ((Panel)content).AutoSizeMode = AutoSizeMode.GrowAndShrink;
            p.Controls.Add(content);
            p.Controls.Add(head);   // added last, so docked above the content
            EventHandler fit = delegate { p.Height = p.Padding.Vertical + head.Height + content.Height; };
            content.SizeChanged += fit;
            fit(null, EventArgs.Empty);
            return p;
        }

        /// <summary>A section of fixed height (design pixels) that the content fills.</summary>
        public static Panel Make(string title, Control content, int height)
        {
            Label head;
            Panel p = Card(title, out head);
            p.Height = Ui.S(height);
            content.Dock = DockStyle.Fill;
            p.Controls.Add(head);
            p.Controls.Add(content);
            content.BringToFront();   // the fill control is laid out after the title
            return p;
        }

        public static Control Gap()
        {
            Panel p = new Panel { Dock = DockStyle.Top, Height = Ui.S(12), BackColor = Ui.Bg };
            p.ParentChanged += delegate { if (p.Parent != null) p.BringToFront(); };
            return p;
        }
    }
}
