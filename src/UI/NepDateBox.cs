/*
 * Date entry control that holds one AD date as its value and shows it as editable BS text, with an
 * optional AD picker. Typing, the BS calendar popup, the picker, Ctrl+arrow stepping and the Value
 * setter all go through SetValue. SetValue clamps to the convertible range, rewrites both views
 * and raises ValueChanged only on a real change. The _sync flag stops the picker's own change
 * event from feeding back into SetValue.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    public class NepDateBox : UserControl
    {
        private readonly TextBox _bs;
        private readonly Button _cal;
        private readonly DateTimePicker _ad;
        private bool _sync;
        private DateTime _value = DateTime.Today;

        public NepDateBox(bool showAd = true)
        {
            Height = Ui.S(30);
            // The control is narrower when the AD picker is hidden, because the picker takes the
            // right-hand part.
            Width = showAd ? Ui.S(290) : Ui.S(150);
            Margin = new Padding(Ui.S(3), Ui.S(4), Ui.S(3), Ui.S(3));
            BackColor = Color.Transparent;

            _bs = new TextBox { Font = Ui.Body, Width = Ui.S(100), Location = new Point(0, Ui.S(1)), MaxLength = 10 };
            _cal = new Button { Text = "BS", Font = Ui.F(8f, FontStyle.Bold), FlatStyle = FlatStyle.Flat,
                Width = Ui.S(34), Height = _bs.Height, Location = new Point(Ui.S(101), Ui.S(1)),
                BackColor = Color.FromArgb(239, 246, 255), ForeColor = Ui.Accent, TabStop = false, Cursor = Cursors.Hand };
            _cal.FlatAppearance.BorderColor = Color.FromArgb(191, 219, 254);
            _ad = new DateTimePicker
            {
                Font = Ui.Body, Format = DateTimePickerFormat.Custom, CustomFormat = "yyyy-MM-dd",
                Width = Ui.S(140), Location = new Point(Ui.S(146), Ui.S(1)),
                MinDate = NepaliDate.MinAD, MaxDate = NepaliDate.MaxAD, Visible = showAd
            };
            Label lbl = new Label { Text = "AD", AutoSize = true, ForeColor = Ui.Muted, Font = Ui.F(8f, FontStyle.Regular),
                Location = new Point(Ui.S(136), Ui.S(7)), Visible = false };
            Controls.Add(_bs);
            Controls.Add(_cal);
            Controls.Add(_ad);
            Controls.Add(lbl);
            new ToolTip().SetToolTip(_bs, "Nepali date (BS) yyyy-mm-dd. Press F4 or click BS for the calendar.");

            // Typed BS text is parsed only when focus leaves the box or Enter is pressed, not per
            // keystroke.
            _bs.Leave += delegate { CommitBs(); };
            _bs.KeyDown += delegate(object s, KeyEventArgs e)
            {
                if (e.KeyCode == Keys.Return) CommitBs();
                else if (e.KeyCode == Keys.F4 || (e.Alt && e.KeyCode == Keys.Down))
                {
                    e.SuppressKeyPress = true;
                    ShowCalendar();
                }
                else if (e.KeyCode == Keys.Up && e.Control) { Value = Value.AddDays(1); e.SuppressKeyPress = true; }
                else if (e.KeyCode == Keys.Down && e.Control) { Value = Value.AddDays(-1); e.SuppressKeyPress = true; }
            };
            _cal.Click += delegate { ShowCalendar(); };
            // While SetValue writes the picker, _sync is true and this handler does nothing.
            _ad.ValueChanged += delegate { if (!_sync) SetValue(_ad.Value.Date, true); };
            // Fills both views for today without raising ValueChanged during construction.
            SetValue(DateTime.Today, false);
        }

        public event EventHandler ValueChanged;

        public DateTime Value
        {
            get { return _value; }
            // The time part is dropped so comparisons in SetValue are by day.
            set { SetValue(value.Date, true); }
        }

        public string BsText { get { return _bs.Text; } }

        private void SetValue(DateTime d, bool raise)
        {
            // Out-of-range dates are pinned to the ends the converter supports, since both the BS
            // text and the picker need a valid date.
            if (d < NepaliDate.MinAD) d = NepaliDate.MinAD;
            if (d > NepaliDate.MaxAD) d = NepaliDate.MaxAD;
            // Compared after clamping, so repeatedly setting a date beyond MaxAD raises the event
            // at most once.
            bool changed = d != _value;
            _value = d;
            _sync = true;
            try
            {
                _bs.Text = NepaliDate.ToBS(d);
                _bs.BackColor = SystemColors.Window;
                // Assigning only on a difference avoids a redundant picker change.
                if (_ad.Value.Date != d) _ad.Value = d;
            }
            finally { _sync = false; }
            if (raise && changed && ValueChanged != null) ValueChanged(this, EventArgs.Empty);
        }

        private void CommitBs()
        {
            DateTime d;
            // On a parse failure the box turns pink, a warning shows, and the text is reset to the
            // last good value; _value and the event are left untouched.
            if (NepaliDate.TryParseBS(_bs.Text, out d)) SetValue(d, true);
            else
            {
                _bs.BackColor = Color.FromArgb(254, 226, 226);
                Ui.Warn("'" + _bs.Text + "' is not a valid BS date.\nUse yyyy-mm-dd, for example " + NepaliDate.ToBS(DateTime.Today) + ".");
                _bs.Text = NepaliDate.ToBS(_value);
                _bs.BackColor = SystemColors.Window;
            }
        }

        private void ShowCalendar()
        {
            using (BsCalendar cal = new BsCalendar(_value))
            {
                // Places the popup just below this control, in screen coordinates.
                cal.Location = PointToScreen(new Point(0, Height));
                if (cal.ShowDialog(FindForm()) == DialogResult.OK) SetValue(cal.Selected, true);
            }
            _bs.Focus();
        }

        /// <summary>
        /// Hides Control.Focus when called through a NepDateBox reference; it focuses the BS box
        /// and selects its text so typing replaces it.
        /// </summary>
        public new void Focus()
        {
            _bs.Focus();
            _bs.SelectAll();
        }
    }
}
