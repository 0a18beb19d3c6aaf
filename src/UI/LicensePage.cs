/*
 * The administrator's License & Updates page. The licence section shows the state in the words
 * of the sidebar card, License.StateText, and the expiry in AD and BS with the days left (or the
 * trial's days left), and takes a product key that LicenseUi.ActivateKey checks and activates.
 * The updates section shows the program version and any update Online reports, and installs it
 * through LicenseUi.InstallUpdate. RefreshData re-reads License and Online on every visit.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    /// <summary>
    /// Builds the licence and update sections once in the constructor. RefreshData can then run on
    /// any visit and overwrites every status label from License and Online. A successful Activate
    /// clears the key, runs RefreshData again and asks the main window to redraw its badges. The
    /// update button's handler reads Online.PendingUpdate and _progress only when it is clicked, so
    /// it always acts on the latest update check.
    /// </summary>
    public class LicensePage : Page
    {
        Label _status, _state, _expiry, _version, _update, _progress;
        TextBox _key;
        Button _updBtn;

        public LicensePage() : base("License & Updates", "Licence state, product key and program updates.")
        {
            var lic = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, WrapContents = false };
            // UseMnemonic off makes an ampersand in the shown text appear as itself rather than
            // underline the next letter.
            _status = new Label { AutoSize = true, Font = Ui.F(14, FontStyle.Bold), UseMnemonic = false };
            // A zero maximum height with a fixed maximum width lets the AutoSize label wrap long
            // text onto more lines instead of growing wider.
            _state = new Label { AutoSize = true, ForeColor = Ui.Text, UseMnemonic = false, MaximumSize = new Size(Ui.S(900), 0), Margin = new Padding(0, Ui.S(4), 0, 0) };
            _expiry = new Label { AutoSize = true, ForeColor = Ui.Muted, UseMnemonic = false, Margin = new Padding(0, Ui.S(4), 0, Ui.S(10)) };
            lic.Controls.Add(_status); lic.Controls.Add(_state); lic.Controls.Add(_expiry);

            var keyRow = new FlowLayoutPanel { AutoSize = true, WrapContents = false, Margin = new Padding(0) };
            _key = Ui.Txt(300);
            // Typed letters are stored in upper case, so ActivateKey always gets an upper-case key
            // whatever the user types.
            _key.CharacterCasing = CharacterCasing.Upper;
            keyRow.Controls.Add(Ui.Lbl("Product key", Ui.Bold, Ui.Text));
            keyRow.Controls.Add(_key);
            keyRow.Controls.Add(Ui.Btn("Activate", Ui.BtnKind.Primary, (s, e) => Activate(), 0));
            lic.Controls.Add(keyRow);
            var note = Ui.Lbl("Format KSAN-XXXXX-XXXXX-XXXXX (keys starting SNVA- also work). Each key gives 365 days. When the internet is available the key is also verified online.", null, Ui.Muted);
            note.MaximumSize = new Size(Ui.S(900), 0);
            lic.Controls.Add(note);

            var upd = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, WrapContents = false };
            _version = new Label { AutoSize = true, Font = Ui.Bold, ForeColor = Ui.Text, UseMnemonic = false };
            _update = new Label { AutoSize = true, ForeColor = Ui.Muted, UseMnemonic = false, MaximumSize = new Size(Ui.S(900), 0), Margin = new Padding(0, Ui.S(4), 0, Ui.S(8)) };
            // _progress is still null at this point, but the lambda reads the field when clicked,
            // after the constructor has set it.
            _updBtn = Ui.Btn("Check for Update", Ui.BtnKind.Secondary, (s, e) => LicenseUi.InstallUpdate(FindForm(), Online.PendingUpdate, _progress), 0);
            _progress = new Label { AutoSize = true, ForeColor = Ui.Muted, UseMnemonic = false, Margin = new Padding(0, Ui.S(6), 0, 0) };
            upd.Controls.Add(_version); upd.Controls.Add(_update); upd.Controls.Add(_updBtn); upd.Controls.Add(_progress);

            Body.AutoScroll = true;
            Body.Controls.Add(Section.Auto("Licence", lic));
            Body.Controls.Add(Section.Gap());
            Body.Controls.Add(Section.Auto("Updates", upd));
        }

        public override void RefreshData()
        {
            // The checks run in order: read-only first, then trial, then expiring. A trial that is
            // also in its warning period is titled "Free trial" but drawn in the warning colour; a
            // trial outside it is drawn in the success colour.
            bool ro = License.ReadOnly, warn = License.Warn;
            // Same wording and colours as the licence card in the sidebar.
            _status.Text = ro ? "Read-only mode" : License.State == LicenseState.Trial ? "Free trial" : warn ? "Licence expiring" : "Licensed";
            _status.ForeColor = ro ? Ui.Danger : warn ? Ui.WarnColor : Ui.Success;
            string st = License.StateText();
            // StateText must return at least one character, or st[0] throws.
            _state.Text = char.ToUpper(st[0]) + st.Substring(1);
            // A negative DaysLeft, for example -3, reads "expired 3 days ago."
            if (License.IsTrial)
                _expiry.Text = "Trial days left: " + License.TrialDaysLeft;
            else if (License.Expires.HasValue)
                _expiry.Text = "Licence valid until " + License.Expires.Value.ToString("yyyy-MM-dd") + " (" + NepaliDate.ToBS(License.Expires.Value) + " BS)  -  "
                    + (License.DaysLeft >= 0 ? License.DaysLeft + " days left." : "expired " + (-License.DaysLeft) + " days ago.");
            else
                _expiry.Text = "No product key.";

            _version.Text = "Version " + AppConfig.AppVersion;
            UpdateInfo u = Online.PendingUpdate;
            // Without a pending update, or with one that is not newer, the button is relabelled
            // but still calls InstallUpdate with the same PendingUpdate.
            bool newer = u != null && u.IsNewer;
            _update.Text = newer ? "Update available: version " + u.Version + (string.IsNullOrEmpty(u.Notes) ? string.Empty : "\n" + u.Notes) : "No update found.";
            _updBtn.Text = newer ? "Install Update" : "Check for Update";
        }

        void Activate()
        {
            // On failure the typed key stays in the box so it can be corrected.
            if (!LicenseUi.ActivateKey(FindForm(), _key.Text)) return;
            _key.Text = string.Empty;
            RefreshData();
            // MainForm.Instance can be null, so the badge refresh is skipped then.
            if (MainForm.Instance != null) MainForm.Instance.UpdateBadges();
        }
    }
}
