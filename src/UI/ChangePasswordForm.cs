/*
 * Password change for the signed-in user. The normal form asks for the current password and calls
 * UserService.ChangePassword. The forced form, shown by the start after login when the user must
 * set their own password (a new company's admin/admin, or a reset by the Admin), asks only for the
 * new one, refuses the current password and calls UserService.SetPassword. Cancelling the forced
 * form logs out; the caller does that.
 */
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    public class ChangePasswordForm : FormDialog
    {
        public ChangePasswordForm(bool forced)
            : base(forced ? "Set your own password" : "Change Password", 520)
        {
            if (forced)
            {
                // shown at start, before any window exists
                StartPosition = FormStartPosition.CenterScreen;
                ShowInTaskbar = true;
                Note("Welcome, " + App.Session.FullName + ". Please choose your own password before you start.\n"
                    + "A new company starts with admin / admin, and a password set by the Admin (Owner) must be changed at the first login.");
            }
            TextBox cur = forced ? null : Row("Current password", Ui.Reveal(Ui.Txt(200)));
            TextBox pw = Row("New password", Ui.Reveal(Ui.Txt(200)));
            TextBox again = Row("Confirm new password", Ui.Reveal(Ui.Txt(200)));
            Note("At least 6 characters.");
            SetOkText(forced ? "Set Password" : "Change Password");
            OnSave = delegate
            {
                if (pw.Text != again.Text) { Ui.Warn("The new password and its confirmation do not match."); return false; }
                bool ok = Ui.Try(delegate
                {
                    long uid = App.Session.UserId;
                    if (!forced) UserService.ChangePassword(uid, cur.Text, pw.Text);
                    else
                    {
                        if (UserService.CheckPassword(uid, pw.Text)) throw new BizException("Please choose a password different from the current one.");
                        UserService.SetPassword(uid, pw.Text, false);
                    }
                });
                if (ok && !forced) Ui.Info("Your password has been changed.");
                return ok;
            };
        }
    }
}
