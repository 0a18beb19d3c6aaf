/*
 * The start's sign-in steps without a screen: a new company's admin/admin must set a new
 * password, five wrong passwords make the login wait, a user added by the Admin must change the
 * given password, and MainForm's closing flags keep or clear the session.
 */
using Xunit;
using Zenretra.Core;
using Zenretra.UI;

namespace Branolio.Tests
{
    /// <summary>
    /// Each test makes its own company through TestEnv.NewCompany, which also signs in as
    /// admin/admin.
    /// </summary>
    public class StartTests
    {
        [Fact]
        public void New_company_logs_in_as_admin_and_must_change_the_password()
        {
            TestEnv.NewCompany();
            // NewCompany has already signed in. Clearing the session shows that SignIn is what
            // sets App.Session.
            App.Session = null;
            Session s = Program.SignIn("admin", "admin");
            Assert.NotNull(s);
            Assert.Same(s, App.Session);
            Assert.True(s.IsAdmin);
            Assert.NotNull(s.Perms);
            Assert.True(UserService.MustChange(s.UserId));
            // There are two LOGIN rows: one from the sign-in inside NewCompany and one from this
            // call.
            Assert.Equal(2, App.Db.ScalarLong("SELECT COUNT(*) FROM audit_log WHERE action='LOGIN' AND entity='User' AND entity_id=?", s.UserId));
        }

        [Fact]
        public void Five_wrong_passwords_throttle_the_login()
        {
            TestEnv.NewCompany();
            App.Session = null;
            // Wrong passwords return null rather than throw. After five of them, even the right
            // password throws.
            for (int i = 0; i < 5; i++) Assert.Null(Program.SignIn("admin", "wrong"));
            BizException ex = Assert.Throws<BizException>(() => Program.SignIn("admin", "admin"));
            Assert.Contains("wait", ex.Message);
            // The refused sign-in leaves no session behind.
            Assert.Null(App.Session);
        }

        [Fact]
        public void A_second_user_with_must_change_is_asked_to_change()
        {
            TestEnv.NewCompany();
            Session admin = App.Session;
            // With false as the last argument, the admin no longer has to change the password, as
            // the assertion below confirms.
            UserService.SetPassword(admin.UserId, "owner-pw", false);
            UserService.Add("ram", "Ram Thapa", "Accountant", "given1");
            Session s = Program.SignIn("ram", "given1");
            Assert.False(s.IsAdmin);
            Assert.True(UserService.MustChange(s.UserId));
            Assert.False(UserService.MustChange(admin.UserId));
        }

        [Fact]
        public void RestartUi_keeps_the_session_while_SwitchCompany_clears_it()
        {
            TestEnv.NewCompany();
            Session s = App.Session;
            // With the first flag set, the program returns to the main screen and keeps the same
            // Session object.
            Assert.Equal(Program.Step.Main, Program.AfterMain(true, false, false));
            Assert.Same(s, App.Session);
            // This case goes back to the login screen: the session is cleared but the company's
            // database stays open.
            Assert.Equal(Program.Step.Login, Program.AfterMain(false, false, true));
            Assert.Null(App.Session);
            Assert.NotNull(App.Db);
            // Signing in again gives the next case a session to clear.
            TestEnv.SignIn("admin", "admin");
            // With the second and third flags set, the program goes back to the company picker:
            // the session is cleared and the database is closed.
            Assert.Equal(Program.Step.Picker, Program.AfterMain(false, true, true));
            Assert.Null(App.Session);
            Assert.Null(App.Db);
        }
    }
}
