/*
 * The program's start: configuration migration, the native SQLite library, UI scaling, the data
 * folder on the first run and the licence; then the loop of company picker, login and main window.
 * MainForm's closing flags choose the next step: RestartUi reopens it in the same session,
 * SwitchCompany goes back to the picker, LoggedOut back to the login of the company open now.
 * OpenCompany, SignIn and AfterMain hold the steps that need no screen.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    public static class Program
    {
        public enum Step { Login, Main, Picker, Exit }

        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.ThreadException += delegate(object s, ThreadExceptionEventArgs e) { Ui.Error(e.Exception.Message); };
            AppDomain.CurrentDomain.UnhandledException += delegate(object s, UnhandledExceptionEventArgs e) { Ui.Error(Convert.ToString(e.ExceptionObject)); };
            AppConfig.MigrateFromZenretra();
            Native.LoadNative();
            Ui.Init();
            if (string.IsNullOrWhiteSpace(AppConfig.DataFolder))
                using (DataFolderForm dlg = new DataFolderForm("Welcome to BRANOLIO. Choose the folder where BRANOLIO keeps all companies (it can be a shared folder on the server)."))
                {
                    dlg.StartPosition = FormStartPosition.CenterScreen;
                    dlg.ShowInTaskbar = true;
                    if (dlg.ShowDialog() != DialogResult.OK) return;
                    AppConfig.DataFolder = dlg.SelectedFolder;
                }
            try { License.Load(); } catch { }

            Step step = Step.Picker;
            while (step != Step.Exit)
            {
                if (step == Step.Picker)
                {
                    string folder;
                    using (CompanyForm cf = new CompanyForm())
                    {
                        if (cf.ShowDialog() != DialogResult.OK) break;
                        folder = cf.Selected;
                    }
                    string bad = OpenCompany(folder);
                    if (bad != null) Ui.Error(bad);
                    else step = Step.Login;
                }
                else if (step == Step.Login)
                    step = ShowLogin() ? Step.Main : Step.Picker;
                else
                    step = RunMain();
            }
        }

        /// <summary>Opens, checks and upgrades the picked company. Null when it is ready, else the
        /// message to show; the company is closed again then.</summary>
        public static string OpenCompany(string folder)
        {
            try
            {
                App.Open(folder);
                string bad = Schema.Validate(App.Db);
                if (bad != null) throw new BizException("This company's data is damaged and cannot be opened:\n" + bad + "\n\nRestore it from a backup.");
                // before the upgrade, so the safety copy holds the old version
                try { BackupService.AutoBackupOnVersionChange(); }
                catch (Exception ex) { Ui.Warn("The safety backup before the update could not be made:\n" + ex.Message); }
                Schema.Create(App.Db);
                CompanyService.Touch(folder);
                return null;
            }
            catch (Exception ex)
            {
                App.Close();
                return ex.Message;
            }
        }

        /// <summary>Login and the steps after it. Null for a wrong username or password;
        /// BizException for the throttle or a deactivated account.</summary>
        public static Session SignIn(string username, string password)
        {
            Session s = UserService.Login(username ?? string.Empty, password ?? string.Empty);
            if (s == null) return null;
            App.Session = s;
            s.Perms = Perm.Parse(Convert.ToString(App.Db.Scalar("SELECT perms FROM users WHERE id=?", s.UserId)));
            s.Fy = FiscalYearService.Default();
            License.CheckCompany(App.Db);
            Audit.Act("LOGIN", "Signed in", "User", s.UserId, s.Username);
            return s;
        }

        /// <summary>What follows a closed MainForm, by its flags.</summary>
        public static Step AfterMain(bool restartUi, bool switchCompany, bool loggedOut)
        {
            if (restartUi) return Step.Main;
            App.Session = null;
            if (loggedOut && !switchCompany) return Step.Login;
            App.Close();
            return switchCompany ? Step.Picker : Step.Exit;
        }

        /// <summary>True when a user is signed in (and has set their own password if asked to);
        /// false after Cancel, with the company closed.</summary>
        static bool ShowLogin()
        {
            while (true)
            {
                using (FormDialog dlg = new FormDialog("BRANOLIO - Login", 440))
                {
                    dlg.StartPosition = FormStartPosition.CenterScreen;
                    dlg.ShowInTaskbar = true;
                    dlg.Note(App.CompanyName);
                    TextBox u = dlg.Row("Username", Ui.Txt(200));
                    TextBox p = dlg.Row("Password", Ui.Reveal(Ui.Txt(200)));
                    dlg.SetOkText("Login");
                    dlg.ActiveControl = u;
                    dlg.OnSave = delegate
                    {
                        Session s = null;
                        if (!Ui.Try(delegate { s = SignIn(u.Text, p.Text); })) return false;
                        if (s != null) return true;
                        Ui.Warn("Wrong username or password.");
                        p.Clear(); p.Focus();
                        return false;
                    };
                    if (dlg.ShowDialog() != DialogResult.OK) { App.Close(); return false; }
                }
                if (!UserService.MustChange(App.Session.UserId)) return true;
                using (ChangePasswordForm cp = new ChangePasswordForm(true))
                    if (cp.ShowDialog() == DialogResult.OK) return true;
                Audit.Act("LOGOUT", "Signed out (own password not set)", string.Empty);
                App.Session = null;
            }
        }

        static Step RunMain()
        {
            Skin.LoadFor(App.Session.Username);
            // MainForm toggles this static flag when the sidebar was saved collapsed
            NavButton.Collapsed = false;
            MainForm mf;
            try { mf = new MainForm(); }
            catch (Exception ex)
            {
                Ui.Error(ex.Message);
                return AfterMain(false, true, true);
            }
            using (mf) Application.Run(mf);
            return AfterMain(mf.RestartUi, mf.SwitchCompany, mf.LoggedOut);
        }
    }
}
