/*
 * Lets the user back up the open company database by hand, set up scheduled backups of all
 * companies to a cloud-synced folder, and restore from a backup. The constructor builds three
 * sections and wires their buttons to DoBackup, RestoreAny and Restore; BuildAuto builds the
 * scheduled-backup form. Scheduled settings are read from and written to AutoBackup's static
 * properties: LoadAuto copies them into the controls and status line, SaveAuto writes them back.
 * Every restore path ends in Restore, which validates, asks for confirmation, replaces the data
 * and then closes the main form. Restore controls are hidden from signed-in non-administrators,
 * and each action that changes data checks Ui.RequireAdmin again.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    public class BackupPage : Page
    {
        /// <summary>
        /// Shows the data folder, database size and backup folder; filled by RefreshData, not by
        /// the constructor.
        /// </summary>
        Label _info;
        /// <summary>
        /// Bound to BackupService.ListBackups; the restore button reads its "Path" column, so the
        /// listing must provide that column.
        /// </summary>
        DataGridView _grid;

        public BackupPage() : base("Backup & Restore", null)
        {
            FlowLayoutPanel top = new FlowLayoutPanel();
            top.FlowDirection = FlowDirection.TopDown;
            top.WrapContents = false;
            top.AutoScroll = false;

            _info = new Label();
            _info.AutoSize = true;
            _info.ForeColor = Ui.Muted;
            _info.Margin = new Padding(0, 0, 0, Ui.S(8));

            FlowLayoutPanel row = new FlowLayoutPanel();
            row.AutoSize = true;
            row.WrapContents = true;
            // Backups made here go to DataPaths.BackupDir, the same folder the grid lists, so they
            // appear after DoBackup refreshes the grid.
            row.Controls.Add(Ui.Btn("Backup Now", Ui.BtnKind.Primary, delegate(object s, EventArgs e) { DoBackup(DataPaths.BackupDir); }, 0));
            row.Controls.Add(Ui.Btn("Backup to Another Folder...", Ui.BtnKind.Secondary, delegate(object s, EventArgs e)
            {
                using (FolderBrowserDialog fb = new FolderBrowserDialog())
                {
                    fb.Description = "Choose backup destination (e.g. a USB drive)";
                    fb.ShowNewFolderButton = true;
                    if (fb.ShowDialog() == DialogResult.OK) DoBackup(fb.SelectedPath);
                }
            }, 0));
            row.Controls.Add(Ui.Btn("Open Backup Folder", Ui.BtnKind.Secondary,
                delegate(object s, EventArgs e) { Ui.OpenPath(DataPaths.BackupDir); }, 0));
            // Declared before the lambda so the closure captures the variable, which is only
            // assigned the backups section further down.
            Panel restoreCard = null;
            Button restoreBtn = Ui.Btn("Restore...", Ui.BtnKind.Danger, delegate(object s, EventArgs e)
            {
                if (restoreCard != null)
                {
                    // AutoScrollPosition returns negative offsets but takes positive ones, and Top
                    // is measured from the scrolled view. Subtracting the current Y gives the
                    // absolute offset: with Top 40 and Y -300, it scrolls to 340.
                    Body.AutoScrollPosition = new Point(0, restoreCard.Top - Body.AutoScrollPosition.Y);
                    _grid.Focus();
                }
            }, 0);
            // Shown when no session exists or the user is an administrator; Restore still calls
            // Ui.RequireAdmin.
            restoreBtn.Visible = App.Session == null || App.Session.IsAdmin;
            row.Controls.Add(restoreBtn);

            top.Controls.Add(_info);
            top.Controls.Add(row);
            top.Controls.Add(new Label { AutoSize = true, ForeColor = Ui.Muted, MaximumSize = new Size(Ui.S(1000), 0), Margin = new Padding(0, Ui.S(8), 0, 0), Text = "Backups use SQLite's online backup engine (safe while BRANOLIO is running) and are verified after creation. File name includes date and time. A backup is also made automatically when a new BRANOLIO version runs for the first time." });

            _grid = Ui.Grid();
            FlowLayoutPanel bottom = Ui.Flow(DockStyle.Bottom);
            bottom.Visible = App.Session == null || App.Session.IsAdmin;
            bottom.Controls.Add(Ui.Btn("Restore Selected Backup", Ui.BtnKind.Danger, delegate(object s, EventArgs e)
            {
                // With no current row there is no path to restore, so the user is warned and
                // nothing else happens.
                if (_grid.CurrentRow == null) { Ui.Warn("Select a backup in the list first."); return; }
                Restore(Convert.ToString(_grid.CurrentRow.Cells["Path"].Value));
            }, 0));
            bottom.Controls.Add(Ui.Btn("Restore From File...", Ui.BtnKind.Danger, delegate(object s, EventArgs e)
            {
                using (OpenFileDialog dlg = new OpenFileDialog())
                {
                    // .db files are restored directly; .zip, .branolio and .sanbak files are
                    // unpacked first by RestoreAny.
                    dlg.Filter = "BRANOLIO backup (*.db, *.zip, *.branolio, *.sanbak)|*.db;*.zip;*.branolio;*.sanbak|All files (*.*)|*.*";
                    dlg.InitialDirectory = DataPaths.BackupDir;
                    if (dlg.ShowDialog() == DialogResult.OK) RestoreAny(dlg.FileName);
                }
            }, 0));
            bottom.Controls.Add(Ui.Lbl("Only administrators can restore. A safety backup of the current data is taken first.", Ui.F(9, FontStyle.Regular), Ui.Muted));

            Panel card = new Panel(); card.Controls.Add(Ui.CardPanel(_grid, 0)); card.Controls.Add(bottom);
            Body.AutoScroll = true;
            // The section is kept in restoreCard so the top "Restore..." button can scroll to it.
            Panel backupsSection = Section.Make("Backups in data folder  -  Restore", card, 420); restoreCard = backupsSection; Body.Controls.Add(backupsSection);
            Body.Controls.Add(Section.Gap());
            Body.Controls.Add(Section.Auto("Create backup", top));
            Body.Controls.Add(Section.Gap());
            Body.Controls.Add(Section.Auto("Automatic backup to Google Drive / OneDrive (all companies)", BuildAuto()));
        }

        // ======================= Automatic backup settings =======================
        TextBox _abFolder;
        ComboBox _abDays, _abKeep;
        CheckBox _abMonthly;
        Label _abStatus, _abPass;

        /// <summary>
        /// Builds the scheduled-backup form as a four-column table. Controls fill it row by row,
        /// and column spans keep each row at four cells. For non-administrators the folder,
        /// schedule, retention and password controls are disabled and Save Settings is left out.
        /// Running a backup now and opening the folder stay available to everyone. The form's
        /// initial values come from LoadAuto.
        /// </summary>
        Control BuildAuto()
        {
            bool allowed = App.Session == null || App.Session.IsAdmin;
            FlowLayoutPanel col = new FlowLayoutPanel();
            col.FlowDirection = FlowDirection.TopDown; col.WrapContents = false; col.AutoScroll = false;
            _abStatus = new Label { AutoSize = true, Font = Ui.F(10, FontStyle.Bold), Margin = new Padding(0, 0, 0, Ui.S(6)), UseMnemonic = false };
            col.Controls.Add(_abStatus);

            TableLayoutPanel grid = new TableLayoutPanel();
            grid.AutoSize = true; grid.ColumnCount = 4;
            _abFolder = Ui.Txt(430);
            grid.Controls.Add(Ui.Lbl("Backup folder", null, Ui.Muted)); grid.Controls.Add(_abFolder);
            FlowLayoutPanel frow = Ui.Flow(DockStyle.None); frow.AutoSize = true; frow.Margin = new Padding(0);
            frow.Controls.Add(Ui.Btn("Browse...", Ui.BtnKind.Secondary, delegate(object s, EventArgs e)
            {
                using (FolderBrowserDialog fb = new FolderBrowserDialog())
                {
                    fb.Description = "Choose the Google Drive (My Drive) or OneDrive folder";
                    fb.ShowNewFolderButton = true;
                    // Starts the browser at the current entry only when it names an existing
                    // folder.
                    if (_abFolder.Text != string.Empty && Directory.Exists(_abFolder.Text)) fb.SelectedPath = _abFolder.Text;
                    if (fb.ShowDialog() == DialogResult.OK) _abFolder.Text = fb.SelectedPath;
                }
            }, 0));
            frow.Controls.Add(Ui.Btn("Find Google Drive", Ui.BtnKind.Secondary, delegate(object s, EventArgs e)
            {
                string g = FindCloudFolder();
                if (g == null) Ui.Warn("Google Drive / OneDrive folder was not found on this computer.\n\nInstall \"Google Drive for Desktop\" (free, from Google), sign in, then try again - or choose the folder with Browse.");
                else _abFolder.Text = g;
            }, 0));
            // Label, text box and this two-column span fill the first row: 1 + 1 + 2 = 4 cells.
            grid.Controls.Add(frow); grid.SetColumnSpan(frow, 2);

            _abDays = Ui.Combo(160, false);
            // Item order is significant: SaveAuto maps index 0–3 to 0, 1, 3 and 7 days.
            foreach (string s in new string[] { "Off", "Every day", "Every 3 days", "Every 7 days" }) _abDays.Items.Add(s);
            _abKeep = Ui.Combo(90, false);
            for (int n = 3; n <= 30; n++) _abKeep.Items.Add(n.ToString());
            _abMonthly = new CheckBox { Text = "Also keep the last backup of each month (6 months)", AutoSize = true, Margin = new Padding(0, Ui.S(6), 0, 0) };
            grid.Controls.Add(Ui.Lbl("Back up", null, Ui.Muted)); grid.Controls.Add(_abDays);
            grid.Controls.Add(Ui.Lbl("Keep latest", null, Ui.Muted));
            FlowLayoutPanel krow = Ui.Flow(DockStyle.None); krow.AutoSize = true; krow.Margin = new Padding(0);
            krow.Controls.Add(_abKeep); krow.Controls.Add(Ui.Lbl("backups of each company (older ones are deleted)", Ui.F(9, FontStyle.Regular), Ui.Muted));
            grid.Controls.Add(krow);
            // The empty label fills the first column so the check box starts in the second column
            // and spans the other three.
            grid.Controls.Add(new Label()); grid.Controls.Add(_abMonthly); grid.SetColumnSpan(_abMonthly, 3);
            // Shows only whether a password is set, never the password itself.
            _abPass = Ui.Lbl(string.Empty, null, Ui.Muted);
            grid.Controls.Add(Ui.Lbl("Password", null, Ui.Muted)); grid.Controls.Add(_abPass);
            FlowLayoutPanel prow = Ui.Flow(DockStyle.None); prow.AutoSize = true; prow.Margin = new Padding(0);
            prow.Controls.Add(Ui.Btn("Set Password...", Ui.BtnKind.Secondary, delegate(object s, EventArgs e) { SetBackupPassword(); }, 0));
            prow.Controls.Add(Ui.Btn("Remove Password", Ui.BtnKind.Secondary, delegate(object s, EventArgs e)
            {
                // If no password is set there is nothing to remove, so no confirmation is shown.
                if (AutoBackup.Password == string.Empty) return;
                if (Ui.Confirm("Remove the backup password?\n\nNew backups will be plain .zip files (not encrypted). Old protected backups still need the old password.")) { AutoBackup.Password = string.Empty; LoadAuto(); }
            }, 0));
            grid.Controls.Add(prow); grid.SetColumnSpan(prow, 2);
            col.Controls.Add(grid);

            FlowLayoutPanel btns = Ui.Flow(DockStyle.None);
            btns.AutoSize = true; btns.Margin = new Padding(0, Ui.S(8), 0, 0);
            if (allowed) btns.Controls.Add(Ui.Btn("Save Settings", Ui.BtnKind.Primary, delegate(object s, EventArgs e) { SaveAuto(); }, 0));
            btns.Controls.Add(Ui.Btn("Back Up All Companies Now", Ui.BtnKind.Secondary, delegate(object s, EventArgs e) { RunAutoNow(); }, 0));
            btns.Controls.Add(Ui.Btn("Open Backup Folder", Ui.BtnKind.Secondary, delegate(object s, EventArgs e)
            {
                // Checks the saved folder, not the text box, so unsaved edits have no effect here.
                // Root is created before opening because it may not exist until the first run.
                if (AutoBackup.Folder == string.Empty || !Directory.Exists(AutoBackup.Folder)) { Ui.Warn("Set and save the backup folder first."); return; }
                Directory.CreateDirectory(AutoBackup.Root); Ui.OpenPath(AutoBackup.Root);
            }, 0));
            col.Controls.Add(btns);
            col.Controls.Add(new Label { AutoSize = true, ForeColor = Ui.Muted, MaximumSize = new Size(Ui.S(1000), 0), Margin = new Padding(0, Ui.S(6), 0, 0), Font = Ui.F(9, FontStyle.Regular), Text = "Runs when BRANOLIO is opened (after sign-in) and when it is closed, once the chosen days have passed. Only companies changed since their last backup are copied. Install \"Google Drive for Desktop\" and choose its My Drive folder: Google uploads the files to the cloud by itself. These settings are for this computer only. With a password, backups are AES-256 encrypted (.branolio) - if the password is forgotten they cannot be opened." });

            foreach (Control c in new Control[] { _abFolder, _abDays, _abKeep, _abMonthly }) c.Enabled = allowed;
            foreach (Control c in prow.Controls) c.Enabled = allowed;
            foreach (Control c in frow.Controls) c.Enabled = allowed;
            LoadAuto();
            return col;
        }
        /// <summary>
        /// Copies AutoBackup's saved settings into the controls and builds the status line. Stored
        /// days map onto the four choices: 0 or less → Off, 1 → daily, 2–3 → every 3 days, anything
        /// more → every 7 days. A stored 5 shows as "Every 7 days" and becomes 7 if saved again.
        /// </summary>
        void LoadAuto()
        {
            _abFolder.Text = AutoBackup.Folder;
            int d = AutoBackup.Days; _abDays.SelectedIndex = d <= 0 ? 0 : (d == 1 ? 1 : (d <= 3 ? 2 : 3));
            _abKeep.SelectedItem = AutoBackup.Keep.ToString();
            _abMonthly.Checked = AutoBackup.KeepMonthly;
            _abPass.Text = AutoBackup.Password == string.Empty ? "Not set (plain .zip)" : "Set (encrypted .branolio)";
            string t;
            if (!AutoBackup.Enabled) { t = "Automatic backup is OFF on this computer."; _abStatus.ForeColor = Ui.WarnColor; }
            else
            {
                // Days 1 reads "every day" and Days 3 reads "every 3 days"; the running note
                // appears only while AutoBackup.Running is true.
                t = "ON - every " + (AutoBackup.Days == 1 ? "day" : AutoBackup.Days + " days") + ".   Last backup: " + AutoBackup.LastRunText + (AutoBackup.Running ? "   (running now ...)" : string.Empty);
                if (AutoBackup.LastError != string.Empty) t += "\nLast problem: " + AutoBackup.LastError;
                // Red when the last run left an error, green otherwise.
                _abStatus.ForeColor = AutoBackup.LastError != string.Empty ? Ui.Danger : Color.FromArgb(22,163,74);
            }
            _abStatus.Text = t;
        }
        /// <summary>
        /// Checks the entries, then writes them to AutoBackup. A non-zero schedule needs an
        /// existing folder, and the folder may not lie under DataPaths.Root. Trailing separators
        /// are trimmed and the prefix test ignores case, so a folder under the data root is
        /// rejected. LastError is cleared so the status line no longer shows the old problem.
        /// </summary>
        void SaveAuto()
        {
            if (!Ui.RequireAdmin()) return;
            string folder = _abFolder.Text.Trim();
            // With no item selected, SelectedIndex is -1; Math.Max turns that into 0, which means
            // Off.
            int d = new int[] { 0, 1, 3, 7 }[Math.Max(0, _abDays.SelectedIndex)];
            if (d > 0 && (folder == string.Empty || !Directory.Exists(folder))) { Ui.Warn("Choose an existing backup folder (e.g. the Google Drive \"My Drive\" folder)."); return; }
            if (folder != string.Empty && folder.TrimEnd('\\', '/').StartsWith(DataPaths.Root.TrimEnd('\\', '/'), StringComparison.OrdinalIgnoreCase))
            { Ui.Warn("Choose a folder outside the BRANOLIO data folder (a cloud folder or another drive)."); return; }
            Ui.Try(delegate()
            {
                AutoBackup.Folder = folder; AutoBackup.Days = d;
                // Falls back to 10 when no retention count is selected.
                AutoBackup.Keep = int.Parse(Convert.ToString(_abKeep.SelectedItem ?? "10"));
                AutoBackup.KeepMonthly = _abMonthly.Checked;
                AutoBackup.LastError = string.Empty;
                LoadAuto();
                // Repaints the main window so anything it draws from these settings is updated.
                if (MainForm.Instance != null) MainForm.Instance.Invalidate(true);
                if (d > 0 && Ui.Confirm("Settings saved.\n\nMake the first backup of all companies now?")) RunAutoNow();
            });
        }
        /// <summary>
        /// Runs AutoBackup.Run synchronously on the UI thread, showing a wait cursor that the
        /// finally block always resets. When automatic backup is off, the saved folder must still
        /// exist. The outcome is reported from the returned Result.
        /// </summary>
        void RunAutoNow()
        {
            if (!AutoBackup.Enabled)
            {
                if (AutoBackup.Folder == string.Empty || !Directory.Exists(AutoBackup.Folder))
                { Ui.Warn("Set and save the backup folder first."); return; }
            }
            // Prevents a second run from starting while one is in progress.
            if (AutoBackup.Running) { Ui.Info("A backup is already running. Please wait a moment."); return; }
            Cursor = Cursors.WaitCursor;
            AutoBackup.Result r;
            try { r = AutoBackup.Run(false, null); } finally { Cursor = Cursors.Default; }
            LoadAuto();
            if (MainForm.Instance != null) MainForm.Instance.Invalidate(true);
            // Lists at most eight errors: with 12 errors, GetRange(0, 8) shows the first eight.
            if (r.Errors.Count > 0) Ui.Warn("Backup finished with problems:\n" + r.Summary + "\n\n" + string.Join("\n", r.Errors.GetRange(0, Math.Min(8, r.Errors.Count)).ToArray()));
            else Ui.Info("Backup finished.\n" + r.Companies + " companies: " + r.Summary + "\n\nFolder: " + AutoBackup.Root);
        }
        /// <summary>
        /// The password is stored in AutoBackup only when it has at least six characters and both
        /// entries match; it applies to backups made afterwards.
        /// </summary>
        void SetBackupPassword()
        {
            if (!Ui.RequireAdmin()) return;
            using (FormDialog f = new FormDialog("Backup password", 480))
            {
                TextBox p1 = f.Row<TextBox>("New password", Ui.Reveal(Ui.Txt(220)));
                TextBox p2 = f.Row<TextBox>("Repeat password", Ui.Reveal(Ui.Txt(220)));
                f.Note("Backups made from now on are encrypted with this password (AES-256). Write it down safely - a forgotten password cannot be recovered and the backups cannot be opened without it.");
                f.SetOkText("Set Password");
                f.OnSave = delegate()
                {
                    if (p1.Text.Length < 6) { Ui.Warn("Use at least 6 characters."); return false; }
                    if (p1.Text != p2.Text) { Ui.Warn("The two passwords are not the same."); return false; }
                    AutoBackup.Password = p1.Text;
                    return true;
                };
                if (f.ShowDialog(this) == DialogResult.OK) LoadAuto();
            }
        }
        /// <summary>
        /// Returns the first existing folder found, in this order. First, a "My Drive", "Mon Drive"
        /// or "Meine Ablage" folder at the root of each ready drive. Then Google Drive folders
        /// under the user profile. Then the folder named by the OneDrive environment variable.
        /// Returns null when none exists or when the search throws.
        /// </summary>
        static string FindCloudFolder()
        {
            try
            {
                foreach (DriveInfo drv in DriveInfo.GetDrives())
                {
                    try
                    {
                        // Drives that are not ready, such as empty card readers, are skipped. The
                        // inner catch ignores a drive whose check throws and goes on to the next
                        // one.
                        if (!drv.IsReady) continue;
                        foreach (string name in new string[] { "My Drive", "Mon Drive", "Meine Ablage" })
                        {
                            string p = Path.Combine(drv.RootDirectory.FullName, name);
                            if (Directory.Exists(p)) return p;
                        }
                    }
                    catch { }
                }
                string home = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);
                foreach (string sub in new string[] { @"Google Drive\My Drive", "My Drive", "Google Drive" })
                {
                    string p = Path.Combine(home, sub);
                    if (Directory.Exists(p)) return p;
                }
                string od = Environment.GetEnvironmentVariable("OneDrive");
                if (!string.IsNullOrEmpty(od) && Directory.Exists(od)) return od;
            }
            catch { }
            return null;
        }

        public override void RefreshData()
        {
            // Size is shown in KB to one decimal place: 2,457,600 bytes / 1024 = 2400.0 KB.
            _info.Text = "Data folder:  " + DataPaths.Root + "\nDatabase:      " + DataPaths.DatabaseFile + "   (" + Math.Round(new FileInfo(DataPaths.DatabaseFile).Length / 1024.0, 1) + " KB)" + "\nBackup folder: " + DataPaths.BackupDir;
            _grid.DataSource = BackupService.ListBackups(DataPaths.BackupDir);
        }

        /// <summary>
        /// On success the new backup is logged to the audit trail and the grid is refreshed. If
        /// creation throws, RefreshData is skipped, but the finally block still resets the cursor.
        /// </summary>
        void DoBackup(string folder)
        {
            Ui.Try(delegate()
            {
                Cursor = Cursors.WaitCursor;
                try { string p = BackupService.Create(folder, "manual"); Audit.Act("BACKUP", "Backup made: " + p, string.Empty, null, string.Empty); Ui.Info("Backup created and verified:\n" + p); }
                finally { Cursor = Cursors.Default; }
                RefreshData();
            });
        }

        /// <summary>
        /// Files that are not archives go straight to Restore. For archives the admin check comes
        /// first, then a password prompt only if AutoBackup.IsEncrypted reports encryption. The
        /// archive is unpacked to a temporary file and that file is restored. The temporary file is
        /// deleted in the finally block, and any error while deleting it is ignored.
        /// </summary>
        void RestoreAny(string path)
        {
            string ext = Path.GetExtension(path).ToLowerInvariant();
            if (ext != ".zip" && ext != ".branolio" && ext != ".sanbak") { Restore(path); return; }
            if (!Ui.RequireAdmin()) return;
            string pass = string.Empty;
            if (AutoBackup.IsEncrypted(path))
            {
                using (FormDialog f = new FormDialog("Password of this backup", 440))
                {
                    TextBox p1 = f.Row<TextBox>("Backup password", Ui.Reveal(Ui.Txt(220)));
                    // The dialog accepts any entry; a wrong password surfaces when ExtractToTemp
                    // fails.
                    f.SetOkText("Open Backup"); f.OnSave = delegate() { return true; };
                    if (f.ShowDialog(this) != DialogResult.OK) return;
                    pass = p1.Text;
                }
            }
            string tmp = null;
            try
            {
                // Ui.Try's result decides whether to go on; when extraction fails, no restore is
                // attempted.
                if (!Ui.Try(delegate() { tmp = AutoBackup.ExtractToTemp(path, pass); })) return;
                // Passes the archive's name so the confirmation shows the file the user picked,
                // not the temporary copy.
                Restore(tmp, Path.GetFileName(path));
            }
            finally { if (tmp != null) { try { File.Delete(tmp); } catch { } } }
        }

        void Restore(string path) { Restore(path, Path.GetFileName(path)); }
        /// <summary>
        /// Runs BackupService.Validate, which returns null when the file is usable and a reason
        /// otherwise. It then reads the backup's company and record counts from the first row of
        /// Info and asks for confirmation. A warning is added when the backup's company differs
        /// from App.CompanyName.
        /// </summary>
        void Restore(string path, string shownName)
        {
            if (!Ui.RequireAdmin()) return;
            string problem = BackupService.Validate(path);
            if (problem != null) { Ui.Warn("This file cannot be restored:\n" + problem); return; }
            DataRow r = BackupService.Info(path).Rows[0];
            if (!Ui.Confirm("RESTORE DATABASE?\n\nBackup file: " + shownName + "\nCompany: " + r["company"] + "\nInvoices: " + r["invoices"] + "   Products: " + r["products"] + "   Parties: " + r["parties"]
                + (Convert.ToString(r["company"]) != App.CompanyName ? "\n\nWARNING: this backup is of \"" + r["company"] + "\", but the company open now is \"" + App.CompanyName + "\"." : string.Empty)
                + "\n\nAll current data will be REPLACED by this backup.\nA safety backup of the current data will be made first.\n\nContinue?")) return;
            Ui.Try(delegate()
            {
                // BackupService.Restore returns the path of the safety backup it took of the data
                // being replaced.
                string safety = BackupService.Restore(path);
                Ui.Info("Restore completed.\n\nSafety backup of the previous data:\n" + safety + "\n\nPlease log in again.");
                // Sets LoggedOut before closing the main form, so the user is asked to sign in
                // again on the restored data.
                if (MainForm.Instance != null) { MainForm.Instance.LoggedOut = true; MainForm.Instance.Close(); }
            });
        }
    }
}
