/*
 * Lock screen for the signed-in user. Start and Stop follow MainForm's life: a message filter
 * resets the idle clock on every key and mouse message (modal bills included) and takes Ctrl+L,
 * and a timer locks after Minutes without use (per computer in AppConfig, 0 = off, default 5).
 * The lock screen covers the program and keeps every open form; the user's password unlocks it
 * (a wrong one is logged as UNLOCK FAILED). Sign out closes the open forms without their discard
 * prompts (SigningOut) and closes MainForm with LoggedOut, so the start shows the login again.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    public static class IdleLock
    {
        private const string Key = "AutoLockMinutes";
        private static Timer _timer;
        private static Filter _filter;
        private static DateTime _last = DateTime.Now;
        private static LockForm _lock;

        /// <summary>True while the lock screen signs the user out; entry forms then close without asking.</summary>
        public static bool SigningOut { get; private set; }

        public static int Minutes
        {
            get { int m; return int.TryParse(AppConfig.Get(Key), out m) && m >= 0 ? m : 5; }
            set { AppConfig.Set(Key, Math.Max(0, value).ToString()); }
        }

        public static void Start()
        {
            Stop();
            _last = DateTime.Now;
            _filter = new Filter();
            Application.AddMessageFilter(_filter);
            _timer = new Timer { Interval = 15000 };
            _timer.Tick += delegate
            {
                int m = Minutes;
                if (m > 0 && (DateTime.Now - _last).TotalMinutes >= m) LockNow(true);
            };
            _timer.Start();
        }

        public static void Stop()
        {
            if (_timer != null) { _timer.Stop(); _timer.Dispose(); _timer = null; }
            if (_filter != null) { Application.RemoveMessageFilter(_filter); _filter = null; }
            SigningOut = false;
        }

        public static void LockNow(bool auto)
        {
            if (_lock != null || App.Session == null || App.Db == null) return;
            Form owner = Form.ActiveForm ?? MainForm.Instance;
            bool signOut;
            using (LockForm f = new LockForm(auto))
            {
                _lock = f;
                try { if (owner != null) f.ShowDialog(owner); else f.ShowDialog(); }
                finally { _lock = null; _last = DateTime.Now; }
                signOut = f.SignOut;
            }
            if (signOut) SignOut();
        }

        private static void SignOut()
        {
            SigningOut = true;
            Audit.Act("LOGOUT", "Signed out (lock screen)", string.Empty);
            MainForm main = MainForm.Instance;
            List<Form> dialogs = new List<Form>(), others = new List<Form>();
            foreach (Form f in Application.OpenForms) if (f != main) (f.Modal ? dialogs : others).Insert(0, f);
            // dialogs first, newest first
            dialogs.AddRange(others);
            foreach (Form f in dialogs) try { f.Close(); } catch { }
            if (main == null) { SigningOut = false; return; }
            main.LoggedOut = true;
            // Closed only once the modal loops of the closed dialogs have ended; closing it from
            // inside one would leave the outer message loop running.
            Timer wait = new Timer { Interval = 100 };
            wait.Tick += delegate
            {
                foreach (Form f in Application.OpenForms) if (f != main && f.Modal) return;
                wait.Stop();
                wait.Dispose();
                main.Close();
            };
            wait.Start();
        }

        private class Filter : IMessageFilter
        {
            public bool PreFilterMessage(ref Message m)
            {
                // WM_KEYDOWN, WM_SYSKEYDOWN and the mouse messages
                bool key = m.Msg == 0x100 || m.Msg == 0x104;
                if (key || (m.Msg >= 0x200 && m.Msg <= 0x20E)) _last = DateTime.Now;
                if (key && ((int)m.WParam.ToInt64() & 0xFFFF) == (int)Keys.L && Control.ModifierKeys == Keys.Control && _lock == null)
                {
                    // posted, so the lock screen's modal loop does not run inside the filter
                    MainForm main = MainForm.Instance;
                    if (main != null) main.BeginInvoke(new Action(delegate { LockNow(false); }));
                    return true;
                }
                return false;
            }
        }

        private class LockForm : Form
        {
            public bool SignOut;
            private bool _done;
            private readonly TextBox _pw;
            private readonly Label _msg;

            public LockForm(bool auto)
            {
                Text = "BRANOLIO - Locked";
                FormBorderStyle = FormBorderStyle.None;
                ShowInTaskbar = false;
                TopMost = true;
                KeyPreview = true;
                BackColor = Ui.Sidebar;
                Font = Ui.Body;
                StartPosition = FormStartPosition.Manual;
                MainForm main = MainForm.Instance;
                Bounds = main != null && main.WindowState != FormWindowState.Minimized ? Screen.FromControl(main).Bounds : Screen.PrimaryScreen.Bounds;

                Panel card = new Panel { Size = new Size(Ui.S(440), Ui.S(300)), BackColor = Color.White, Padding = new Padding(Ui.S(24)) };
                FlowLayoutPanel col = new FlowLayoutPanel { Dock = DockStyle.Fill, FlowDirection = FlowDirection.TopDown, WrapContents = false };
                col.Controls.Add(Ui.Lbl("BRANOLIO is locked", Ui.F(16f, FontStyle.Bold), Ui.Text));
                col.Controls.Add(Ui.Lbl(App.CompanyName + "\n" + App.Session.FullName + " (" + App.Session.Username + ")"
                    + (auto ? "\nLocked after " + Minutes + " minutes without use." : string.Empty), null, Ui.Muted));
                col.Controls.Add(Ui.Lbl("Password", null, Ui.Muted));
                _pw = Ui.Reveal(Ui.Txt(380));
                col.Controls.Add(_pw);
                _msg = Ui.Lbl(string.Empty, null, Ui.Danger);
                col.Controls.Add(_msg);
                FlowLayoutPanel buttons = new FlowLayoutPanel { AutoSize = true, FlowDirection = FlowDirection.LeftToRight };
                Button unlock = Ui.Btn("Unlock", Ui.BtnKind.Primary, delegate { Unlock(); });
                buttons.Controls.Add(unlock);
                buttons.Controls.Add(Ui.Btn("Sign out", Ui.BtnKind.Secondary, delegate { DoSignOut(); }));
                col.Controls.Add(buttons);
                card.Controls.Add(col);
                Controls.Add(card);
                AcceptButton = unlock;
                Layout += delegate { card.Location = new Point((ClientSize.Width - card.Width) / 2, (ClientSize.Height - card.Height) / 2); };
                Shown += delegate { Activate(); _pw.Focus(); };
                // only Unlock and Sign out end the lock (not Alt+F4 or Escape)
                FormClosing += delegate(object s, FormClosingEventArgs e) { if (!_done && e.CloseReason == CloseReason.UserClosing) e.Cancel = true; };
            }

            private void Unlock()
            {
                if (UserService.CheckPassword(App.Session.UserId, _pw.Text)) { _done = true; DialogResult = DialogResult.OK; return; }
                Audit.Act("UNLOCK FAILED", "Wrong password on the lock screen", "User", App.Session.UserId, App.Session.Username);
                _msg.Text = "Wrong password.";
                _pw.Clear();
                _pw.Focus();
            }

            private void DoSignOut()
            {
                if (!Ui.Confirm("Sign out of BRANOLIO?\n\nOpen entries that are not saved are closed without saving.")) return;
                SignOut = true;
                _done = true;
                DialogResult = DialogResult.Cancel;
            }
        }
    }
}
