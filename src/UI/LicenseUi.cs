/*
 * Dialog helpers for activating a product key and installing an update. ActivateKey rejects empty,
 * malformed or already used keys locally, then asks the licence server; it stops only when the
 * server was reached and refused the key with a revoke, and otherwise activates, using the
 * server's expiry date only when the server accepted. InstallUpdate downloads on a background
 * thread while the UI thread keeps pumping messages, then makes a backup when a database is open,
 * starts the installer and exits the application.
 */
using System;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    public static class LicenseUi
    {
        /// <summary>Validates the key against this machine and activates it.</summary>
        public static bool ActivateKey(IWin32Window owner, string key)
        {
            key = (key ?? string.Empty).Trim();
            if (key == string.Empty) { Ui.Warn("Please enter the product key."); return false; }
            if (!License.IsValidKey(key)) { Ui.Warn("This product key is not valid. Please check it and try again.\n(Format: KSAN-XXXXX-XXXXX-XXXXX)"); return false; }
            // A key already in UsedKeys is refused, so renewing always needs a new key.
            if (License.UsedKeys.Contains(License.Pretty(key))) { Ui.Warn("This key has already been used on this computer.\nPlease use a NEW key to renew."); return false; }
            Online.LicenseReply rep = null;
            Cursor.Current = Cursors.WaitCursor;
            try { rep = Online.Activate(key); }
            finally { Cursor.Current = Cursors.Default; }
            // Only this case blocks activation: the server was reached, refused the key and asked
            // for it to be revoked.
            if (rep.Reached && !rep.Ok && rep.Revoke)
            {
                Ui.Warn("The licence server did not accept this key:\n" + (rep.Message == string.Empty ? "unknown reason" : rep.Message));
                return false;
            }
            // A refusal without revoke is handled as if the server was not reached, so the key is
            // activated offline below with no server expiry date.
            if (rep.Reached && !rep.Ok) rep.Reached = false;   // not revoked: activate by key and verify later
            if (!Ui.Try(() =>
            {
                // The server's expiry date is passed only when the server was reached and accepted
                // the key; otherwise null.
                License.Activate(key, rep.Reached ? (DateTime?)rep.Expires : null);
                if (rep.Reached) License.ApplyOnline(true, rep.Expires, rep.Message, false);
            })) return false;
            Ui.Info("Product key activated.\n\n"
                + "Licence valid until " + License.Expires.Value.ToString("yyyy-MM-dd") + " (" + NepaliDate.ToBS(License.Expires.Value) + " BS)  -  " + License.DaysLeft + " days.\n"
                + (rep.Reached ? "Verified online." : "Activated offline. It will be verified automatically when the internet is available."));
            return true;
        }

        /// <summary>Downloads the update on a worker thread with progress shown in the label, then runs the installer.</summary>
        public static void InstallUpdate(IWin32Window owner, UpdateInfo u, Label progress)
        {
            if (u == null || !u.IsNewer) { Ui.Info("BRANOLIO is up to date (version " + AppConfig.AppVersion + ")."); return; }
            if (!Ui.Confirm("Download and install BRANOLIO " + u.Version + "?\n\n" + (u.Notes ?? string.Empty)
                + "\n\nBRANOLIO will close while the update is installed. Your data is not changed; a backup is made automatically on first start after the update.")) return;
            string file = null;
            Exception err = null;
            // The worker only sets file or err; the UI thread reads them after the thread has
            // ended.
            var worker = new System.Threading.Thread(() =>
            {
                try
                {
                    file = Online.Download(u, pct =>
                    {
                        try
                        {
                            // The progress callback runs on the worker thread, so the label is
                            // updated through BeginInvoke, and any error there is swallowed so it
                            // cannot stop the download.
                            if (progress != null && progress.IsHandleCreated)
                                progress.BeginInvoke(new Action(() => progress.Text = "Downloading update... " + pct + "%"));
                        }
                        catch { }
                    });
                }
                catch (Exception x) { err = x; }
            });
            worker.IsBackground = true;
            worker.Start();
            // Polls every 50 ms and keeps processing window messages, so the form repaints and the
            // label updates while the download runs.
            while (worker.IsAlive) { System.Windows.Forms.Application.DoEvents(); System.Threading.Thread.Sleep(50); }
            if (err != null)
            {
                Ui.Warn("Update download failed:\n" + err.Message);
                if (progress != null) progress.Text = string.Empty;
                return;
            }
            // A backup is made only when a database is open; if it fails, the update still goes
            // ahead.
            if (App.Db != null) { try { BackupService.Create(null, "before_update"); } catch { } }
            // UseShellExecute lets the operating system open the downloaded file by its type.
            try { System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(file) { UseShellExecute = true }); }
            catch (Exception x) { Ui.Warn("Could not start the installer:\n" + x.Message + "\n\nThe file is saved at:\n" + file); return; }
            // Exits after starting the installer, as the confirmation message told the user.
            System.Windows.Forms.Application.Exit();
        }
    }
}
