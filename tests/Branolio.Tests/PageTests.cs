/*
 * Screens driven as a user drives them: editing a ledger keeps its own group while the tree has
 * another group selected, and the company picker selects a company just created even while its
 * search box holds other text.
 */
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Xunit;
using Zenretra.Core;
using Zenretra.UI;

namespace Branolio.Tests
{
    public class PageTests
    {
        static T Field<T>(object o, string name)
        {
            return (T)o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
        }

        [Fact]
        public void Editing_a_ledger_keeps_its_group_while_the_tree_selects_the_parent()
        {
            TestEnv.NewCompany();
            long group = App.Db.ScalarLong("SELECT id FROM account_groups WHERE system_key='CASHG'");
            long cash = Accounting.SaveLedger(0, "Petty Cash", group, 0, "Dr");
            AccountsPage page = new AccountsPage();
            page.RefreshData();
            typeof(AccountsPage).GetField("_groupFilter", BindingFlags.NonPublic | BindingFlags.Instance)
                .SetValue(page, App.Db.ScalarLong("SELECT id FROM account_groups WHERE system_key='CURASSET'"));
            // The ledger dialog is saved as it opens.
            Timer t = new Timer { Interval = 200 };
            t.Tick += delegate
            {
                foreach (Form f in Application.OpenForms)
                    if (f is FormDialog) { t.Stop(); ((Button)f.AcceptButton).PerformClick(); return; }
            };
            t.Start();
            typeof(AccountsPage).GetMethod("EditLedger", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(page, new object[] { cash });
            t.Dispose();
            Assert.Equal(group, App.Db.ScalarLong("SELECT group_id FROM ledgers WHERE id=?", cash));
        }

        [Fact]
        public void A_new_company_is_selected_while_the_search_holds_other_text()
        {
            string folder = TestEnv.NewCompany();
            using (CompanyForm f = new CompanyForm())
            {
                Field<TextBox>(f, "_search").Text = "no such company";
                typeof(CompanyForm).GetMethod("Reload", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(f, new object[] { folder });
                Assert.Equal(Path.GetFullPath(folder), Field<CompanyTile>(f, "_sel").Info.Folder);
            }
        }
    }
}
