/*
 * Builds one scrolling settings page of four sections: data folder, print and features, company
 * details, and appearance. RefreshData fills every control from App and IdleLock. SaveSettings
 * writes the controls back, and both Save Settings buttons call it, so saving from either section
 * stores the whole page. Converting to VAT, moving the data folder and applying a design each take
 * effect at once through their own buttons and are not part of SaveSettings.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    public class SettingsPage : Page
    {
        TextBox _name, _addr, _pan, _prefix, _phone, _mobile, _expDays;
        ComboBox _paper;
        CheckBox _negative, _pContact, _pHs, _pBatch, _uExpiry, _uCal, _uBatchBill;
        ComboBox _autoLock;
        CheckBox _lockOn;
        NepDateBox _lockDate;
        /// <summary>
        /// Minutes offered for auto-lock. The combo items are added in this same order, so a combo
        /// index is also an index into this array: index 3 means 10 minutes, and index 0 ("Off")
        /// means 0.
        /// </summary>
        static readonly int[] LockChoices = { 0, 3, 5, 10, 15, 30 };
        TextBox _margin;
        Label _regime;
        /// <summary>
        /// Held as Control so RefreshData can hide the convert-to-VAT button once the company is no
        /// longer PAN only.
        /// </summary>
        Control _convert;
        Label _folder;

        /// <summary>
        /// Builds all controls once; none of them holds a stored value until RefreshData fills it.
        /// </summary>
        public SettingsPage() : base("Settings", null)
        {
            AutoScroll = true;
            // Four columns hold two label/field pairs per row. Controls fill cells left to right,
            // so the order of the Add calls below decides which fields share a row.
            var t = new TableLayoutPanel { ColumnCount = 4 };
            t.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, Ui.S(150)));
            t.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, Ui.S(380)));
            t.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, Ui.S(170)));
            t.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
            _name = Ui.Txt(370); _addr = Ui.Txt(370); _pan = Ui.Txt(200); _prefix = Ui.Txt(120);
            _negative = new CheckBox { Text = "Allow negative stock (sell more than available)", AutoSize = true, Margin = new Padding(Ui.S(3), Ui.S(8), 0, 0) };
            t.Controls.Add(Ui.Lbl("Company name", null, Ui.Muted)); t.Controls.Add(_name);
            t.Controls.Add(Ui.Lbl("Sales invoice prefix", null, Ui.Muted)); t.Controls.Add(_prefix);
            t.Controls.Add(Ui.Lbl("Address", null, Ui.Muted)); t.Controls.Add(_addr);
            t.Controls.Add(Ui.Lbl("Stock control", null, Ui.Muted)); t.Controls.Add(_negative);
            t.Controls.Add(Ui.Lbl("PAN / VAT No.", null, Ui.Muted)); t.Controls.Add(_pan);
            _phone = Ui.Txt(200); _mobile = Ui.Txt(200);
            t.Controls.Add(Ui.Lbl("Phone", null, Ui.Muted)); t.Controls.Add(_phone);
            t.Controls.Add(Ui.Lbl("Mobile", null, Ui.Muted)); t.Controls.Add(_mobile);

            _regime = new Label { AutoSize = true, Font = Ui.Bold, Margin = new Padding(Ui.S(3), Ui.S(9), 0, 0) };
            var rg = new FlowLayoutPanel { AutoSize = true, WrapContents = false, Margin = new Padding(0) };
            rg.Controls.Add(_regime);
            _convert = Ui.Btn("Change to VAT registered...", Ui.BtnKind.Secondary, (s, e) => ConvertToVat(), 0);
            rg.Controls.Add(_convert);
            _margin = Ui.Txt(80); _margin.TextAlign = HorizontalAlignment.Right;
            t.Controls.Add(Ui.Lbl("Tax registration", null, Ui.Muted)); t.Controls.Add(rg);
            t.Controls.Add(Ui.Lbl("Default margin % (purchase)", null, Ui.Muted)); t.Controls.Add(_margin);
            // The empty label takes the third cell of the last row so the Save button lands in the
            // fourth column. The 18 controls before it fill four rows and the first two cells of
            // the fifth.
            t.Controls.Add(new Label());
            t.Controls.Add(Ui.Btn("Save Settings", Ui.BtnKind.Primary, (s, e) => SaveSettings(), 0));

            var opt = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, WrapContents = true };
            // Each checkbox is added to opt as it is created, so the order of chk calls and of the
            // row Adds between them is the top-down order on screen. For example, expRow appears
            // right under the expiry checkbox.
            Func<string, CheckBox> chk = (txt) =>
            {
                var c = new CheckBox { Text = txt, AutoSize = true, Margin = new Padding(Ui.S(3), Ui.S(4), Ui.S(30), Ui.S(2)) };
                opt.Controls.Add(c);
                return c;
            };
            var paperRow = new FlowLayoutPanel { AutoSize = true, WrapContents = false, Margin = new Padding(0, 0, 0, Ui.S(4)) };
            _paper = Ui.Combo(280, false);
            _paper.Items.Add("A4 (full page)"); _paper.Items.Add("A5 (half of A4, landscape)");
            paperRow.Controls.Add(Ui.Lbl("Sales invoice paper:", Ui.Bold, Ui.Text));
            paperRow.Controls.Add(_paper);
            paperRow.Controls.Add(Ui.Lbl("(billing only - reports stay A4)", null, Ui.Muted));
            opt.Controls.Add(paperRow);
            _pContact = chk("Print phone / mobile in the heading of bills, statements, ledgers and reports");
            _pHs = chk("Print HS code of products on bills");
            _pBatch = chk("Print batch number on bills");
            _uExpiry = chk("Use expiry dates (products marked 'has expiry' ask for an expiry date in purchase entry)");
            var expRow = new FlowLayoutPanel { AutoSize = true, WrapContents = false, Margin = new Padding(Ui.S(20), 0, 0, 0) };
            _expDays = Ui.Txt(60);
            expRow.Controls.Add(Ui.Lbl("Expiry alert: notify", null, Ui.Muted));
            expRow.Controls.Add(_expDays);
            expRow.Controls.Add(Ui.Lbl("days before expiry", null, Ui.Muted));
            opt.Controls.Add(expRow);
            _uCal = chk("Use calendar (shows Calendar in the sidebar with to-pay / to-receive reminders and cheque dates)");
            _uBatchBill = chk("Show 'Load batch' bar in sales bills (on by default) - fills all products of a purchase batch with their stock and selling price");
            var lockRow = new FlowLayoutPanel { AutoSize = true, WrapContents = false, Margin = new Padding(0, Ui.S(6), 0, Ui.S(4)) };
            _autoLock = Ui.Combo(150, false);
            // 0 shows as "Off"; every other value shows as, for example, "15 minutes".
            foreach (int m in LockChoices) _autoLock.Items.Add(m == 0 ? "Off" : m + " minutes");
            lockRow.Controls.Add(Ui.Lbl("Auto-lock when BRANOLIO is not used for:", Ui.Bold, Ui.Text));
            lockRow.Controls.Add(_autoLock);
            lockRow.Controls.Add(Ui.Lbl("(this computer; open entries are kept - unlock with the password; Ctrl+L locks now)", null, Ui.Muted));
            opt.Controls.Add(lockRow);
            var lockDateRow = new FlowLayoutPanel { AutoSize = true, WrapContents = false, Margin = new Padding(0, Ui.S(2), 0, Ui.S(4)) };
            _lockOn = new CheckBox { Text = "Lock entries up to (BS):", AutoSize = true, Font = Ui.Bold, Margin = new Padding(Ui.S(3), Ui.S(8), Ui.S(3), 0) };
            _lockDate = new NepDateBox(false);
            // Lets the date box be edited only while the lock is ticked.
            _lockOn.CheckedChanged += (s, e) => _lockDate.Enabled = _lockOn.Checked;
            lockDateRow.Controls.Add(_lockOn);
            lockDateRow.Controls.Add(_lockDate);
            lockDateRow.Controls.Add(Ui.Lbl("(e.g. after the VAT return of a month is filed: nobody can add, change or cancel entries on or before this date)", null, Ui.Muted));
            opt.Controls.Add(lockDateRow);
            // Calls the same SaveSettings as the button in the company section, so either button
            // stores the whole page.
            opt.Controls.Add(Ui.Btn("Save Settings", Ui.BtnKind.Primary, (s, e) => SaveSettings(), 0));

            var folderFlow = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, WrapContents = false };
            _folder = new Label { AutoSize = true, ForeColor = Ui.Text };
            folderFlow.Controls.Add(_folder);
            folderFlow.Controls.Add(new Label
            {
                AutoSize = true,
                ForeColor = Ui.Muted,
                MaximumSize = new Size(Ui.S(1000), 0),
                Margin = new Padding(0, Ui.S(6), 0, Ui.S(4)),
                Text = "Moving to an empty folder copies the current database there (the old folder is left untouched). " +
                       "If the new folder already has a BRANOLIO database, BRANOLIO switches to it - it is never overwritten."
            });
            folderFlow.Controls.Add(Ui.Btn("Move Company Folder...", Ui.BtnKind.Secondary, (s, e) => ChangeFolder(), 0));

            var themeRow = new FlowLayoutPanel { AutoSize = true, WrapContents = false, Margin = new Padding(0, Ui.S(2), 0, Ui.S(4)) };
            // Both radio buttons share themeRow as their parent, so checking one clears the other.
            // The initial state follows Skin.Classic.
            var rbM = new RadioButton { Text = "Modern", AutoSize = true, Checked = !Skin.Classic, Margin = new Padding(Ui.S(3), Ui.S(8), Ui.S(24), 0) };
            var rbC = new RadioButton { Text = "Classic", AutoSize = true, Checked = Skin.Classic, Margin = new Padding(Ui.S(3), Ui.S(8), Ui.S(24), 0) };
            themeRow.Controls.Add(Ui.Lbl("Design:", Ui.Bold, Ui.Text));
            themeRow.Controls.Add(rbM); themeRow.Controls.Add(rbC);
            // Applies the design at once, passing true for Classic. This choice is not stored by
            // SaveSettings.
            themeRow.Controls.Add(Ui.Btn("Apply", Ui.BtnKind.Primary, (s, e) => { if (MainForm.Instance != null) MainForm.Instance.ChangeDesign(rbC.Checked); }, 0));
            var themeFlow = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, WrapContents = false };
            themeFlow.Controls.Add(themeRow);
            var tNote = Ui.Lbl("Modern: dark blue sidebar and flat cards.   Classic: light blue, glossy buttons and ruled tables.\n" +
                               "Same screens and shortcuts in both - only the look changes. Each user chooses for himself (also File > Switch Design). " +
                               "Bills and reports always print in black and white.", null, Ui.Muted);
            tNote.MaximumSize = new Size(Ui.S(760), 0);
            themeFlow.Controls.Add(tNote);

            // Sections stack in the order they are added, with a gap between each.
            Body.AutoScroll = true;
            Body.Controls.Add(Section.Auto("Data folder", folderFlow));
            Body.Controls.Add(Section.Gap());
            Body.Controls.Add(Section.Auto("Print & features", opt));
            Body.Controls.Add(Section.Gap());
            Body.Controls.Add(Section.Auto("Company & preferences", t));
            Body.Controls.Add(Section.Gap());
            Body.Controls.Add(Section.Auto("Appearance", themeFlow));
        }

        public override void RefreshData()
        {
            _name.Text = App.CompanyName;
            _addr.Text = App.CompanyAddress;
            _pan.Text = App.CompanyPan;
            // Falls back to "SI-" when no sales_prefix is stored.
            _prefix.Text = App.Setting("sales_prefix", "SI-");
            _negative.Checked = App.AllowNegativeStock;
            _phone.Text = App.CompanyPhone;
            _mobile.Text = App.CompanyMobile;
            _pContact.Checked = App.PrintContact;
            _pHs.Checked = App.PrintHsCode;
            _pBatch.Checked = App.PrintBatch;
            // Only a stored "A5" selects the second item; any other value, or none, shows A4. This
            // matches the "A5"/"A4" strings that SaveSettings writes.
            _paper.SelectedIndex = App.Setting("invoice_paper", "A4") == "A5" ? 1 : 0;
            _uExpiry.Checked = App.UseExpiry;
            _uCal.Checked = App.UseCalendar;
            _expDays.Text = App.ExpiryAlertDays.ToString();
            _uBatchBill.Checked = App.BatchBilling;
            // A stored value that is not in LockChoices gives -1, which Math.Max raises to 0 so
            // SelectedIndex never gets an invalid index. The check further down then replaces that
            // 0 with the 5-minute item.
            _autoLock.SelectedIndex = Math.Max(0, Array.IndexOf(LockChoices, IdleLock.Minutes));
            {   // lock date
                _lockOn.Checked = App.LockDate.HasValue;
                if (App.LockDate.HasValue) _lockDate.Value = App.LockDate.Value;
                // Set directly because assigning Checked its current value raises no
                // CheckedChanged, so the handler would leave the date box as it was.
                _lockDate.Enabled = _lockOn.Checked;
                if (Array.IndexOf(LockChoices, IdleLock.Minutes) < 0) _autoLock.SelectedIndex = 2;   // off the list -> 5 minutes
            }
            // Invariant culture with "0.##" shows 12.5 as "12.5" and 10 as "10", the same format
            // SaveSettings parses.
            _margin.Text = App.DefaultMargin.ToString("0.##", CultureInfo.InvariantCulture);
            // Shows PAN only, or VAT registered together with the BS start date when VatFrom is
            // set.
            _regime.Text = App.PanOnlyCompany
                ? "PAN only (no VAT on bills)   "
                : "VAT registered" + (App.VatFrom.HasValue ? " from " + NepaliDate.ToBS(App.VatFrom.Value) + " BS (PAN only before)" : "");
            _regime.ForeColor = App.PanOnlyCompany ? Ui.WarnColor : Color.FromArgb(22, 101, 52);
            _convert.Visible = App.PanOnlyCompany;
            _folder.Text = "This company's folder:  " + DataPaths.Root + "\nCompany list (platform) folder:  " + AppConfig.DataFolder;
        }

        /// <summary>
        /// Checks the fields and stores every setting on the page in one pass, then refreshes the
        /// main form's chip, notifications and, when needed, the sidebar.
        /// </summary>
        void SaveSettings()
        {
            // Runs inside Ui.Try, so a BizException thrown by a check below stops the save at that
            // point. A plain return from a declined confirmation leaves without the "Settings
            // saved." message.
            Ui.Try(() =>
            {
                License.EnsureWritable();
                if (_name.Text.Trim() == "") throw new BizException("Company name is required.");
                // Asks only when negative stock is being switched on. Keeping it on, or turning it
                // off, asks nothing.
                if (_negative.Checked && !App.AllowNegativeStock)
                    if (!Ui.Confirm("Allow negative stock?\nSales will then be accepted even when stock is not available.")) return;
                App.SetSetting("company_name", _name.Text.Trim());
                App.SetSetting("company_address", _addr.Text.Trim());
                App.SetSetting("company_pan", _pan.Text.Trim());
                App.SetSetting("sales_prefix", _prefix.Text.Trim());
                App.SetSetting("allow_negative_stock", _negative.Checked ? "1" : "0");
                int expD;
                // Accepts whole days from 1 to 365; for example "0", "400" or "abc" throw.
                if (!int.TryParse(_expDays.Text.Trim(), out expD) || expD < 1 || expD > 365) throw new BizException("Expiry alert days must be between 1 and 365.");
                // Computed before use_calendar and use_expiry are written below, so it compares
                // the checkboxes with the values in effect when this save began. The sidebar is
                // rebuilt only when one of them differs.
                bool sidebarChanged = _uCal.Checked != App.UseCalendar || _uExpiry.Checked != App.UseExpiry;
                App.SetSetting("company_phone", _phone.Text.Trim());
                App.SetSetting("company_mobile", _mobile.Text.Trim());
                App.SetSetting("print_contact", _pContact.Checked ? "1" : "0");
                App.SetSetting("invoice_paper", _paper.SelectedIndex == 1 ? "A5" : "A4");
                App.SetSetting("print_hs_code", _pHs.Checked ? "1" : "0");
                App.SetSetting("print_batch", _pBatch.Checked ? "1" : "0");
                App.SetSetting("use_expiry", _uExpiry.Checked ? "1" : "0");
                App.SetSetting("expiry_alert_days", expD.ToString());
                App.SetSetting("use_calendar", _uCal.Checked ? "1" : "0");
                App.SetSetting("batch_bar", _uBatchBill.Checked ? "1" : "0");
                // A SelectedIndex of -1 (nothing selected) leaves IdleLock.Minutes unchanged.
                if (_autoLock.SelectedIndex >= 0) IdleLock.Minutes = LockChoices[_autoLock.SelectedIndex];
                // An empty string stores "no lock date"; otherwise App.D's text of the chosen date
                // is stored.
                string newLock = _lockOn.Checked ? App.D(_lockDate.Value) : "";     // date lock
                // Asks only when the lock date is being set or changed to today or later, because
                // locking up to today blocks today's entries. Locking up to yesterday, unlocking,
                // or keeping the stored date asks nothing. Declining returns before lock_date and
                // the margin are written, while the settings above are already stored.
                if (newLock != App.Setting("lock_date", "") && newLock != "" && _lockDate.Value >= DateTime.Today &&
                    !Ui.Confirm("Lock all entries up to " + NepaliDate.ToBS(_lockDate.Value) + " BS (today or later)?\nNo bill or voucher could then be entered for today."))
                    return;
                App.SetSetting("lock_date", newLock);
                double mg;
                // Parsed with invariant culture, so "12.5" reads the same on any Windows locale
                // while "12,5" fails. Both 0 and 1000 are accepted.
                if (!double.TryParse(_margin.Text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out mg) || mg < 0 || mg > 1000)
                    throw new BizException("Default margin % must be a number between 0 and 1000.");
                App.SetSetting("default_margin", mg.ToString(CultureInfo.InvariantCulture));
                // The main form may be absent, so all three refreshes are skipped when Instance is
                // null.
                var mf = MainForm.Instance;
                if (mf != null)
                {
                    mf.UpdateCompanyChip();
                    if (sidebarChanged) mf.RebuildSidebar();
                    mf.RefreshNotifications();
                }
                Ui.Info("Settings saved.");
            });
        }

        /// <summary>
        /// Turns a PAN-only company into a VAT-registered one after an admin check and three
        /// confirmations. Declining any confirmation ends before the dialog opens. App.ConvertToVat
        /// then runs with the chosen date, the typed password and the 13% option.
        /// </summary>
        void ConvertToVat()
        {
            if (!Ui.RequireAdmin()) return;
            if (!Ui.Confirm("Change this company to VAT REGISTERED?\n\n" +
                            "From the VAT registration date, all sales bills will carry 13% VAT and VAT on purchases will be claimed as input VAT.")) return;
            if (!Ui.Confirm("Are you sure?\n\nAfter this change the company can NEVER go back to PAN only.\n" +
                            "(If you need a PAN-only company, create a separate company instead.)")) return;
            if (!Ui.Confirm("Have you really received the VAT registration certificate from the IRD?\n\nThis is the last question. Continue?")) return;

            using (var f = new FormDialog("Change to VAT registered", 520))
            {
                var date = f.Row("VAT registration date (BS)", new NepDateBox(true));
                // Defaults to today when today falls in the session's fiscal year, otherwise to
                // that year's first day. For example, while working in an earlier year, the date
                // starts at that year's start.
                date.Value = App.Session.Fy.Contains(DateTime.Today) ? DateTime.Today : App.Session.Fy.Start;
                var set13 = f.Row("Products", new CheckBox { Text = "Set 13% VAT on all products that now have 0%", Checked = true, AutoSize = true });
                var pass = f.Row("Your password (" + App.Session.Username + ")", Ui.Reveal(Ui.Txt(220)));
                f.Note("Bills dated before the registration date stay without VAT. Exempt products can be set back to 0% in Products afterwards.");
                f.SetOkText("Change to VAT");
                // Runs when the dialog's OK is pressed; Ui.Try wraps it so failures from
                // App.ConvertToVat are caught there.
                f.OnSave = () => Ui.Try(() => App.ConvertToVat(date.Value, pass.Text, set13.Checked));
                if (f.ShowDialog(this) == DialogResult.OK)
                {
                    Ui.Info("The company is now VAT registered from " + NepaliDate.ToBS(date.Value) + " BS.");
                    // Reloads this page so the regime label and the convert button follow the new
                    // stored state, then refreshes the page open in the main form.
                    RefreshData();
                    var mf = MainForm.Instance;
                    if (mf != null) mf.RefreshCurrent();
                }
            }
        }

        /// <summary>
        /// Lets the user pick a folder and confirm, hands it to BackupService.ChangeDataFolder,
        /// brings the database tables up to date with Schema.Create, and then closes the main form
        /// so the user logs in again.
        /// </summary>
        void ChangeFolder()
        {
            using (var fb = new FolderBrowserDialog { Description = "Select the new folder for this company's data", ShowNewFolderButton = true })
            {
                if (fb.ShowDialog() != DialogResult.OK) return;
                // Decides only which message to show: an existing database file at the target
                // means switching to it, and none means copying. The folder change itself happens
                // in BackupService.ChangeDataFolder.
                string target = DataPaths.DbFileFor(fb.SelectedPath);
                string info = File.Exists(target)
                    ? "A BRANOLIO database already exists there. BRANOLIO will SWITCH to that database (your current data stays in the old folder)."
                    : "The current database will be COPIED to the new folder and used from now on. The old folder is not changed.";
                if (!Ui.Confirm("Move this company's data folder to:\n" + fb.SelectedPath + "\n\n" + info + "\n\nContinue?")) return;
                Ui.Try(() =>
                {
                    // The returned text is shown to the user together with the request to log in
                    // again.
                    string msg = BackupService.ChangeDataFolder(fb.SelectedPath, true);
                    // make sure the (possibly existing) database has all current tables/columns
                    Schema.Create(App.Db);
                    Ui.Info(msg + "\n\nPlease log in again.");
                    var mf = MainForm.Instance;
                    if (mf != null)
                    {
                        // LoggedOut is set before Close so it is already true while the form
                        // closes.
                        mf.LoggedOut = true;
                        mf.Close();
                    }
                });
            }
        }
    }
}
