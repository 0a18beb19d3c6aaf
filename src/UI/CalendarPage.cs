/*
 * Shows one Nepali-calendar month as a clickable grid of days, with the reminders, cheque dates
 * and expiries that fall on each day. A side list shows the selected day's items, where reminders
 * can be added, edited, marked done or deleted. CalendarPage holds the shown BS year and month and
 * the selected AD date. RefreshData fetches the month's items once and hands them, with a
 * selection getter, to MonthGrid, which paints them and reports clicked days back as events. After
 * any reminder change the page reloads and asks the main form to refresh its notifications;
 * NoticeForm is a borderless popup that closes itself on focus loss, Escape, its close mark or a
 * row click.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    // ==================== CALENDAR ====================
    public class CalendarPage : Page
    {
        /// <summary>
        /// BS year and month currently displayed; they start at today's BS month and change only
        /// through MoveMonth and the Today button.
        /// </summary>
        int _y, _m;
        MonthGrid _grid;
        Label _month;
        ListView _list;
        Label _dayTitle;
        /// <summary>
        /// Selected day, kept as an AD date; both the side list and the grid compare it by date
        /// only.
        /// </summary>
        DateTime _sel = DateTime.Today;
        /// <summary>
        /// All items of the displayed month, reloaded by RefreshData; the day list and the grid
        /// both filter this same list by date.
        /// </summary>
        List<CalItem> _items = new List<CalItem>();

        public CalendarPage() : base("Calendar", "Reminders to pay / receive, cheque dates (deposit / presentation / 6-month validity) and expiry dates. Due items also appear in notifications.")
        {
            int day;
            // The page opens on the BS month that contains today; the day part is not needed.
            NepaliDate.FromAD(DateTime.Today, out _y, out _m, out day);
            var strip = Ui.Flow(DockStyle.Top);
            strip.Controls.Add(Ui.Btn("<", Ui.BtnKind.Secondary, (s, e) => MoveMonth(-1), 44));
            _month = new Label { AutoSize = true, Font = Ui.F(14, FontStyle.Bold), ForeColor = Ui.Text, Margin = new Padding(Ui.S(10), Ui.S(6), Ui.S(10), 0), UseMnemonic = false };
            strip.Controls.Add(_month);
            strip.Controls.Add(Ui.Btn(">", Ui.BtnKind.Secondary, (s, e) => MoveMonth(1), 44));
            // Resets both the shown month and the selection to today before reloading.
            strip.Controls.Add(Ui.Btn("Today", Ui.BtnKind.Secondary, (s, e) => { int a; NepaliDate.FromAD(DateTime.Today, out _y, out _m, out a); _sel = DateTime.Today; RefreshData(); }, 0));
            strip.Controls.Add(Ui.IconBtn("\uE710", "To Receive", Ui.BtnKind.Success, (s, e) => Edit(0, "To Receive")));
            strip.Controls.Add(Ui.IconBtn("\uE710", "To Pay", Ui.BtnKind.Danger, (s, e) => Edit(0, "To Pay")));
            strip.Controls.Add(Ui.IconBtn("\uE710", "Note", Ui.BtnKind.Secondary, (s, e) => Edit(0, "Note")));

            _grid = new MonthGrid { Dock = DockStyle.Fill };
            // A repaint is enough here, not a reload, because the grid reads the selection through
            // the getter passed in SetMonth.
            _grid.DayClicked += d => { _sel = d; ShowDay(); _grid.Invalidate(); };
            // The single-click event fires before the double-click, so the day is already
            // selected; the new reminder defaults to To Receive on that day.
            _grid.DayDoubleClicked += d => { _sel = d; Edit(0, "To Receive"); };

            var side = new Panel { Dock = DockStyle.Right, Width = Ui.S(320), BackColor = Ui.Bg, Padding = new Padding(Ui.S(12), 0, 0, 0) };
            _dayTitle = new Label { Dock = DockStyle.Top, Height = Ui.S(34), Font = Ui.F(11.5f, FontStyle.Bold), ForeColor = Ui.Text, UseMnemonic = false };
            _list = new ListView { Dock = DockStyle.Fill, View = View.Details, FullRowSelect = true, HeaderStyle = ColumnHeaderStyle.Nonclickable, Font = Ui.Body, BorderStyle = BorderStyle.None };
            _list.Columns.Add("Item", Ui.S(200)); _list.Columns.Add("Amount", Ui.S(100), HorizontalAlignment.Right);
            _list.DoubleClick += (s, e) => OpenItem();
            var act = new FlowLayoutPanel { Dock = DockStyle.Bottom, AutoSize = true, BackColor = Ui.Bg };
            act.Controls.Add(Ui.Btn("Edit", Ui.BtnKind.Secondary, (s, e) => OpenItem(), 0));
            act.Controls.Add(Ui.Btn("Done / Undone", Ui.BtnKind.Success, (s, e) => ToggleDone(), 0));
            act.Controls.Add(Ui.Btn("Delete", Ui.BtnKind.Danger, (s, e) => DeleteItem(), 0));
            side.Controls.Add(Ui.CardPanel(_list, 6)); side.Controls.Add(act); side.Controls.Add(_dayTitle);

            // WinForms lays out docking from the last-added control back, so the strip is placed
            // first, then the side panel, and the grid card gets the remaining space.
            Body.Controls.Add(Ui.CardPanel(_grid, 8)); Body.Controls.Add(side); Body.Controls.Add(strip);
        }

        void MoveMonth(int d)
        {
            // Steps one BS month with year rollover: month 12 plus 1 gives month 1 of the next
            // year, and month 1 minus 1 gives month 12 of the previous year.
            _m += d; if (_m > 12) { _m = 1; _y++; } else if (_m < 1) { _m = 12; _y--; }
            // Keeps the year within NepaliDate.FirstYear to NepaliDate.MaxYear; only the year is clamped, and the
            // month keeps its stepped value.
            if (_y < NepaliDate.FirstYear || _y > NepaliDate.MaxYear) _y = Math.Max(NepaliDate.FirstYear, Math.Min(NepaliDate.MaxYear, _y));
            // Moving months selects the first of the new month, so the side list shows a day that
            // is inside the grid.
            _sel = NepaliDate.ToAD(_y, _m, 1);
            RefreshData();
        }

        public override void RefreshData()
        {
            // AD range covering the whole BS month; for example, a 31-day month spans ToAD(y, m,
            // 1) through ToAD(y, m, 31).
            DateTime from = NepaliDate.ToAD(_y, _m, 1), to = NepaliDate.ToAD(_y, _m, NepaliDate.DaysInMonth(_y, _m));
            _month.Text = NepaliDate.Months[_m - 1] + " " + _y + "   (" + from.ToString("dd MMM") + " - " + to.ToString("dd MMM yyyy") + ")";
            _items = NotificationService.Calendar(from, to);
            // The grid gets the same item list and a getter for _sel rather than a copied date, so
            // later selection changes appear after an Invalidate.
            _grid.SetMonth(_y, _m, _items, () => _sel);
            ShowDay();
        }

        void ShowDay()
        {
            _dayTitle.Text = NepaliDate.LongBS(_sel) + "  (" + _sel.ToString("ddd, dd MMM") + ")";
            _list.Items.Clear();
            foreach (CalItem i in _items)
            {
                // Compares dates only, so an item's time of day does not hide it.
                if (i.Date.Date != _sel.Date) continue;
                var li = new ListViewItem((i.Done ? "[done] " : "") + i.Text) { Tag = i };
                li.SubItems.Add(i.Amount > 0 ? Ui.N(i.Amount) : "");
                li.ForeColor = MonthGrid.ColorOf(i);
                _list.Items.Add(li);
            }
            // The placeholder row has no Tag, so Selected yields null for it and the Edit, Done
            // and Delete actions ignore or reject it.
            if (_list.Items.Count == 0)
                _list.Items.Add(new ListViewItem("Nothing on this day. Double-click a day to add a reminder.") { ForeColor = Ui.Muted });
        }

        /// <summary>
        /// Null when nothing is selected or the selected row is the placeholder; the as cast turns
        /// a missing Tag into null.
        /// </summary>
        CalItem Selected { get { return _list.SelectedItems.Count == 0 ? null : _list.SelectedItems[0].Tag as CalItem; } }

        static bool IsReminder(CalItem i)
        {
            // An item is a reminder when its Kind is one of ReminderService.Kinds, and only then
            // is RefId a reminder id for ReminderService; null gives false.
            return i != null && Array.IndexOf(ReminderService.Kinds, i.Kind) >= 0;
        }

        void OpenItem()
        {
            CalItem it = Selected;
            if (it == null) return;
            MainForm main = MainForm.Instance;
            // Reminders open in the editor, while cheque kinds and expiries navigate to their own
            // pages, and only when the main form exists.
            if (IsReminder(it)) Edit(it.RefId, it.Kind);
            else if (it.Kind.StartsWith("Cheque")) { if (main != null) main.Navigate("Cheque Register"); }
            else if (it.Kind == "Expiry" && main != null) main.Navigate("Expiry Report");
        }

        void ToggleDone()
        {
            CalItem it = Selected;
            // Also reached with no selection, since IsReminder(null) is false, so the message
            // shows in that case too.
            if (!IsReminder(it)) { Ui.Info("Cheques are completed on the Cheques page (Cleared / Bounced)."); return; }
            // Flips the done flag, then reloads the list and grid and refreshes notifications,
            // since a reminder stays in them until it is marked done.
            if (Ui.Try(() => ReminderService.SetDone(it.RefId, !it.Done))) { RefreshData(); Notify(); }
        }
        void DeleteItem()
        {
            CalItem it = Selected;
            // Non-reminders and an empty selection are ignored silently here, unlike in
            // ToggleDone.
            if (!IsReminder(it)) return;
            if (!Ui.Confirm("Delete this reminder?")) return;
            if (Ui.Try(() => ReminderService.Delete(it.RefId))) { RefreshData(); Notify(); }
        }

        /// <summary>
        /// MainForm.Instance may be null, in which case only the page refresh happens.
        /// </summary>
        static void Notify()
        {
            MainForm main = MainForm.Instance;
            if (main != null) main.RefreshNotifications();
        }

        /// <summary>
        /// An id of 0 opens a blank New Reminder with the given kind and the selected day; a
        /// positive id loads the stored row, whose kind and date override the arguments.
        /// </summary>
        void Edit(long id, string kind)
        {
            DataRow r = id > 0 ? ReminderService.Get(id) : null;
            using (var d = new FormDialog(id > 0 ? "Edit Reminder" : "New Reminder", 520))
            {
                ComboBox cbKind = d.Row("Type", Ui.Combo(200, false)); cbKind.Items.AddRange(ReminderService.Kinds);
                cbKind.SelectedItem = r != null ? (string)r["kind"] : kind;
                NepDateBox dt = d.Row("Date (BS)", new NepDateBox(true));
                dt.Value = r != null ? App.ParseDate(r["rem_date"]) : _sel;
                ComboBox cbParty = d.Row("Party", Ui.Combo(200, true));
                // The entry with id 0 stands for no party; it is selected by default and is saved
                // as a null party id.
                cbParty.Items.Add(new Item(0, "(none)", null));
                DataTable pt = App.Db.Query("SELECT id, name FROM parties WHERE active=1 AND party_kind='Normal' ORDER BY name");
                foreach (DataRow pr in pt.Rows) cbParty.Items.Add(new Item((long)pr["id"], (string)pr["name"], null));
                cbParty.SelectedIndex = 0;
                TextBox amt = d.Row("Amount (Rs)", Ui.Txt(200)); amt.TextAlign = HorizontalAlignment.Right; amt.Text = "0.00";
                TextBox note = d.Row("Note", Ui.Txt(200));
                if (r != null)
                {
                    // Selects the stored party only if it is among the listed active Normal
                    // parties; otherwise the combo stays on (none).
                    if (!(r["party_id"] is DBNull)) foreach (Item it in cbParty.Items) if (it.Id == (long)r["party_id"]) cbParty.SelectedItem = it;
                    amt.Text = Ui.N(Convert.ToDouble(r["amount"])); note.Text = (string)r["note"];
                }
                d.Note("The reminder appears in notifications " + ReminderService.LeadDays + " days before the date and stays until you mark it done.");
                // The save runs inside Ui.Try, and its boolean result is what OnSave gives back to
                // the dialog.
                d.OnSave = () => Ui.Try(() =>
                {
                    // A selection that is not an Item, or the (none) entry, gives 0, which is
                    // saved as no party.
                    long pid = cbParty.SelectedItem is Item ? ((Item)cbParty.SelectedItem).Id : 0;
                    ReminderService.Save(id, dt.Value, (string)cbKind.SelectedItem, pid > 0 ? (long?)pid : null, Ui.ParseNum(amt.Text, "Amount"), note.Text);
                });
                // On OK the saved date becomes the selection, then the month reloads and
                // notifications refresh; a date outside the shown month does not change the
                // displayed month.
                if (d.ShowDialog(this) == DialogResult.OK) { _sel = dt.Value; RefreshData(); Notify(); }
            }
        }
    }

    /// <summary>
    /// Paints one BS month as a seven-column grid of day cells and maps mouse clicks back to AD
    /// dates; it draws nothing until SetMonth supplies a year, because _y stays 0 before that.
    /// </summary>
    public class MonthGrid : DoubleBufferedPanel
    {
        static readonly string[] Days = { "Sun", "Mon", "Tue", "Wed", "Thu", "Fri", "Sat" };
        int _y, _m;
        List<CalItem> _items = new List<CalItem>();
        /// <summary>
        /// The selection is read through this getter at paint time; it returns today until SetMonth
        /// replaces it.
        /// </summary>
        Func<DateTime> _sel = () => DateTime.Today;
        public event Action<DateTime> DayClicked, DayDoubleClicked;

        /// <summary>
        /// Clicks outside any day cell, such as on the header or the blank leading cells, get null
        /// from Hit and raise no event.
        /// </summary>
        public MonthGrid() { BackColor = Color.White; MouseClick += (s, e) => { DateTime? d = Hit(e.Location); if (d != null && DayClicked != null) DayClicked(d.Value); }; MouseDoubleClick += (s, e) => { DateTime? d = Hit(e.Location); if (d != null && DayDoubleClicked != null) DayDoubleClicked(d.Value); }; }

        public void SetMonth(int y, int m, List<CalItem> items, Func<DateTime> sel)
        {
            // Stores the list by reference and repaints; items are filtered per day during
            // painting.
            _y = y; _m = m; _items = items; _sel = sel; Invalidate();
        }

        public static Color ColorOf(CalItem i)
        {
            // Done items share one color whatever their kind, and kinds not listed below fall back
            // to Gfx.Blue.
            if (i.Done) return Color.FromArgb(148, 163, 184);
            switch (i.Kind)
            {
                case "To Receive": case "Cheque In": return Color.FromArgb(22, 163, 74);
                case "To Pay": case "Cheque Out": return Color.FromArgb(220, 38, 38);
                case "Cheque Expiry": case "Expiry": return Color.FromArgb(217, 119, 6);
                default: return Gfx.Blue;
            }
        }

        /// <summary>
        /// Number of blank cells before day 1: the weekday index of the month's first day, with
        /// Sunday as 0 to match the Days header.
        /// </summary>
        int Lead { get { return (int)NepaliDate.ToAD(_y, _m, 1).DayOfWeek; } }
        /// <summary>
        /// Zero before SetMonth, which makes Hit and the day loop in OnPaint do nothing.
        /// </summary>
        int Count { get { return _y == 0 ? 0 : NepaliDate.DaysInMonth(_y, _m); } }
        int HeadH { get { return Ui.S(30); } }

        Rectangle Cell(int index)
        {
            // Rows needed is the ceiling of (Lead + Count) / 7; for example, Lead 5 and 31 days
            // give 36 cells and (36 + 6) / 7 = 6 rows.
            int rows = (Lead + Count + 6) / 7;
            float w = Width / 7f;
            // The height below the weekday header is shared evenly, and never among fewer than
            // five rows.
            float h = (float)(Height - HeadH) / Math.Max(5, rows);
            // Cells are indexed left to right from the top-left; index % 7 is the column and index
            // / 7 the row.
            return new Rectangle((int)((index % 7) * w), HeadH + (int)((index / 7) * h), (int)w, (int)h);
        }

        DateTime? Hit(Point p)
        {
            // Day d sits in cell Lead + d - 1; the first cell that contains the point gives that
            // day's AD date.
            for (int d = 1; d <= Count; d++) if (Cell(Lead + d - 1).Contains(p)) return NepaliDate.ToAD(_y, _m, d);
            return null;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            // Nothing is drawn until SetMonth has set a year.
            if (_y == 0) return;
            Graphics g = e.Graphics;
            float w = Width / 7f;
            // Column 6 is Saturday, and its header uses the danger color, as do Saturday day
            // numbers below.
            for (int i = 0; i < 7; i++)
                TextRenderer.DrawText(g, Days[i], Ui.Bold, new Rectangle((int)(i * w), 0, (int)w, HeadH), i == 6 ? Ui.Danger : Ui.Muted, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
            DateTime sel = _sel().Date;
            using (var pen = new Pen(Ui.Border))
            {
                for (int d = 1; d <= Count; d++)
                {
                    DateTime ad = NepaliDate.ToAD(_y, _m, d);
                    Rectangle c = Cell(Lead + d - 1);
                    Rectangle f = new Rectangle(c.X + 2, c.Y + 2, c.Width - 4, c.Height - 4);
                    // The selected day gets a filled rounded box instead of the plain border;
                    // today also gets a rounded outline, so a selected today shows both.
                    if (ad == sel) Gfx.FillRound(g, f, Ui.S(8), Color.FromArgb(224, 231, 255), null, 0);
                    else g.DrawRectangle(pen, c.X, c.Y, c.Width - 1, c.Height - 1);
                    if (ad == DateTime.Today) Gfx.DrawRound(g, f, Ui.S(8), Gfx.Blue, 2);
                    bool sat = ad.DayOfWeek == DayOfWeek.Saturday;
                    TextRenderer.DrawText(g, d.ToString(), Ui.F(12, FontStyle.Bold), new Point(c.X + Ui.S(6), c.Y + Ui.S(4)), sat ? Ui.Danger : Ui.Text);
                    // The top-right corner shows the AD day of month in small muted text, beside
                    // the BS day number.
                    TextRenderer.DrawText(g, ad.Day.ToString(), Ui.F(8, FontStyle.Regular), new Rectangle(c.X, c.Y + Ui.S(6), c.Width - Ui.S(6), Ui.S(14)), Ui.Muted, TextFormatFlags.Right);

                    // Item lines start below the day numbers; total counts every item of the day,
                    // while shown counts only those that fit.
                    int y = c.Y + Ui.S(28), shown = 0, total = 0;
                    foreach (CalItem it in _items)
                    {
                        if (it.Date.Date != ad) continue;
                        total++;
                        // Once a 15-unit line would pass the cell's bottom, the remaining items
                        // are counted but not drawn.
                        if (y + Ui.S(15) > c.Bottom - 2) continue;
                        using (var b = new SolidBrush(ColorOf(it))) g.FillEllipse(b, c.X + Ui.S(6), y + Ui.S(4), Ui.S(7), Ui.S(7));
                        TextRenderer.DrawText(g, it.Text, Ui.F(7.5f, FontStyle.Regular), new Rectangle(c.X + Ui.S(16), y, c.Width - Ui.S(20), Ui.S(15)), ColorOf(it), TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);
                        y += Ui.S(15); shown++;
                    }
                    // For example, five items with room for three print "+2 more" at the bottom of
                    // the cell.
                    if (total > shown) TextRenderer.DrawText(g, "+" + (total - shown) + " more", Ui.F(7.5f, FontStyle.Bold), new Point(c.X + Ui.S(16), c.Bottom - Ui.S(16)), Ui.Muted);
                }
            }
        }
    }

    // ==================== NOTICES (Notifications) ====================
    public class NoticeForm : Form
    {
        /// <summary>
        /// open is called with the clicked notice after the popup has closed; with StartPosition
        /// Manual, the location must be set outside this constructor.
        /// </summary>
        public NoticeForm(List<Notice> list, Action<Notice> open)
        {
            FormBorderStyle = FormBorderStyle.None;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.Manual;
            BackColor = Color.White;
            // Lets Escape reach the form's KeyDown even when a child control has focus.
            KeyPreview = true;
            Font = Ui.Body;
            // Height is 60 scaled units plus 58 per notice, capped at 520; three notices give 60 +
            // 174 = 234, while ten would need 640 and are capped so the body scrolls. An empty
            // list still reserves one row for its message.
            Size = new Size(Ui.S(460), Math.Min(Ui.S(520), Ui.S(60) + Math.Max(1, list.Count) * Ui.S(58)));

            var hdr = new Label { Dock = DockStyle.Top, Height = Ui.S(44), Text = "  Notifications  (" + list.Count + ")", Font = Ui.F(11.5f, FontStyle.Bold), TextAlign = ContentAlignment.MiddleLeft, ForeColor = Color.White, BackColor = Skin.Classic ? Skin.CAccent : Gfx.Navy };
            var body = new FlowLayoutPanel { Dock = DockStyle.Fill, FlowDirection = FlowDirection.TopDown, WrapContents = false, AutoScroll = true, BackColor = Color.White };
            if (list.Count == 0)
                body.Controls.Add(new Label { Text = "Nothing needs attention right now.", AutoSize = true, ForeColor = Ui.Muted, Margin = new Padding(Ui.S(16)) });

            foreach (Notice n in list)
            {
                Notice nn = n;
                var row = new Panel { Width = Ui.S(430), Height = Ui.S(54), Cursor = Cursors.Hand, Margin = new Padding(Ui.S(6), Ui.S(2), 0, Ui.S(2)) };
                // Level 2 uses the danger color, level 1 the warning color, and any other level
                // blue.
                Color col = n.Level == 2 ? Ui.Danger : (n.Level == 1 ? Ui.WarnColor : Gfx.Blue);
                row.Paint += (s, e) =>
                {
                    Graphics g = e.Graphics;
                    // The background is the row color at low alpha, slightly stronger for level 2,
                    // with a solid 4-unit bar on the left edge.
                    g.FillRectangle(new SolidBrush(Color.FromArgb(n.Level == 2 ? 14 : 8, col)), 0, 0, row.Width, row.Height);
                    g.FillRectangle(new SolidBrush(col), 0, 0, Ui.S(4), row.Height);
                    TextRenderer.DrawText(g, nn.Title, Ui.Bold, new Rectangle(Ui.S(12), Ui.S(5), row.Width - Ui.S(20), Ui.S(20)), Ui.Text, TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);
                    TextRenderer.DrawText(g, nn.Detail, Ui.F(8.5f, FontStyle.Regular), new Rectangle(Ui.S(12), Ui.S(27), row.Width - Ui.S(20), Ui.S(22)), Ui.Muted, TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix);
                };
                // The popup closes before the callback runs, so open can navigate without the
                // popup still on screen.
                row.Click += (s, e) => { Close(); open(nn); };
                body.Controls.Add(row);
            }
            var x = new Label { Text = "\u2715", Dock = DockStyle.Right, Width = Ui.S(40), TextAlign = ContentAlignment.MiddleCenter, ForeColor = Color.FromArgb(196, 205, 240), BackColor = Skin.Classic ? Skin.CAccent : Gfx.Navy, Cursor = Cursors.Hand, Font = Ui.F(11, FontStyle.Regular) };
            x.Click += (s, e) => Close();
            hdr.Controls.Add(x);
            // The body is added before the header, so the Fill panel takes only the space below
            // the Top header.
            Controls.Add(body); Controls.Add(hdr);
            // Losing focus to any other window closes the popup.
            Deactivate += (s, e) => Close();
            KeyDown += (s, e) => { if (e.KeyCode == Keys.Escape) Close(); };
            // A thin border is drawn by hand because the form has no frame.
            Paint += (s, e) => { using (var pen = new Pen(Ui.Border)) e.Graphics.DrawRectangle(pen, 0, 0, Width - 1, Height - 1); };
        }
    }
}
