/*
 * Builds and runs the program's main window: a collapsible left menu of grouped page buttons, a
 * menu bar, a top bar with search, fiscal-year picker, notices and user menu, a painted status
 * bar, and a content area that shows one page at a time. Nav registers a page factory under a
 * name, and every other route (menu bar, search hits, notices, shortcuts, report jumps) reaches a
 * page through Navigate with that name. Navigate creates each page once, caches it and swaps it
 * into the content panel. Timers and a background thread keep notices, the clock and the automatic
 * backup status current, and closing the form finishes any due backup first.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    public class MainForm : Form
    {
        /// <summary>
        /// The sidebar, top bar and content panel. Their docking order is fixed by the order they
        /// are added in the constructor.
        /// </summary>
        Panel _sidebar, _top, _content;
        /// <summary>
        /// Maps each registered page name to the delegate that builds it. Only names the user's
        /// permissions allowed are present, so a lookup here decides whether the page, menu item or
        /// jump exists at all.
        /// </summary>
        readonly Dictionary<string, Func<Page>> _factories = new Dictionary<string, Func<Page>>();
        /// <summary>
        /// Pages already built, keyed by the same names as the factories. A page is created on
        /// first visit and reused after that, so its state survives switching away.
        /// </summary>
        readonly Dictionary<string, Page> _pages = new Dictionary<string, Page>();
        /// <summary>
        /// Every page button in the sidebar, in menu order. Navigate uses it to mark the active
        /// one, and its Tag values feed the search as menu entries.
        /// </summary>
        readonly List<Button> _nav = new List<Button>();
        /// <summary>
        /// Icon text for each page name, shared by the search results and the title box.
        /// </summary>
        readonly Dictionary<string, string> _glyphs = new Dictionary<string, string>();
        /// <summary>
        /// Each section header paired with the hidden panel that holds its child buttons. OpenGroup
        /// walks this list so that at most one section is open.
        /// </summary>
        readonly List<KeyValuePair<Button, FlowLayoutPanel>> _groups = new List<KeyValuePair<Button, FlowLayoutPanel>>();
        /// <summary>
        /// Names the section panel that holds each grouped page. Top-level pages such as Dashboard
        /// have no entry.
        /// </summary>
        readonly Dictionary<string, FlowLayoutPanel> _groupOf = new Dictionary<string, FlowLayoutPanel>();
        /// <summary>
        /// Latest notices. RefreshNotifications replaces the whole list, and the bell chip and
        /// startup check read it.
        /// </summary>
        List<Notice> _notices = new List<Notice>();
        Label _title, _user;
        ComboBox _fy;
        /// <summary>
        /// The page shown in the content panel, or null before the first navigation or after
        /// ResetPages.
        /// </summary>
        Page _current;
        /// <summary>
        /// Set when the user logs out or switches company. The closing handler then skips the exit
        /// prompt, and the flag stays readable after the form closes.
        /// </summary>
        public bool LoggedOut;
        Panel _logo;

        /// <summary>
        /// The build order matters: BuildSidebar also builds the menu bar, and BuildTopBar creates
        /// the status bar and subscribes its own Shown handler before the one below.
        /// </summary>
        public MainForm()
        {
            Text = "BRANOLIO - " + App.CompanyName;
            Font = Ui.Body;
            BackColor = Ui.Bg;
            WindowState = FormWindowState.Maximized;
            MinimumSize = new Size(Ui.S(1100), Ui.S(680));
            StartPosition = FormStartPosition.CenterScreen;

            BuildSidebar();
            BuildTopBar();

            // Docking is laid out from the back of the z-order forward. The status bar is added
            // last, so it takes the full bottom edge first. The sidebar then takes the left side,
            // the menu bar and top bar stack above the content, and BringToFront makes the content
            // panel fill what is left.
            _content = new Panel { Dock = DockStyle.Fill, BackColor = Ui.Bg };
            Controls.Add(_content);
            Controls.Add(_top);
            Controls.Add(_menuBar);
            Controls.Add(_sidebar);
            MainMenuStrip = _menuBar;
            Controls.Add(_status);
            _content.BringToFront();
            // ToggleSidebar flips the current state, so it is called only when the stored setting
            // asks for the collapsed look.
            if (AppConfig.Get("SidebarCollapsed") == "1") ToggleSidebar();

            // Runs after the Shown handler added in BuildTopBar, which starts the backup and idle
            // lock, because handlers fire in the order they were added.
            Shown += delegate
            {
                Navigate("Dashboard");
                // Only one licence message is shown, chosen in this order: read-only first, then
                // expiring, then trial.
                if (License.ReadOnly)
                    Ui.Warn("BRANOLIO is in READ-ONLY mode because " + License.StateText() +
                            "\n\nYou can view, print and export reports and take backups.\n" +
                            "Go to System > License & Updates to add a new product key.");
                else if (License.State == LicenseState.Expiring)
                    Ui.Info("Your BRANOLIO licence " + License.StateText() +
                            "\nPlease renew it with a new product key in System > License & Updates.");
                else if (License.State == LicenseState.Trial)
                    Ui.Info("Welcome to BRANOLIO - " + License.StateText() +
                            "\n\nAll features are open during the trial. The data you enter is kept when you add a product key in System > License & Updates.");
                Online.BackgroundChecks();
                // Notices are loaded once here and then every 600000 ms, which is ten minutes, by
                // the timer below.
                RefreshNotifications();
                _noticeTimer = new Timer { Interval = 600000 };
                _noticeTimer.Tick += delegate { RefreshNotifications(); };
                _noticeTimer.Start();
                bool any = false;
                foreach (Notice x in _notices) if (x.Level >= 1) any = true;
                // If any notice has level 1 or higher, the notice popup is posted to open after
                // this handler returns, so it appears over the shown window.
                if (any) BeginInvoke(new Action(ShowNotices));
                // A session with no fiscal year gets a hint that depends on whether the user is an
                // administrator.
                if (App.Session.Fy == null)
                    Ui.Info(App.Session.IsAdmin
                        ? "No fiscal year exists yet.\nPlease create your first fiscal year (e.g. 2082/83) in 'Fiscal Years'."
                        : "No fiscal year exists yet. Please ask an administrator to create one.");
            };
        }

        /// <summary>
        /// Sidebar width in scaled pixels: 76 when collapsed and 256 when expanded. Button widths
        /// are derived from it as SideW minus 34.
        /// </summary>
        int SideW { get { return NavButton.Collapsed ? Ui.S(76) : Ui.S(256); } }

        void BuildSidebar()
        {
            // The logo panel paints either a centred symbol, when collapsed, or the symbol, a word
            // mark and a tagline. It reads NavButton.Collapsed at paint time, so a repaint after
            // toggling is enough to switch.
            _sidebar = new Panel { Dock = DockStyle.Left, Width = SideW, BackColor = Ui.Sidebar };
            _logo = new Panel { Dock = DockStyle.Top, Height = Ui.S(128), BackColor = Ui.Sidebar };
            _logo.Paint += delegate(object sender, PaintEventArgs e)
            {
                Graphics g = e.Graphics; g.SmoothingMode = SmoothingMode.AntiAlias;
                int w = _logo.Width;
                if (NavButton.Collapsed)
                {
                    // Uses the "symbol" image when Gfx.Logo finds one and falls back to "icon"
                    // otherwise. The same choice is made for the expanded view below.
                    Gfx.DrawLogo(g, Gfx.Logo("symbol") != null ? "symbol" : "icon", new Rectangle((w - Ui.S(44)) / 2, Ui.S(24), Ui.S(44), Ui.S(44)));
                    return;
                }
                string imgOnly = Gfx.Logo("symbol") != null ? "symbol" : "icon";
                int side = Ui.S(56);
                Rectangle ir = new Rectangle((w - side) / 2, Ui.S(12), side, side);
                Gfx.DrawLogoCentered(g, imgOnly, ir);
                Rectangle wr = new Rectangle(Ui.S(34), Ui.S(72), w - Ui.S(68), Ui.S(28));
                // The word-mark image name depends on the design. When that image is missing, the
                // name is drawn as bold white text in the same rectangle.
                string word = Skin.Classic ? "wordmark" : "wordmark_white";
                if (Gfx.Logo(word) != null)
                    Gfx.DrawLogoCentered(g, word, wr);
                else
                    using (Font f = Ui.F(20, FontStyle.Bold))
                        TextRenderer.DrawText(g, "BRANOLIO", f, wr, Color.White,
                            TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
                using (Font f2 = Ui.F(8.5f))
                    TextRenderer.DrawText(g, "Smarter Business. Brighter Future.", f2,
                        new Rectangle(0, Ui.S(104), w, Ui.S(18)),
                        Skin.Classic ? Skin.CNavText : Color.FromArgb(196, 205, 240),
                        TextFormatFlags.HorizontalCenter | TextFormatFlags.NoPrefix);
            };

            // The top-down flow with wrapping off gives one vertical column of buttons.
            _menu = new FlowLayoutPanel { Dock = DockStyle.Fill, FlowDirection = FlowDirection.TopDown,
                                          WrapContents = false, AutoScroll = true, BackColor = Ui.Sidebar, Padding = new Padding(0, Ui.S(4), 0, 0) };
            _menu.AutoScroll = false; _menu.HorizontalScroll.Maximum = 0; _menu.HorizontalScroll.Visible = false; _menu.AutoScroll = true;
            // Fills _menu, registers every page factory and builds the menu bar, which needs those
            // factories.
            BuildMenu(_menu);

            // Licence card and version panel. Its paint picks colours from License: red when
            // read-only, amber when License.Warn is set, and green otherwise.
            _sideBottom = new Panel { Dock = DockStyle.Bottom, Height = Ui.S(170), BackColor = Ui.Sidebar };
            _sideBottom.Paint += delegate(object sender, PaintEventArgs e)
            {
                Graphics g = e.Graphics; g.SmoothingMode = SmoothingMode.AntiAlias;
                int w2 = _sideBottom.Width, h = _sideBottom.Height;
                Gfx.Mountains(g, new Rectangle(0, 0, w2, Ui.S(100)));
                if (NavButton.Collapsed)
                {
                    // In collapsed mode, only a status icon is drawn under the artwork.
                    bool ro0 = License.ReadOnly;
                    Icons.Draw(g, ro0 ? "\uE72E" : "\uEA18", ro0 ? "!" : "OK", new Rectangle(0, h - Ui.S(70), w2, Ui.S(40)),
                        ro0 ? Color.FromArgb(248, 113, 113) : Color.FromArgb(52, 211, 153), 15);
                    return;
                }
                Rectangle card = new Rectangle(Ui.S(18), h - Ui.S(104), w2 - Ui.S(36), Ui.S(62));
                bool ro = License.ReadOnly, warn = License.Warn;
                Gfx.FillRound(g, card, Ui.S(12), Color.FromArgb(225, 21, 33, 92));
                Gfx.DrawRound(g, card, Ui.S(12), Color.FromArgb(40, 255, 255, 255));
                Color accent = ro ? Color.FromArgb(248, 113, 113) : warn ? Color.FromArgb(251, 191, 36) : Color.FromArgb(52, 211, 153);
                Icons.Draw(g, ro ? "\uE72E" : "\uEA18", ro ? "!" : "OK", new Rectangle(card.X + Ui.S(10), card.Y, Ui.S(30), card.Height), accent, 17);
                // The first line is "Read-only mode", "Free trial", "Licence expiring" or
                // "Licensed", checked in that order.
                string line1 = ro ? "Read-only mode" : License.State == LicenseState.Trial ? "Free trial" : warn ? "Licence expiring" : "Licensed";
                // For a trial, the second line shows trial days left. For a key with an expiry
                // date, it shows the days left, or the expiry date once DaysLeft is negative. With
                // no expiry date it shows "No product key".
                string line2 = License.IsTrial ? License.TrialDaysLeft + " days left" : License.Expires.HasValue ? (License.DaysLeft >= 0 ? License.DaysLeft + " days left" : "Expired " + License.Expires.Value.ToString("yyyy-MM-dd")) : "No product key";
                using (Font f = Ui.F(10, FontStyle.Bold))
                    TextRenderer.DrawText(g, line1, f, new Point(card.X + Ui.S(50), card.Y + Ui.S(12)), Color.White, TextFormatFlags.NoPrefix);
                using (Font f = Ui.F(8.5f))
                    TextRenderer.DrawText(g, line2, f, new Point(card.X + Ui.S(50), card.Y + Ui.S(33)), accent, TextFormatFlags.NoPrefix);
                using (Font f = Ui.F(8.5f))
                    TextRenderer.DrawText(g, "Version " + AppConfig.AppVersion, f, new Rectangle(0, h - Ui.S(32), w2, Ui.S(20)),
                        Color.FromArgb(190, 199, 235), TextFormatFlags.HorizontalCenter);
            };
            _sideBottom.Click += delegate { Navigate("License & Updates"); };
            _sideBottom.Cursor = Cursors.Hand;
            // Kept as _licCard so UpdateBadges can repaint it when the licence state changes.
            _licCard = _sideBottom;

            // The logo is added after the menu, so it docks to the top first and the menu fills
            // the space below it.
            _sidebar.Controls.Add(_menu);
            _sidebar.Controls.Add(_logo);
        }

        /// <summary>
        /// Screen area of the licence text in the status bar, written by the status paint handler.
        /// Rectangle.Empty means that text was not drawn, and then clicks there do nothing.
        /// </summary>
        Rectangle _licHit;
        Timer _clock;
        /// <summary>
        /// Progress text reported by the running backup. Null means the status bar shows the
        /// generic backup text.
        /// </summary>
        string _bkProgress;
        Label _crumb;
        RoundButton _licBadge, _updBadge, _bell, _companyBtn;
        Timer _noticeTimer;
        string _currentName;
        /// <summary>
        /// Exit reasons read after the form closes. SwitchCompany also sets LoggedOut, and
        /// RestartUi is set by ChangeDesign. Either one suppresses the exit prompt.
        /// </summary>
        public bool SwitchCompany, RestartUi;
        Panel _titleBox, _status;
        Panel _bellBox, _licCard, _sideBottom;
        TextBox _search;
        Panel _searchBox;
        SearchPopup _searchPop;
        /// <summary>
        /// Time the search popup was last made visible. The focus-loss handler uses it to ignore
        /// focus changes in the first 400 ms.
        /// </summary>
        DateTime _popShownAt;
        /// <summary>
        /// Debounce timer. Each keystroke restarts it, so a search runs 250 ms after the last
        /// change rather than on every key.
        /// </summary>
        Timer _searchTimer;
        /// <summary>
        /// _curGroup is the section panel that new Nav buttons go into while the menu is built. It
        /// is null for top-level buttons.
        /// </summary>
        FlowLayoutPanel _menu, _curGroup;
        MenuStrip _menuBar;
        string _pageGlyph = "\uE80F";

        /// <summary>
        /// Builds the rounded search box in the middle of the top bar and wires its typing,
        /// keyboard and focus handling to the popup that RunSearch shows.
        /// </summary>
        void BuildSearch()
        {
            Panel host = new Panel { Dock = DockStyle.Fill, BackColor = Skin.TopBar, Padding = new Padding(Ui.S(10), Ui.S(14), Ui.S(10), 0) };
            _searchBox = new Panel { Height = Ui.S(40), BackColor = Skin.TopBar, Cursor = Cursors.IBeam };
            _search = new TextBox { BorderStyle = BorderStyle.None, Font = Ui.F(10.5f), BackColor = Color.FromArgb(243, 245, 251), ForeColor = Ui.Text };
            _searchBox.Controls.Add(_search);
            host.Controls.Add(_searchBox);
            // Lays out the box for the host's current width. Example: a host 400 scaled pixels
            // wide gives a box 380 wide, because the width is the smaller of 560 and host width
            // minus 20. A host 190 wide gives 170, which is under 180, so the box is hidden.
            Action place = delegate
            {
                int w2 = Math.Min(Ui.S(560), host.ClientSize.Width - Ui.S(20));
                _searchBox.Visible = w2 >= Ui.S(180);
                _searchBox.SetBounds(Ui.S(10), Ui.S(14), Math.Max(0, w2), Ui.S(40));
                // The text box starts 40 px in, past the search icon, and stops 70 px before the
                // right edge, leaving room for the "Ctrl+K" chip. It is never narrower than 10.
                // For a 560-wide box, that gives a 450-wide text box.
                _search.SetBounds(Ui.S(40), (Ui.S(40) - _search.PreferredHeight) / 2, Math.Max(10, _searchBox.Width - Ui.S(40) - Ui.S(70)), _search.PreferredHeight);
                _searchBox.Invalidate();
            };
            host.Resize += delegate { place(); };
            _searchBox.Paint += delegate(object sender, PaintEventArgs e)
            {
                Graphics g = e.Graphics;
                g.SmoothingMode = SmoothingMode.AntiAlias;
                Rectangle rr = new Rectangle(0, 0, _searchBox.Width - 1, _searchBox.Height - 1);
                Gfx.FillRound(g, rr, Ui.S(20), Color.FromArgb(243, 245, 251));
                // The border changes colour and thickness while the text box has focus.
                // TextChanged and the focus handlers invalidate the panel so this is redrawn.
                Gfx.DrawRound(g, rr, Ui.S(20), _search.Focused ? Gfx.Pill1 : Color.FromArgb(222, 227, 242), _search.Focused ? 1.5f : 1f);
                Icons.Draw(g, "\uE721", "?", new Rectangle(Ui.S(12), 0, Ui.S(22), rr.Height), Ui.Muted, 11);
                // The placeholder hint is painted by hand while the text box is empty. The text
                // box itself has no hint.
                if (_search.Text == string.Empty)
                    TextRenderer.DrawText(g, "Search parties, products, bills, vouchers, menu ...", Ui.F(10), new Rectangle(Ui.S(42), 0, rr.Width - Ui.S(110), rr.Height), Color.FromArgb(140, 150, 180), TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix | TextFormatFlags.SingleLine | TextFormatFlags.VerticalCenter);
                Rectangle kb = new Rectangle(rr.Right - Ui.S(62), Ui.S(9), Ui.S(52), Ui.S(22));
                Gfx.FillRound(g, kb, Ui.S(6), Color.White);
                Gfx.DrawRound(g, kb, Ui.S(6), Color.FromArgb(222, 227, 242));
                TextRenderer.DrawText(g, "Ctrl+K", Ui.F(8), kb, Ui.Muted, TextFormatFlags.HorizontalCenter | TextFormatFlags.NoPrefix | TextFormatFlags.VerticalCenter);
            };
            _searchBox.Click += delegate { _search.Focus(); };
            _search.TextChanged += delegate { _searchBox.Invalidate(); _searchTimer.Stop(); _searchTimer.Start(); };
            // Coming back to a box that already holds text reopens the popup with fresh results.
            _search.GotFocus += delegate { _searchBox.Invalidate(); if (_search.Text.Trim() != string.Empty) RunSearch(); };
            _search.LostFocus += delegate
            {
                _searchBox.Invalidate();
                // a click INSIDE the form still leaves the textbox and deactivates the form;
                // do not close on that - wait until the user really left the window
                BeginInvoke(new Action(delegate
                {
                    if (_searchPop != null && _searchPop.Visible && !_search.Focused && !Object.ReferenceEquals(Form.ActiveForm, _searchPop) && !_searchPop.ContainsFocus)
                    {
                        // Ignores focus loss in the first 400 ms after the popup appears, which
                        // covers the focus change caused by showing it.
                        if ((DateTime.Now - _popShownAt).TotalMilliseconds < 400) return;
                        // A pointer inside the popup means the user is clicking a result, so the
                        // popup stays open.
                        if (_searchPop.ClientRectangle.Contains(_searchPop.PointToClient(Cursor.Position))) return;
                        _searchPop.Hide();
                    }
                }));
            };
            Deactivate += delegate
            {
                BeginInvoke(new Action(delegate
                {
                    // After the window loses activation, the popup is hidden only when neither
                    // this form nor the popup is the active form.
                    if (_searchPop != null && _searchPop.Visible && !Object.ReferenceEquals(Form.ActiveForm, _searchPop) && !Object.ReferenceEquals(Form.ActiveForm, this)) _searchPop.Hide();
                }));
            };
            _search.KeyDown += delegate(object sender, KeyEventArgs e)
            {
                // Up and Down move the popup selection and are always swallowed, so the caret in
                // the box does not move.
                if (e.KeyCode == Keys.Down) { if (_searchPop != null && _searchPop.Visible) _searchPop.MoveSel(1); e.SuppressKeyPress = e.Handled = true; }
                else if (e.KeyCode == Keys.Up) { if (_searchPop != null && _searchPop.Visible) _searchPop.MoveSel(-1); e.SuppressKeyPress = e.Handled = true; }
                else if (e.KeyCode == Keys.Return)
                {
                    e.SuppressKeyPress = e.Handled = true;
                    _searchTimer.Stop();
                    // Enter cancels the pending debounce and, if no popup is showing, searches at
                    // once. It then opens the selected hit, if any.
                    if (_searchPop == null || !_searchPop.Visible) RunSearch();
                    if (_searchPop != null && _searchPop.Selected != null) PickSearch(_searchPop.Selected);
                }
                else if (e.KeyCode == Keys.Escape) { e.SuppressKeyPress = e.Handled = true; CloseSearch(true); }
            };
            _searchTimer = new Timer { Interval = 250 };
            _searchTimer.Tick += delegate { _searchTimer.Stop(); RunSearch(); };
            FormClosed += delegate { _searchTimer.Stop(); };
            // The popup is placed in screen coordinates, so moving the main window hides it rather
            // than leaving it behind.
            Move += delegate { if (_searchPop != null) _searchPop.Hide(); };
            _top.Controls.Add(host);
            // The top bar's side panels are added before this, so bringing the fill host to the
            // front makes it take the middle space between them.
            host.BringToFront();
            place();
        }

        /// <summary>
        /// Runs the global search for the trimmed text and shows or updates the popup under the
        /// search box. Empty text only hides the popup.
        /// </summary>
        void RunSearch()
        {
            string text = _search.Text.Trim();
            if (text == string.Empty) { if (_searchPop != null) _searchPop.Hide(); return; }
            // The popup is created lazily, kept for reuse, and rebuilt only after it has been
            // disposed. Its events are therefore wired once per popup instance.
            if (_searchPop == null || _searchPop.IsDisposed)
            {
                _searchPop = new SearchPopup();
                _searchPop.Picked += PickSearch;
                _searchPop.Escape += delegate { CloseSearch(true); };
                // Characters typed while the popup has focus are sent back to the box. Char 8 is
                // backspace, which removes the last character, and any other character is
                // appended. Focus and the caret go back to the end of the box.
                _searchPop.TypedChar += delegate(char c)
                {
                    Activate();
                    _search.Focus();
                    if (c == (char)8) { if (_search.Text.Length > 0) _search.Text = _search.Text.Substring(0, _search.Text.Length - 1); }
                    else _search.Text += c;
                    _search.SelectionStart = _search.Text.Length;
                };
                // If the popup gets activated while the pointer is outside it, focus is handed
                // back to the search box so typing continues there.
                _searchPop.Activated += delegate
                {
                    BeginInvoke(new Action(delegate
                    {
                        if (_searchPop.Visible && !_searchPop.ClientRectangle.Contains(_searchPop.PointToClient(Cursor.Position)))
                        {
                            Activate();
                            _search.Focus();
                            _search.SelectionStart = _search.Text.Length;
                        }
                    }));
                };
            }
            List<SearchHit> hits;
            // The search also gets the menu page names and their icons, so menu entries can be
            // hits. Any exception gives an empty list, and the popup still opens.
            try { hits = GlobalSearch.Find(text, _nav.Select(delegate(Button b) { return (string)b.Tag; }), _glyphs); }
            catch (Exception) { hits = new List<SearchHit>(); }
            // The popup is at least 480 scaled pixels wide, or as wide as the search box if that
            // is wider.
            int w = Math.Max(_searchBox.Width, Ui.S(480));
            _searchPop.SetHits(text, hits, w);
            Point p = _searchBox.PointToScreen(new Point(0, _searchBox.Height + Ui.S(6)));
            Rectangle wa = Screen.FromControl(this).WorkingArea;
            // Keeps the popup inside the screen's working area. Example: X 1500, width 480 and a
            // right edge of 1920 would end at 1980, so X becomes 1920 minus 480 minus 8, which is
            // 1432.
            if (p.X + w > wa.Right) p.X = wa.Right - w - Ui.S(8);
            _searchPop.Location = p;
            // The shown-at time is stamped only when the popup goes from hidden to visible, not on
            // each result update.
            if (!_searchPop.Visible) { _popShownAt = DateTime.Now; _searchPop.Show(this); }
            _searchPop.Invalidate();
        }

        /// <summary>
        /// The popup is closed before the hit is opened, so a hit that navigates or opens a dialog
        /// is not covered by the popup. Errors from opening go through Ui.Try.
        /// </summary>
        void PickSearch(SearchHit h)
        {
            CloseSearch(false);
            Ui.Try(delegate { h.Open(); });
        }

        /// <summary>
        /// Both paths empty the box. Only a non-clearing close, the one used after picking a hit,
        /// also moves focus to the current page.
        /// </summary>
        void CloseSearch(bool clear)
        {
            if (_searchPop != null) _searchPop.Hide();
            if (clear) _search.Text = string.Empty;
            else { _search.Text = string.Empty; if (_current != null) _current.Focus(); }
        }

        /// <summary>
        /// Flips the collapsed flag and resizes the sidebar, logo and every button to match. The
        /// new state is saved as "1" or "0", and a failure to save is ignored.
        /// </summary>
        void ToggleSidebar()
        {
            NavButton.Collapsed = !NavButton.Collapsed;
            SuspendLayout();
            _sidebar.Width = SideW;
            _logo.Height = NavButton.Collapsed ? Ui.S(90) : Ui.S(128);
            int bw = SideW - Ui.S(34);
            // Top-level buttons and section headers are NavButtons directly in the menu. The
            // section panels are not, so their child buttons are resized one level down.
            foreach (Control c in _menu.Controls)
            {
                if (c is NavButton) c.Width = bw;
                else foreach (Control b in c.Controls) b.Width = bw;
            }
            ResumeLayout();
            // Invalidates child controls too, because the logo, buttons and licence card all read
            // NavButton.Collapsed when painting.
            _sidebar.Invalidate(true);
            try { AppConfig.Set("SidebarCollapsed", NavButton.Collapsed ? "1" : "0"); } catch { }
        }

        /// <summary>
        /// Adds the sidebar sections and page buttons allowed by the user's permissions and
        /// settings, and registers each page's factory through Nav. It then builds the menu bar
        /// from whatever got registered.
        /// </summary>
        void BuildMenu(FlowLayoutPanel menu)
        {
            // "MAIN" only resets the current group, so Dashboard and Calendar become top-level
            // buttons with no header.
            Section(menu, "MAIN", null);
            Nav(menu, "Dashboard", delegate { return new DashboardPage(); }, "\uE80F", "D");
            if (App.UseCalendar)
                Nav(menu, "Calendar", delegate { return new CalendarPage(); }, "\uE787", "C");

            bool canReport = Perm.Has("reports");
            bool canSales = Perm.Has("sales");
            bool canPurchase = Perm.Has("purchase");

            // A section header is added only when at least one of its pages can appear. Inventory,
            // Parties, Accounting and System headers are always added.
            if (canSales || canReport)
            {
                Section(menu, "Sales", "\uE7BF");
                if (canSales) Nav(menu, "Sales Invoice", delegate { return new InvoiceListPage("S"); }, "\uE7BF", "S");
                if (canSales) Nav(menu, "Sales Return", delegate { return new InvoiceListPage("SR"); }, "\uE7A7", "SR");
                if (canReport) Nav(menu, "Sales Register", ReportDefs.SalesBook, "\uE82D", "SB");
                if (canReport) Nav(menu, "Bill Book", delegate { return new BillBookPage(); }, "\uE82D", "BB");
            }
            if (canPurchase || canReport)
            {
                Section(menu, "Purchase", "\uE719");
                if (canPurchase) Nav(menu, "Purchase Invoice", delegate { return new InvoiceListPage("P"); }, "\uE719", "P");
                if (canPurchase) Nav(menu, "Purchase Return", delegate { return new InvoiceListPage("PR"); }, "\uE7A7", "PR");
                if (canReport) Nav(menu, "Purchase Register", ReportDefs.PurchaseBook, "\uE82D", "PB");
            }
            Section(menu, "Inventory", "\uE7B8");
            Nav(menu, "Products", delegate { return new ProductPage(); }, "\uE7B8", "Pr");
            if (canReport)
            {
                Nav(menu, "Stock Summary", ReportDefs.Stock, "\uE7B8", "St");
                Nav(menu, "Product Ledger", ReportDefs.ProductMovement, "\uE8AB", "PL");
                Nav(menu, "Batch-wise Stock", ReportDefs.BatchStock, "\uE8FD", "B");
                Nav(menu, "Low Stock", ReportDefs.LowStock, "\uE7BA", "LS");
                if (App.UseExpiry) Nav(menu, "Expiry Report", ReportDefs.ExpiryReport, "\uE7BA", "E");
            }
            Section(menu, "Parties", "\uE716");
            Nav(menu, "Parties", delegate { return new PartyPage(); }, "\uE716", "Pa");
            if (canReport) Nav(menu, "Party Statement", ReportDefs.PartyStatement, "\uE8A5", "PS");
            Section(menu, "Accounting", "\uE8F1");
            if (Perm.Has("vouchers")) Nav(menu, "Vouchers", delegate { return new VoucherListPage(); }, "\uE70F", "V");
            if (Perm.Has("vouchers")) Nav(menu, "Cheque Register", delegate { return new ChequePage(); }, "\uE8C7", "Q");
            if (canReport) Nav(menu, "Ledger", ReportDefs.Ledger, "\uE9D5", "L");
            Nav(menu, "Chart of Accounts", delegate { return new AccountsPage(); }, "\uE8F1", "A");
            Nav(menu, "Opening Balances", delegate { return new OpeningPage(); }, "\uE8DA", "O");
            if (App.Session.IsAdmin) Nav(menu, "Fiscal Years", delegate { return new FiscalYearPage(); }, "\uE787", "FY");
            if (canReport)
            {
                Section(menu, "Financial Statements", "\uE9D2");
                Nav(menu, "Trial Balance", ReportDefs.TrialBalance, "\uE9D5", "TB");
                Nav(menu, "Profit & Loss", ReportDefs.ProfitLoss, "\uE9D2", "PL");
                Nav(menu, "Balance Sheet", ReportDefs.BalanceSheet, "\uE9F9", "BS");
                Nav(menu, "Annex 13", ReportDefs.Annex13, "\uE9F9", "13");
            }
            Section(menu, "System", "\uE713");
            if (Perm.Has("backup")) Nav(menu, "Backup & Restore", delegate { return new BackupPage(); }, "\uE753", "Bk");
            if (Perm.Has("audit")) Nav(menu, "Audit Trail", delegate { return new AuditTrailPage(); }, "\uEA18", "AT");
            if (App.Session.IsAdmin) Nav(menu, "Users & Roles", delegate { return new UsersPage(); }, "\uE716", "U");
            if (App.Session.IsAdmin) Nav(menu, "Settings", delegate { return new SettingsPage(); }, "\uE713", "S");
            if (App.Session.IsAdmin) Nav(menu, "License & Updates", delegate { return new LicensePage(); }, "\uE192", "K");

            // Marks the final button of each section as Last, so it can be drawn as the end of its
            // group.
            foreach (KeyValuePair<Button, FlowLayoutPanel> g in _groups)
                for (int i = 0; i < g.Value.Controls.Count; i++)
                {
                    NavButton k = g.Value.Controls[i] as NavButton;
                    if (k != null) k.Last = (i == g.Value.Controls.Count - 1);
                }
            // Must come after all Nav calls, because the menu bar only adds entries for names
            // already in _factories.
            BuildMenuBar();
        }

        /// <summary>
        /// Rebuilds the menu after a permission or settings change. It tries to stay on the current
        /// page and falls back to Dashboard when that page is no longer registered.
        /// </summary>
        public void RebuildSidebar()
        {
            string keep = _current != null ? _currentName : "Dashboard";
            _menu.SuspendLayout();
            // Clears everything the previous build filled, so Section and Nav start from an empty
            // state.
            foreach (Control c in _menu.Controls) c.Dispose();
            _menu.Controls.Clear();
            _groups.Clear(); _groupOf.Clear(); _nav.Clear(); _factories.Clear();
            _curGroup = null;
            BuildMenu(_menu);
            _menu.ResumeLayout();
            if (!_factories.ContainsKey(keep)) keep = "Dashboard";
            // Cached pages whose names are no longer registered are dropped. The page on screen is
            // only removed from the cache, not disposed, because it is still in the content panel
            // until Navigate replaces it.
            foreach (string k in new List<string>(_pages.Keys))
                if (!_factories.ContainsKey(k))
                {
                    if (!Object.ReferenceEquals(_pages[k], _current)) _pages[k].Dispose();
                    _pages.Remove(k);
                }
            Navigate(keep);
        }

        /// <summary>
        /// Adds a collapsible section: a header button plus a hidden panel that later Nav calls
        /// fill, because the panel becomes _curGroup.
        /// </summary>
        void Section(Control menu, string text, string glyph)
        {
            if (text == "MAIN") { _curGroup = null; return; }
            var head = new NavButton
            {
                Caption = text, Glyph = glyph, Fallback = text.Substring(0, 1),
                IsHeader = true, Tag = text,
                BackColor = Ui.Sidebar, Font = Ui.F(10.5f), Width = SideW - Ui.S(34), Height = Ui.S(38),
                Margin = new Padding(Ui.S(12), Ui.S(2), Ui.S(2), Ui.S(2))
            };
            head.FlatAppearance.BorderSize = 0;
            var panel = new FlowLayoutPanel
            {
                FlowDirection = FlowDirection.TopDown, WrapContents = false, AutoSize = true,
                AutoSizeMode = AutoSizeMode.GrowAndShrink, Margin = new Padding(0, 0, 0, Ui.S(4)),
                BackColor = Ui.Sidebar, Visible = false
            };
            // Clicking a header toggles its panel. Through OpenGroup, opening one section closes
            // all the others.
            head.Click += delegate { OpenGroup(panel, !panel.Visible); };
            menu.Controls.Add(head);
            menu.Controls.Add(panel);
            _groups.Add(new KeyValuePair<Button, FlowLayoutPanel>(head, panel));
            _curGroup = panel;
        }

        /// <summary>
        /// Shows only the given section panel when open is true, and hides every panel when it is
        /// false or the panel is null. Header arrows follow the visibility.
        /// </summary>
        void OpenGroup(FlowLayoutPanel panel, bool open)
        {
            SuspendLayout();
            foreach (var kv in _groups)
            {
                kv.Value.Visible = (kv.Value == panel && open);
                ((NavButton)kv.Key).Expanded = kv.Value.Visible;
                kv.Key.Invalidate();
            }
            ResumeLayout();
            if (open && panel.Controls.Count > 0)
            {
                Control last = panel.Controls[panel.Controls.Count - 1];
                Button head = _groups.Find(delegate(KeyValuePair<Button, FlowLayoutPanel> g) { return g.Value == panel; }).Key;
                // Scrolling is posted until after layout, so the header and item positions are
                // final.
                BeginInvoke(new Action(delegate
                {
                    // AutoScrollPosition reports a negative Y, so this gives the current scroll
                    // offset as a positive number.
                    int top = -_menu.AutoScrollPosition.Y;
                    // Measures how far the section's last button extends below the visible area,
                    // with 8 px of margin. Example: client height 500, panel top 300 and
                    // last.Bottom 280 give 300 + 280 + 8 - 500 = 88.
                    int overflow = last.Parent.Top + last.Bottom + Ui.S(8) - _menu.ClientSize.Height;
                    // Scrolls down by the overflow, but never so far that the header goes above 4
                    // px from the top. With a header at 262, the step is the smaller of 88 and
                    // 258, which is 88.
                    if (overflow > 0) top += Math.Min(overflow, head.Top - Ui.S(4));
                    else if (head.Top < 0) top += head.Top - Ui.S(4);
                    // The offset is clamped at 0, because a negative scroll value is not valid.
                    _menu.AutoScrollPosition = new Point(0, Math.Max(0, top));
                }));
            }
        }

        /// <summary>
        /// Registers a page under its name and adds its button, either inside the current section
        /// or at the top level. Calling it again with the same name replaces the factory and icon
        /// but adds another button.
        /// </summary>
        void Nav(Control menu, string name, Func<Page> factory, string glyph, string fallback)
        {
            _factories[name] = factory;
            _glyphs[name] = glyph;
            // Buttons inside a section are indented, shorter and use a smaller regular font.
            // Top-level buttons are bold.
            bool sub = (_curGroup != null);
            var b = new NavButton
            {
                Caption = name, Glyph = glyph, Fallback = fallback, Indent = sub, Tag = name,
                BackColor = Ui.Sidebar, Font = Ui.F(sub ? 9.5f : 10.5f, sub ? FontStyle.Regular : FontStyle.Bold),
                Width = SideW - Ui.S(34), Height = Ui.S(sub ? 31 : 38),
                Margin = new Padding(Ui.S(12), Ui.S(sub ? 1 : 3), Ui.S(2), Ui.S(sub ? 1 : 3))
            };
            b.FlatAppearance.BorderSize = 0;
            b.Click += delegate { Navigate(name); };
            _nav.Add(b);
            if (sub)
            {
                _curGroup.Controls.Add(b);
                // Records the owning section, so Navigate can open it and mark its header.
                _groupOf[name] = _curGroup;
            }
            else menu.Controls.Add(b);
        }

        /// <summary>
        /// Fills the menu bar from the registered pages. The strip is created on the first call and
        /// only has its items replaced on later calls, such as from RebuildSidebar.
        /// </summary>
        void BuildMenuBar()
        {
            if (_menuBar == null)
            {
                _menuBar = new MenuStrip
                {
                    Dock = DockStyle.Top,
                    Font = Ui.F(9.5f),
                    BackColor = Skin.TopBar,
                    ForeColor = Ui.Text,
                    GripStyle = ToolStripGripStyle.Hidden,
                    Padding = new Padding(Ui.S(8), Ui.S(2), 0, Ui.S(2)),
                    Renderer = new ToolStripProfessionalRenderer(new MenuColors()) { RoundedEdges = false }
                };
                _menuBar.Paint += delegate(object sender, PaintEventArgs e)
                {
                    using (Pen p = new Pen(Ui.Border)) e.Graphics.DrawLine(p, 0, _menuBar.Height - 1, _menuBar.Width, _menuBar.Height - 1);
                };
            }
            _menuBar.Items.Clear();

            Func<string, ToolStripMenuItem> top = delegate(string t) { return new ToolStripMenuItem(t) { Padding = new Padding(Ui.S(6), 0, Ui.S(6), 0) }; };
            // ShortcutKeyDisplayString only shows the key text beside the item. Alt+B, Ctrl+K,
            // Ctrl+Shift+C and the others are handled in ProcessCmdKey. Each action runs inside
            // Ui.Try.
            Action<ToolStripMenuItem, string, string, Action> add = delegate(ToolStripMenuItem m, string text, string keys, Action act)
            {
                var it = new ToolStripMenuItem(text);
                it.ShortcutKeyDisplayString = keys;
                it.Click += delegate { Ui.Try(act); };
                m.DropDownItems.Add(it);
            };
            // Adds an entry only for pages registered for this user. The "&" is doubled so "Profit
            // & Loss" shows the ampersand instead of making an access key.
            Action<ToolStripMenuItem, string, string> nav = delegate(ToolStripMenuItem m, string name, string keys)
            {
                if (_factories.ContainsKey(name))
                    add(m, name.Replace("&", "&&"), keys, delegate { Navigate(name); });
            };
            // Opens the page and then sends the key to it through PageKey. This is how "New Sales
            // Bill" becomes Sales Invoice followed by F5. Keys.None skips the key.
            Action<ToolStripMenuItem, string, string, string, Keys> enter = delegate(ToolStripMenuItem m, string text, string keys, string name, Keys k)
            {
                if (_factories.ContainsKey(name))
                    add(m, text, keys, delegate { Navigate(name); if (k != Keys.None) PageKey(k); });
            };
            // Skips a separator at the start of a menu or right after another separator. Trailing
            // separators are removed after all items are added.
            Action<ToolStripMenuItem> sep = delegate(ToolStripMenuItem m)
            {
                if (m.DropDownItems.Count > 0 && !(m.DropDownItems[m.DropDownItems.Count - 1] is ToolStripSeparator))
                    m.DropDownItems.Add(new ToolStripSeparator());
            };

            ToolStripMenuItem mFile = top("&File");
            add(mFile, "Switch Company", "Ctrl+Shift+C", DoSwitchCompany);
            add(mFile, "Lock Screen", "Ctrl+L", delegate { IdleLock.LockNow(false); });
            add(mFile, "Change Password", null, delegate { using (ChangePasswordForm cp = new ChangePasswordForm(false)) cp.ShowDialog(this); });
            // The caption names the other design. This works because the whole menu bar is
            // rebuilt, and the form is reopened after a design change.
            add(mFile, Skin.Classic ? "Switch to Modern Design" : "Switch to Classic Design", null, delegate { ChangeDesign(!Skin.Classic); });
            sep(mFile);
            // Logging out writes an audit entry and sets LoggedOut before closing, so the closing
            // handler neither asks to confirm nor waits for a backup.
            add(mFile, "Logout", null, delegate { if (Ui.Confirm("Log out of BRANOLIO?")) { Zenretra.Core.Audit.Act("LOGOUT", "Signed out", string.Empty); LoggedOut = true; Close(); } });
            add(mFile, "Exit", "Alt+F4", Close);

            ToolStripMenuItem mEntry = top("&Entry");
            enter(mEntry, "New Sales Bill", "Alt+B, F5", "Sales Invoice", Keys.F5);
            enter(mEntry, "New Sales Return", null, "Sales Return", Keys.F5);
            sep(mEntry);
            enter(mEntry, "New Purchase Bill", "Alt+P, F5", "Purchase Invoice", Keys.F5);
            enter(mEntry, "New Purchase Return", null, "Purchase Return", Keys.F5);
            sep(mEntry);
            enter(mEntry, "Receipt (Cash / Bank In)", null, "Vouchers", Keys.F6);
            enter(mEntry, "Payment (Cash / Bank Out)", null, "Vouchers", Keys.F7);
            enter(mEntry, "Journal Voucher", "Alt+V, F5", "Vouchers", Keys.F5);
            enter(mEntry, "Cheque Register", null, "Cheque Register", Keys.None);

            ToolStripMenuItem mMaster = top("&Master");
            nav(mMaster, "Parties", null);
            nav(mMaster, "Products", null);
            sep(mMaster);
            nav(mMaster, "Chart of Accounts", null);
            nav(mMaster, "Opening Balances", null);
            nav(mMaster, "Fiscal Years", null);

            ToolStripMenuItem mRep = top("&Reports");
            nav(mRep, "Sales Register", null);
            nav(mRep, "Purchase Register", null);
            nav(mRep, "Bill Book", null);
            sep(mRep);
            nav(mRep, "Stock Summary", null);
            nav(mRep, "Batch-wise Stock", null);
            nav(mRep, "Low Stock", null);
            nav(mRep, "Product Ledger", null);
            sep(mRep);
            nav(mRep, "Party Statement", null);
            nav(mRep, "Ledger", null);
            sep(mRep);
            nav(mRep, "Trial Balance", null);
            nav(mRep, "Profit & Loss", null);
            nav(mRep, "Balance Sheet", null);
            nav(mRep, "Annex 13", null);

            ToolStripMenuItem mSet = top("&Settings");
            nav(mSet, "Settings", null);
            nav(mSet, "Users & Roles", null);
            sep(mSet);
            nav(mSet, "Backup & Restore", null);
            nav(mSet, "Audit Trail", null);
            nav(mSet, "License & Updates", null);

            ToolStripMenuItem mHelp = top("&Help");
            add(mHelp, "Keyboard Shortcuts", null, delegate
            {
                Ui.Info("BRANOLIO keyboard shortcuts\n\nAlt+B   Sales bills          Alt+P   Purchase bills\nAlt+V   Vouchers             Alt+D   Dashboard\nF5      New entry on the open page\nCtrl+K  Search anything\nCtrl+L  Lock screen\nCtrl+Shift+C  Switch company\n\nIn a bill:  Enter next cell, F2 list, F3 new party, F4 new product, Ctrl+S save, Ctrl+P print, Esc close");
            });
            add(mHelp, "About BRANOLIO", null, delegate { Ui.Info("BRANOLIO - Accounting & Billing ERP\nVersion " + Application.ProductVersion + "\n\nSmarter Business. Brighter Future."); });

            // Removes trailing separators, turns off the image margin, and leaves out any top menu
            // that ended up empty. For example, Settings disappears for a user allowed none of its
            // pages.
            foreach (ToolStripMenuItem m in new ToolStripMenuItem[] { mFile, mEntry, mMaster, mRep, mSet, mHelp })
            {
                while (m.DropDownItems.Count > 0 && m.DropDownItems[m.DropDownItems.Count - 1] is ToolStripSeparator)
                    m.DropDownItems.RemoveAt(m.DropDownItems.Count - 1);
                ToolStripDropDownMenu dm = m.DropDown as ToolStripDropDownMenu;
                if (dm != null) dm.ShowImageMargin = false;
                if (m.DropDownItems.Count > 0) _menuBar.Items.Add(m);
            }
        }

        /// <summary>
        /// Menu bar colours for the two designs. Each property reads Skin.Classic when accessed, so
        /// the colours follow the current design.
        /// </summary>
        sealed class MenuColors : ProfessionalColorTable
        {
            /// <summary>
            /// One highlight colour is used for both hovered and pressed items, with a matching
            /// border.
            /// </summary>
            static Color Hi { get { return Skin.Classic ? Color.FromArgb(253, 238, 189) : Color.FromArgb(238, 242, 255); } }
            static Color HiBorder { get { return Skin.Classic ? Color.FromArgb(227, 180, 72) : Color.FromArgb(199, 210, 254); } }
            public override Color MenuStripGradientBegin { get { return Skin.Classic ? Color.FromArgb(250, 252, 255) : Color.White; } }
            public override Color MenuStripGradientEnd { get { return Skin.Classic ? Color.FromArgb(220, 231, 247) : Color.White; } }
            public override Color MenuItemSelected { get { return Hi; } }
            public override Color MenuItemSelectedGradientBegin { get { return Hi; } }
            public override Color MenuItemSelectedGradientEnd { get { return Hi; } }
            public override Color MenuItemPressedGradientBegin { get { return Hi; } }
            public override Color MenuItemPressedGradientEnd { get { return Hi; } }
            public override Color MenuItemBorder { get { return HiBorder; } }
            public override Color MenuBorder { get { return Color.FromArgb(214, 220, 234); } }
            public override Color ToolStripDropDownBackground { get { return Color.White; } }
            public override Color ImageMarginGradientBegin { get { return Color.White; } }
            public override Color ImageMarginGradientMiddle { get { return Color.White; } }
            public override Color ImageMarginGradientEnd { get { return Color.White; } }
            public override Color SeparatorDark { get { return Color.FromArgb(228, 232, 242); } }
            public override Color SeparatorLight { get { return Color.White; } }
        }

        /// <summary>
        /// Puts the shortened company name on the chip, sizes the chip to its text and refreshes
        /// the badges, which also renames the window title.
        /// </summary>
        public void UpdateCompanyChip()
        {
            if (_companyBtn == null) return;
            _companyBtn.Text = Short(App.CompanyName, 26);
            _companyBtn.Width = _companyBtn.GetPreferredSize(Size.Empty).Width;
            UpdateBadges();
        }

        /// <summary>
        /// Reloads today's notices and updates the bell count and colour. A failing load leaves an
        /// empty list instead of an error.
        /// </summary>
        public void RefreshNotifications()
        {
            try { _notices = NotificationService.All(DateTime.Today); }
            catch { _notices = new List<Notice>(); }
            // Before the top bar exists, only the list is refreshed.
            if (_bell == null) return;
            int urgent = 0;
            // Notices at level 1 or above count as urgent and turn the bell into a danger button.
            foreach (Notice x in _notices) if (x.Level >= 1) urgent++;
            _bell.Text = _notices.Count.ToString();
            _bell.Kind = urgent > 0 ? Ui.BtnKind.Danger : Ui.BtnKind.Secondary;
            _bell.ForeColor = urgent > 0 ? Ui.Danger : Ui.Text;
            _bell.Width = _bell.GetPreferredSize(Size.Empty).Width;
            _bell.Invalidate();
            if (_bellBox != null) _bellBox.Invalidate();
        }

        /// <summary>
        /// Opens a fresh notice popup with current notices under the bell. Choosing a notice calls
        /// OpenNotice.
        /// </summary>
        void ShowNotices()
        {
            RefreshNotifications();
            NoticeForm f = new NoticeForm(_notices, OpenNotice);
            Point p = _bellBox.PointToScreen(new Point(0, _bellBox.Height + Ui.S(6)));
            Rectangle wa = Screen.FromControl(this).WorkingArea;
            // The popup's right edge is kept 40 px inside the nearer of the window's right edge
            // and the screen's working-area edge. Its left edge is kept at least 8 px inside the
            // working area. Example: right limit 1880 and width 360 put X at 1520 at most.
            int right = Math.Min(RectangleToScreen(ClientRectangle).Right, wa.Right) - Ui.S(40);
            if (p.X + f.Width > right) p.X = right - f.Width;
            if (p.X < wa.Left + Ui.S(8)) p.X = wa.Left + Ui.S(8);
            f.Location = p;
            f.Show(this);
        }

        /// <summary>
        /// Maps a notice kind to a page. Debtor notices open that party's statement, and any other
        /// kind does nothing.
        /// </summary>
        void OpenNotice(Notice n)
        {
            switch (n.Kind)
            {
                case "Cheque": Navigate("Cheque Register"); break;
                // Expiry and Calendar pages exist only when their features are on, so they are
                // checked before navigating.
                case "Expiry": if (_factories.ContainsKey("Expiry Report")) Navigate("Expiry Report"); break;
                case "Debtor": OpenPartyStatement(n.RefId); break;
                case "Reminder": if (_factories.ContainsKey("Calendar")) Navigate("Calendar"); break;
            }
        }

        /// <summary>
        /// Saves the chosen design for the current user, sets RestartUi and closes the form. The
        /// closing handler then skips the exit prompt. Choosing the current design only shows a
        /// message.
        /// </summary>
        public void ChangeDesign(bool classic)
        {
            if (classic == Skin.Classic) { Ui.Info("BRANOLIO is already using the " + Skin.Name + " design."); return; }
            if (!Ui.Confirm("Change BRANOLIO to the " + (classic ? "Classic" : "Modern") + " design?\n\nThe window is opened again in the new look (you stay logged in).\nSave any entry you are typing first."))
                return;
            Skin.SaveFor(App.Session.Username, classic);
            RestartUi = true;
            Close();
        }

        /// <summary>
        /// Builds the top bar and the status bar, and wires timers, online status, closing checks,
        /// auto backup and the idle lock to the form's lifetime.
        /// </summary>
        void BuildTopBar()
        {
            _top = new Panel { Dock = DockStyle.Top, Height = Ui.S(68), BackColor = Skin.TopBar };
            _top.Paint += delegate(object sender, PaintEventArgs e)
            {
                using (Pen p = new Pen(Ui.Border))
                    e.Graphics.DrawLine(p, 0, _top.Height - 1, _top.Width, _top.Height - 1);
            };
            // The title and breadcrumb labels stay hidden. Navigate still fills their text, and
            // the visible title is painted in _titleBox.
            _title = new Label { Text = string.Empty, Visible = false };

            _crumb = new Label { Text = string.Empty, Visible = false };

            FlowLayoutPanel left = new FlowLayoutPanel
            {
                Dock = DockStyle.Left, AutoSize = true, WrapContents = false,
                BackColor = Skin.TopBar, Padding = new Padding(Ui.S(14), Ui.S(14), 0, 0)
            };
            Label burger = new Label { Width = Ui.S(40), Height = Ui.S(40), Cursor = Cursors.Hand, Margin = new Padding(0, 0, Ui.S(8), 0) };
            burger.Paint += delegate(object sender, PaintEventArgs e)
            {
                Icons.Draw(e.Graphics, "\uE700", "=", new Rectangle(0, 0, burger.Width, burger.Height), Ui.Text, 15f);
            };
            burger.Click += delegate { ToggleSidebar(); };
            new ToolTip().SetToolTip(burger, "Show / hide menu text");
            left.Controls.Add(burger);
            Panel vBar = new Panel { Width = 1, Height = Ui.S(34), BackColor = Ui.Border, Margin = new Padding(0, Ui.S(3), Ui.S(14), 0) };
            left.Controls.Add(vBar);

            // Painted with the current page's icon and title. Navigate resizes and invalidates it
            // on every page change.
            _titleBox = new Panel { Height = Ui.S(40), Width = Ui.S(300), BackColor = Skin.TopBar, Margin = new Padding(0) };
            _titleBox.Paint += delegate(object sender, PaintEventArgs e)
            {
                Graphics g = e.Graphics;
                Icons.Draw(g, _pageGlyph, string.Empty, new Rectangle(0, 0, Ui.S(30), _titleBox.Height), Ui.Text, 15f);
                using (Font f = Ui.F(15.5f, FontStyle.Bold))
                    TextRenderer.DrawText(g, _current == null ? string.Empty : _current.Title, f,
                        new Rectangle(Ui.S(40), 0, _titleBox.Width - Ui.S(40), _titleBox.Height), Ui.Text,
                        TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix | TextFormatFlags.VerticalCenter);
            };
            left.Controls.Add(_titleBox);

            Label fyIcon = new Label { Width = Ui.S(30), Height = Ui.S(40), Margin = new Padding(Ui.S(14), 0, 0, 0) };
            fyIcon.Paint += delegate(object sender, PaintEventArgs e)
            {
                Icons.Draw(e.Graphics, "\uE787", string.Empty, new Rectangle(0, 0, fyIcon.Width, fyIcon.Height), Ui.Text, 13f);
            };
            left.Controls.Add(fyIcon);
            _fy = Ui.Combo(120, false);
            _fy.FlatStyle = FlatStyle.Flat;
            _fy.Font = Ui.F(10.5f);
            _fy.Margin = new Padding(Ui.S(2), Ui.S(8), Ui.S(10), 0);
            // Filled before the change handler is attached, so the first selection does not
            // trigger a page refresh.
            LoadFyCombo();
            _fy.SelectedIndexChanged += delegate
            {
                FiscalYear fy = _fy.SelectedItem as FiscalYear;
                // Ignores selections of the year already in use. This includes selections
                // LoadFyCombo makes later for the same year.
                if (fy == null || (App.Session.Fy != null && App.Session.Fy.Id == fy.Id)) return;
                App.Session.Fy = fy;
                // The chosen year is stored as a setting and the current page reloads its data for
                // that year.
                App.SetSetting("current_fy_id", fy.Id.ToString());
                RefreshCurrent();
                if (_status != null) _status.Invalidate();
            };
            left.Controls.Add(_fy);

            FlowLayoutPanel right = new FlowLayoutPanel
            {
                Dock = DockStyle.Right, AutoSize = true, WrapContents = false,
                Padding = new Padding(0, Ui.S(14), Ui.S(16), 0), BackColor = Skin.TopBar
            };
            // The update badge starts hidden. UpdateBadges shows it only while Online reports a
            // pending update.
            _updBadge = (RoundButton)Ui.IconBtn("\uE895", "Update available", Ui.BtnKind.Success,
                delegate { Navigate("License & Updates"); });
            _updBadge.Visible = false; _updBadge.Margin = new Padding(0, Ui.S(2), Ui.S(8), 0); right.Controls.Add(_updBadge);
            _licBadge = (RoundButton)Ui.IconBtn("\uE72E", "Read-only", Ui.BtnKind.Danger,
                delegate { Navigate("License & Updates"); });
            _licBadge.Margin = new Padding(0, Ui.S(2), Ui.S(8), 0); right.Controls.Add(_licBadge);
            _bell = (RoundButton)Ui.IconBtn("\uEA8F", "0", Ui.BtnKind.Secondary,
                delegate { ShowNotices(); });
            // The bell button is kept hidden but still updated. The visible bell is the painted
            // _bellBox, which reads _notices directly.
            _bell.Visible = false;
            right.Controls.Add(_bell);
            _bellBox = new Panel { Width = Ui.S(48), Height = Ui.S(40), Cursor = Cursors.Hand, BackColor = Skin.TopBar, Margin = new Padding(Ui.S(4), 0, Ui.S(6), 0) };
            _bellBox.Paint += delegate(object sender, PaintEventArgs e)
            {
                Graphics g = e.Graphics;
                g.SmoothingMode = SmoothingMode.AntiAlias;
                Icons.Draw(g, "\uEA8F", "!", new Rectangle(0, 0, Ui.S(40), _bellBox.Height), Ui.Text, 16f);
                int count = _notices.Count;
                if (count > 0)
                {
                    // Counts above 99 show as "99+". Two-digit and longer labels get a wider chip.
                    // Example: 12 notices draw "12" in a 22 px chip, red if any is urgent.
                    string t = count > 99 ? "99+" : count.ToString();
                    int bw = Ui.S(count > 9 ? 22 : 18);
                    Rectangle chip = new Rectangle(Ui.S(22), Ui.S(2), bw, Ui.S(18));
                    bool urgent = _notices.Exists(delegate(Notice x) { return x.Level >= 1; });
                    using (SolidBrush br = new SolidBrush(urgent ? Color.FromArgb(239, 68, 68) : Gfx.Pill1)) g.FillEllipse(br, chip);
                    using (Font f = Ui.F(7.5f, FontStyle.Bold)) TextRenderer.DrawText(g, t, f, chip, Color.White, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
                }
            };
            _bellBox.Click += delegate { ShowNotices(); };
            new ToolTip().SetToolTip(_bellBox, "Notifications: cheques, expiry, debtors, reminders");
            right.Controls.Add(_bellBox);
            Panel bellBar = new Panel { Width = 1, Height = Ui.S(34), BackColor = Ui.Border, Margin = new Padding(Ui.S(4), Ui.S(3), Ui.S(14), 0) };
            right.Controls.Add(bellBar);
            // A hidden placeholder, so UpdateCompanyChip has a control to update.
            _companyBtn = new RoundButton { Visible = false };

            Panel avatar = new Panel { Width = Ui.S(200), Height = Ui.S(42), BackColor = Skin.TopBar, Cursor = Cursors.Hand, Margin = new Padding(0) };
            // Computed once when the bar is built. Only its first letter is drawn, and Initials
            // never returns an empty string.
            string initials = Initials(App.Session.FullName);
            avatar.Paint += delegate(object sender, PaintEventArgs e)
            {
                Graphics g = e.Graphics;
                Rectangle circle = new Rectangle(0, Ui.S(1), Ui.S(40), Ui.S(40));
                g.SmoothingMode = SmoothingMode.AntiAlias;
                using (LinearGradientBrush br = new LinearGradientBrush(circle, Gfx.Pill1, Gfx.Pill2, 45f))
                    g.FillEllipse(br, circle);
                using (Font f = Ui.F(12, FontStyle.Bold))
                    TextRenderer.DrawText(g, initials.Substring(0, 1), f, circle, Color.White,
                        TextFormatFlags.HorizontalCenter | TextFormatFlags.NoPrefix | TextFormatFlags.VerticalCenter);
                using (Font f = Ui.F(10.5f, FontStyle.Bold))
                    TextRenderer.DrawText(g, Short(App.Session.FullName, 17), f, new Point(Ui.S(50), Ui.S(2)), Ui.Text, TextFormatFlags.NoPrefix);
                using (Font f = Ui.F(9))
                    TextRenderer.DrawText(g, UserService.RoleName(App.Session.Role), f, new Point(Ui.S(50), Ui.S(22)), Ui.Muted, TextFormatFlags.NoPrefix);
                Icons.Draw(g, "\uE70D", "v", new Rectangle(avatar.Width - Ui.S(20), 0, Ui.S(18), avatar.Height), Ui.Text, 9f);
            };
            ContextMenuStrip menu = new ContextMenuStrip { Font = Ui.Body };
            // The first item shows the company name and is disabled, so it acts as a heading.
            menu.Items.Add(App.CompanyName).Enabled = false;
            menu.Items.Add(new ToolStripSeparator());
            menu.Items.Add("Change Password", null, delegate
            {
                using (ChangePasswordForm cp = new ChangePasswordForm(false)) cp.ShowDialog(this);
            });
            if (App.Session.IsAdmin)
                menu.Items.Add("License && Updates", null, delegate { Navigate("License & Updates"); });
            menu.Items.Add("Switch Company   (Ctrl+Shift+C)", null, delegate { DoSwitchCompany(); });
            menu.Items.Add("Lock   (Ctrl+L)", null, delegate { IdleLock.LockNow(false); });
            menu.Items.Add(new ToolStripSeparator());
            menu.Items.Add("Logout", null, delegate { if (Ui.Confirm("Log out of BRANOLIO?")) { Zenretra.Core.Audit.Act("LOGOUT", "Signed out", string.Empty); LoggedOut = true; Close(); } });
            // The menu opens under the avatar, aligned to its right edge.
            avatar.Click += delegate { menu.Show(avatar, new Point(avatar.Width - menu.Width, avatar.Height + Ui.S(4))); };
            right.Controls.Add(avatar);

            _top.Controls.Add(left);
            _top.Controls.Add(right);
            // Runs after the side panels are added, because it adds the search host to _top and
            // brings it to the front.
            BuildSearch();

            _status = new Panel { Dock = DockStyle.Bottom, Height = Ui.S(34), BackColor = Skin.StatusBar };
            // Paints the status bar from right to left. The date and time are at the far right,
            // then the version, then the licence text. The backup status goes in whatever gap is
            // left after the left-hand text.
            _status.Paint += delegate(object sender, PaintEventArgs e)
            {
                Graphics g = e.Graphics;
                g.SmoothingMode = SmoothingMode.AntiAlias;
                if (Skin.Classic) Skin.LightStrip(g, new Rectangle(0, 0, _status.Width, _status.Height));
                using (Pen p = new Pen(Ui.Border))
                    g.DrawLine(p, 0, 0, _status.Width, 0);
                int h = _status.Height;
                using (SolidBrush dot = new SolidBrush(License.ReadOnly ? Ui.Danger : Color.FromArgb(34, 197, 94)))
                    g.FillEllipse(dot, Ui.S(18), h / 2 - Ui.S(6), Ui.S(12), Ui.S(12));
                string leftText = (License.ReadOnly ? "Read-only" : "Ready") + "     " + App.CompanyName + "     User: " + App.Session.Username +
                              (App.Session.Fy != null ? "     FY " + App.Session.Fy.Name : string.Empty);
                TextRenderer.DrawText(g, leftText, Ui.F(9.5f), new Rectangle(Ui.S(38), 0, _status.Width / 2, h), Ui.Text,
                    TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix | TextFormatFlags.VerticalCenter);
                // BS date + time
                DateTime now = DateTime.Now;
                // The date comes from NepaliDate.ToBS, followed by the weekday and the time. The
                // 30-second timer below keeps the time current.
                string clockText = NepaliDate.ToBS(now) + " (" + now.ToString("ddd") + ")      " + now.ToString("h:mm tt");
                Size rs = TextRenderer.MeasureText(clockText, Ui.F(9.5f));
                // Start of the date text: bar width minus the text width minus 52 px, leaving room
                // for the icon drawn at the far right.
                int clockX = _status.Width - rs.Width - Ui.S(52);
                bool ro = License.ReadOnly, warn = License.Warn;
                string lic = License.ShortText();
                string ver = "v" + AppConfig.AppVersion;
                Size ls = TextRenderer.MeasureText(lic, Ui.F(9.5f));
                Size vs = TextRenderer.MeasureText(ver, Ui.F(9));
                int verX = clockX - Ui.S(52) - vs.Width;
                int licX = verX - Ui.S(24) - ls.Width;
                // The licence block is drawn only if it would start in the right half of the bar.
                // Otherwise it would run into the left text, so it is skipped and its click area
                // is cleared.
                if (licX > _status.Width / 2)
                {
                    Color c = ro ? Ui.Danger : (warn ? Color.FromArgb(180, 83, 9) : Color.FromArgb(22, 163, 74));
                    Icons.Draw(g, ro ? "\uE72E" : "\uEA18", string.Empty, new Rectangle(licX - Ui.S(24), 0, Ui.S(20), h), c, 10);
                    TextRenderer.DrawText(g, lic, Ui.F(9.5f), new Point(licX, (h - ls.Height) / 2), c, TextFormatFlags.NoPrefix);
                    TextRenderer.DrawText(g, ver, Ui.F(9), new Point(verX, (h - vs.Height) / 2), Ui.Muted, TextFormatFlags.NoPrefix);
                    // The click area covers the licence icon, text and version, and is used by the
                    // mouse handlers below.
                    _licHit = new Rectangle(licX - Ui.S(26), 0, verX + vs.Width - licX + Ui.S(26), h);
                }
                else _licHit = Rectangle.Empty;
                // central backup status
                string backupText = BackupStatusText();
                if (backupText != string.Empty)
                {
                    // The backup text goes between the end of the left text plus 30 px and the
                    // licence block, or the clock icon when there is no licence block, minus 14
                    // px. It is drawn only when that gap is over 90 px.
                    int backupLeft = Ui.S(38) + TextRenderer.MeasureText(leftText, Ui.F(9.5f)).Width + Ui.S(30);
                    int backupRight = (_licHit.IsEmpty ? clockX - Ui.S(26) : _licHit.Left) - Ui.S(14);
                    // Colour: accent while running; danger after an error, or when the last run is
                    // more than AutoBackup.Days + 1 days old; muted otherwise. Example: with Days
                    // 1, a last run 2.5 days ago is over 2, so it shows as danger.
                    Color c = AutoBackup.Running ? Gfx.Pill1 : (AutoBackup.LastError != string.Empty || (AutoBackup.LastRun.HasValue && (DateTime.Now - AutoBackup.LastRun.Value).TotalDays > AutoBackup.Days + 1) ? Ui.Danger : Ui.Muted);
                    if (backupRight - backupLeft > Ui.S(90))
                    {
                        Icons.Draw(g, "\uE753", string.Empty, new Rectangle(backupLeft - Ui.S(22), 0, Ui.S(20), h), c, 10);
                        TextRenderer.DrawText(g, backupText, Ui.F(9), new Rectangle(backupLeft, 0, backupRight - backupLeft, h), c, TextFormatFlags.EndEllipsis | TextFormatFlags.NoPrefix | TextFormatFlags.VerticalCenter);
                    }
                }
                Icons.Draw(g, "\uE787", string.Empty, new Rectangle(clockX - Ui.S(26), 0, Ui.S(20), h), Ui.Text, 10f);
                TextRenderer.DrawText(g, clockText, Ui.F(9.5f), new Point(clockX, (h - rs.Height) / 2), Ui.Text, TextFormatFlags.NoPrefix);
                Icons.Draw(g, "\uE7F4", string.Empty, new Rectangle(_status.Width - Ui.S(40), 0, Ui.S(24), h), Ui.Text, 11f);
            };
            // Only administrators get the hand cursor and the jump to the licence page from the
            // status bar.
            _status.MouseMove += delegate(object sender, MouseEventArgs e) { _status.Cursor = _licHit.Contains(e.Location) && App.Session.IsAdmin ? Cursors.Hand : Cursors.Default; };
            _status.MouseClick += delegate(object sender, MouseEventArgs e) { if (_licHit.Contains(e.Location) && App.Session.IsAdmin) Navigate("License & Updates"); };
            _clock = new Timer { Interval = 30000 };
            _clock.Tick += delegate { _status.Invalidate(); };
            _clock.Start();
            FormClosed += delegate { _clock.Stop(); };
            UpdateBadges();
            Online.Changed += OnOnlineChanged;
            // Unsubscribing on close stops later online changes from calling into a closed form.
            FormClosed += delegate { Online.Changed -= OnOnlineChanged; };
            FormClosing += delegate(object sender, FormClosingEventArgs e)
            {
                // Skips the prompt for logout, switching company, design restart, or a close not
                // started by the user, such as a system shutdown.
                if (LoggedOut || RestartUi || e.CloseReason != CloseReason.UserClosing) return;
                if (!Ui.Confirm("Exit BRANOLIO?\n\nMake sure any entry you were typing is saved.")) { e.Cancel = true; return; }
                // Blocks closing until a running or due automatic backup has finished, or three
                // minutes have passed.
                FinishAutoBackup();
            };
            Shown += delegate { StartAutoBackup(); IdleLock.Start(); };
            FormClosed += delegate { IdleLock.Stop(); };
        }

        /// <summary>
        /// Text for the status-bar backup area. An empty string, returned when automatic backup is
        /// off and not running, hides that area.
        /// </summary>
        string BackupStatusText()
        {
            if (AutoBackup.Running)
                return _bkProgress ?? "Backing up ...";
            if (!AutoBackup.Enabled) return string.Empty;
            if (AutoBackup.LastError != string.Empty) return "Backup problem - see Backup & Restore";
            return "Backup: " + AutoBackup.LastRunText;
        }

        /// <summary>
        /// Called on the backup thread. It only stores the text and posts a repaint to the UI
        /// thread. Exceptions are ignored, because the handle can go away between the check and
        /// BeginInvoke.
        /// </summary>
        void SetBackupProgress(string msg)
        {
            _bkProgress = msg;
            try
            {
                if (IsHandleCreated && !IsDisposed)
                    BeginInvoke(new Action(delegate { _status.Invalidate(); }));
            }
            catch { }
        }

        /// <summary>
        /// Starts a due automatic backup on a background thread, so it neither blocks the window
        /// nor keeps the process alive. Progress text is cleared when it ends.
        /// </summary>
        public void StartAutoBackup()
        {
            if (!AutoBackup.Due || AutoBackup.Running) return;
            System.Threading.Thread t = new System.Threading.Thread(delegate()
            {
                AutoBackup.Run(false, SetBackupProgress);
                SetBackupProgress(null);
            });
            t.IsBackground = true;
            t.Name = "BRANOLIO auto backup";
            t.Start();
        }

        /// <summary>
        /// On exit, either waits for a running backup or runs a due one on this thread. The status
        /// text is painted at once because the UI is busy afterwards.
        /// </summary>
        void FinishAutoBackup()
        {
            try
            {
                if (!AutoBackup.Running && !AutoBackup.Due) return;
                Cursor = Cursors.WaitCursor;
                _bkProgress = "Finishing backup before closing ...";
                _status.Invalidate(); _status.Update();
                if (!AutoBackup.Running)
                    AutoBackup.Run(false, null);
                DateTime deadline = DateTime.Now.AddMinutes(3);
                // Waits at most three minutes, checking every 100 ms, and pumps messages so the
                // window keeps repainting. Any exception ends the wait, and the finally block
                // always restores the cursor.
                while (AutoBackup.Running && DateTime.Now < deadline)
                {
                    Application.DoEvents();
                    System.Threading.Thread.Sleep(100);
                }
            }
            catch { }
            finally { Cursor = Cursors.Default; }
        }

        /// <summary>
        /// Online status can change off the UI thread, so the badge update is posted to it. This is
        /// skipped once the handle is gone.
        /// </summary>
        void OnOnlineChanged()
        {
            try { if (IsHandleCreated && !IsDisposed) BeginInvoke(new Action(UpdateBadges)); }
            catch { }
        }

        /// <summary>
        /// Syncs the licence and update badges, the licence card, the status bar and the window
        /// title with the current licence and online state. It must run after both badges exist.
        /// </summary>
        public void UpdateBadges()
        {
            bool ro = License.ReadOnly, warn = License.Warn;
            // The licence badge appears only when the licence is read-only or close to a warning.
            // Its text chooses read-only first, then trial days, then licence days.
            _licBadge.Visible = ro || warn;
            _licBadge.Text = ro ? "Read-only - add key" : License.State == LicenseState.Trial ? "Trial: " + License.TrialDaysLeft + " days left - add key" : "Licence: " + License.DaysLeft + " days left";
            _licBadge.Kind = ro ? Ui.BtnKind.Danger : Ui.BtnKind.Secondary;
            _licBadge.ForeColor = ro ? Ui.Danger : Ui.WarnColor;
            _licBadge.Glyph = ro ? "\uE72E" : "\uE7BA";
            _licBadge.Width = _licBadge.GetPreferredSize(Size.Empty).Width;
            _licBadge.Invalidate();
            _updBadge.Visible = Online.PendingUpdate != null;
            if (Online.PendingUpdate != null)
            {
                _updBadge.Text = "Update " + Online.PendingUpdate.Version;
                _updBadge.Width = _updBadge.GetPreferredSize(Size.Empty).Width;
            }
            if (_licCard != null) _licCard.Invalidate();
            Text = "BRANOLIO - " + App.CompanyName + (ro ? "  [READ-ONLY]" : string.Empty);
            if (_status != null) _status.Invalidate();
        }

        /// <summary>
        /// Logs the user out and sets both SwitchCompany and LoggedOut before closing, so the exit
        /// prompt is skipped.
        /// </summary>
        void DoSwitchCompany()
        {
            if (!Ui.Confirm("Close " + App.CompanyName + " and go to the company list?")) return;
            Zenretra.Core.Audit.Act("LOGOUT", "Signed out (switch company)", string.Empty);
            SwitchCompany = true;
            LoggedOut = true;
            Close();
        }

        /// <summary>
        /// Cuts text longer than n to n-1 characters plus an ellipsis, so the result is at most n
        /// characters. Example: a 30-character name with n 26 keeps 25 characters and the ellipsis.
        /// Null becomes an empty string.
        /// </summary>
        static string Short(string s, int n) { return s == null ? string.Empty : (s.Length <= n ? s : s.Substring(0, n - 1) + "…"); }

        /// <summary>
        /// Returns the uppercase first letters of the first and last words, or "U" when the name is
        /// null or blank. Example: "ram kumar shah" gives "RS".
        /// </summary>
        static string Initials(string name)
        {
            var p = (name ?? string.Empty).Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            if (p.Length == 0) return "U";
            string r = p[0].Substring(0, 1);
            if (p.Length > 1) r += p[p.Length - 1].Substring(0, 1);
            return r.ToUpperInvariant();
        }

        /// <summary>
        /// Refills the fiscal-year list and keeps the session's year selected, replacing the
        /// session object with the one just loaded. With no match, it selects
        /// FiscalYearService.Default().
        /// </summary>
        public void LoadFyCombo()
        {
            _fy.Items.Clear();
            foreach (FiscalYear y in FiscalYearService.All())
            {
                _fy.Items.Add(y);
                // After the change handler is attached, setting SelectedItem fires it. The handler
                // returns at once here, because the Id equals the session's year.
                if (App.Session.Fy != null && y.Id == App.Session.Fy.Id) { _fy.SelectedItem = y; App.Session.Fy = y; }
            }
            if (_fy.SelectedItem == null && _fy.Items.Count > 0)
            {
                FiscalYear def = FiscalYearService.Default();
                foreach (FiscalYear y in _fy.Items)
                    if (def != null && y.Id == def.Id) _fy.SelectedItem = y;
                // If no year matched the default, the session year becomes null. When the list is
                // empty, the session year is left as it was.
                App.Session.Fy = _fy.SelectedItem as FiscalYear;
            }
        }

        /// <summary>
        /// Shows the page registered under the name, creating and caching it on first use. It then
        /// syncs the sidebar, title, breadcrumb and status, and reloads the page's data.
        /// Unregistered names are silently ignored.
        /// </summary>
        public void Navigate(string name)
        {
            Page p;
            if (!_factories.ContainsKey(name)) return;
            if (!_pages.TryGetValue(name, out p))
            {
                // A factory that throws shows an error and leaves the previous page on screen.
                // Nothing is cached, so the next visit tries again.
                try { p = _factories[name](); }
                catch (Exception ex) { Ui.Error("Could not open " + name + ":\n" + ex.Message); return; }
                _pages[name] = p;
            }
            // The old page is only detached, not disposed. It stays in _pages for the next visit.
            if (_current != null) _content.Controls.Remove(_current);
            _current = p;
            _currentName = name;
            if (name == "Dashboard") RefreshNotifications();
            FlowLayoutPanel grp;
            // A page inside a section opens that section if it is closed. A top-level page
            // collapses all sections.
            if (_groupOf.TryGetValue(name, out grp))
            {
                if (!grp.Visible) OpenGroup(grp, true);
            }
            else OpenGroup(null, false);
            _content.Controls.Add(p);
            _title.Text = p.Title;
            if (_titleBox != null)
                using (Font f = Ui.F(15.5f, FontStyle.Bold))
                    _titleBox.Width = Math.Min(Ui.S(420), TextRenderer.MeasureText(p.Title, f).Width + Ui.S(50));
            _crumb.Text = (_groupOf.ContainsKey(name) ? GroupName(_groupOf[name]) + "  ›  " : string.Empty) + p.Title +
                          (App.Session.Fy != null ? "   •   FY " + App.Session.Fy.Name : string.Empty) +
                          (License.ReadOnly ? "   •   READ-ONLY" : string.Empty);
            foreach (Button b in _nav)
            {
                NavButton nb = (NavButton)b;
                nb.Active = ((string)b.Tag == name);
                nb.Invalidate();
            }
            // The header of the section holding the active page is flagged, so it can be
            // highlighted while collapsed.
            foreach (var kv in _groups)
            {
                ((NavButton)kv.Key).HasActiveChild = _groupOf.ContainsKey(name) && _groupOf[name] == kv.Value;
                kv.Key.Invalidate();
            }
            _pageGlyph = _glyphs.ContainsKey(name) ? _glyphs[name] : "\uE80F";
            if (_titleBox != null) _titleBox.Invalidate();
            if (_status != null) _status.Invalidate();
            // Runs on every visit, including to a cached page. Errors go through Ui.Try.
            Ui.Try(delegate { p.RefreshData(); });
        }

        string GroupName(FlowLayoutPanel p)
        {
            foreach (var kv in _groups) if (kv.Value == p) return ((NavButton)kv.Key).Caption;
            return string.Empty;
        }

        /// <summary>
        /// Gives the current page first chance at plain F1 to F12. Otherwise it handles the
        /// form-wide Alt page keys, Ctrl+Shift+C and Ctrl+K before normal key handling.
        /// </summary>
        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            // Splits the key from its modifiers. Example: Alt+B arrives as Keys.B with the Alt
            // flag set, so k is B and alt is true.
            Keys k = keyData & Keys.KeyCode;
            bool alt = (keyData & Keys.Alt) == Keys.Alt;
            bool ctrl = (keyData & Keys.Control) == Keys.Control;
            // A page that returns true from HandleKey consumes the key. Otherwise the key goes on
            // to the checks below.
            if (!alt && !ctrl && k >= Keys.F1 && k <= Keys.F12 && _current != null && _current.HandleKey(k))
                return true;
            if (alt && !ctrl)
            {
                if (k == Keys.B) { Navigate("Sales Invoice"); return true; }
                if (k == Keys.P) { Navigate("Purchase Invoice"); return true; }
                if (k == Keys.V) { Navigate("Vouchers"); return true; }
                if (k == Keys.D) { Navigate("Dashboard"); return true; }
            }
            if (ctrl && (keyData & Keys.Shift) == Keys.Shift && k == Keys.C)
            {
                DoSwitchCompany();
                return true;
            }
            // Ctrl+K focuses the search box and selects its text, so typing replaces the previous
            // query.
            if (ctrl && !alt && k == Keys.K && _search != null)
            {
                _search.Focus(); _search.SelectAll();
                return true;
            }
            return base.ProcessCmdKey(ref msg, keyData);
        }

        /// <summary>
        /// Navigate has already refreshed the page. The report then runs again for the chosen
        /// product. If the page did not open or is not a ReportView, nothing more happens.
        /// </summary>
        public void OpenProductLedger(long productId)
        {
            Navigate("Product Ledger");
            ReportView rv = _current as ReportView;
            if (rv == null) return;
            rv.SelectProduct(productId);
            rv.RunReport();
        }

        public void PageKey(Keys k)
        {
            if (_current != null) _current.HandleKey(k);
        }

        /// <summary>
        /// Works like OpenProductLedger, but selects a ledger on the Ledger report.
        /// </summary>
        public void OpenLedger(long ledgerId)
        {
            Navigate("Ledger");
            ReportView rv = _current as ReportView;
            if (rv != null) { rv.SelectLedger(ledgerId); rv.RunReport(); }
        }

        /// <summary>
        /// Also used by debtor notices to open the statement for the party whose id is in the
        /// notice.
        /// </summary>
        public void OpenPartyStatement(long partyId)
        {
            Navigate("Party Statement");
            ReportView rv = _current as ReportView;
            if (rv != null) { rv.SelectParty(partyId); rv.RunReport(); }
        }

        /// <summary>
        /// Reloads the shown page's data, for example after the fiscal year changes. Errors go
        /// through Ui.Try.
        /// </summary>
        public void RefreshCurrent()
        {
            if (_current != null) Ui.Try(delegate { _current.RefreshData(); });
        }

        /// <summary>
        /// Disposes every cached page, including the shown one after detaching it, so each page is
        /// rebuilt on its next visit. It then reloads the years and badges and opens goTo.
        /// </summary>
        public void ResetPages(string goTo)
        {
            foreach (Page p in _pages.Values)
                if (!Object.ReferenceEquals(p, _current)) p.Dispose();
            _pages.Clear();
            if (_current != null) { _content.Controls.Remove(_current); _current.Dispose(); _current = null; }
            LoadFyCombo();
            UpdateBadges();
            Navigate(goTo);
        }

        /// <summary>
        /// The first open MainForm, found by scanning the application's open forms. It is null when
        /// none is open.
        /// </summary>
        public static MainForm Instance
        {
            get { return Application.OpenForms.Count > 0 ? FindMain() : null; }
        }

        static MainForm FindMain()
        {
            foreach (Form f in Application.OpenForms) if (f is MainForm) return (MainForm)f;
            return null;
        }
    }
}
