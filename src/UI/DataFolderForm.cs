/*
 * Chooses the data folder that holds all companies: on the first run and from the company picker's
 * Change Data Folder. The path is checked with DataPaths.ValidateFolder (which creates the folder);
 * SelectedFolder is set only on OK, and the caller stores it in AppConfig.
 */
using System;
using System.IO;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    public class DataFolderForm : FormDialog
    {
        public string SelectedFolder;

        public DataFolderForm(string prompt)
            : base("BRANOLIO - Data Folder", 640)
        {
            Note(prompt);
            TextBox path = Row("Data folder", Ui.Txt(300));
            string cur = AppConfig.DataFolder;
            path.Text = !string.IsNullOrWhiteSpace(cur) ? cur
                : Environment.OSVersion.Platform == PlatformID.Win32NT ? @"D:\BRANOLIO_Data"
                : Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "BRANOLIO_Data");
            Row(string.Empty, Ui.Btn("Browse...", Ui.BtnKind.Secondary, delegate
            {
                using (FolderBrowserDialog fb = new FolderBrowserDialog { Description = prompt, ShowNewFolderButton = true })
                {
                    if (Directory.Exists(path.Text.Trim())) fb.SelectedPath = path.Text.Trim();
                    if (fb.ShowDialog(this) == DialogResult.OK) path.Text = fb.SelectedPath;
                }
            }));
            Note("Every company gets its own folder inside it. On a network, choose the same shared folder on every computer.");
            SetOkText("Use this Folder");
            OnSave = delegate
            {
                string p = path.Text.Trim();
                string err = DataPaths.ValidateFolder(p);
                if (err != null) { Ui.Warn(err); return false; }
                SelectedFolder = Path.GetFullPath(p);
                return true;
            };
        }
    }
}
