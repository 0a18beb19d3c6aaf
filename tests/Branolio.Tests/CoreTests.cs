/*
 * The core services on a fresh company: bills move stock and ledger balances, nested transactions
 * roll back as one, a backup validates and restores, permissions refuse an Accountant, the
 * opening balances post only when they tally and then lock the ledger's opening, and the opening
 * voucher that Year-end Close writes can't be edited.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Xunit;
using Zenretra.Core;
using Zenretra.UI;

namespace Branolio.Tests
{
    /// <summary>
    /// Each fact builds a fresh company with TestEnv.NewCompany. Some also sign in as another user
    /// or change settings inside it.
    /// </summary>
    public class CoreTests
    {
        /// <summary>
        /// Id 0 creates a new party with no opening balance and returns its id.
        /// </summary>
        static long Party(string name, string type) { return PartyService.Save(0, name, "", "", "", "", type, 0, "Dr"); }

        static long Bill(string type, long party, long product, double qty, double rate)
        {
            FiscalYear fy = App.Session.Fy;
            // The session's fiscal year is used. Sales take the next sales number, and purchases
            // get a random four-hex-digit "SUP-" number so repeated purchases don't clash.
            Invoice inv = new Invoice { Type = type, FyId = fy.Id, No = type == "S" ? InvoiceService.NextSalesNo(fy.Id) : "SUP-" + Guid.NewGuid().ToString("N").Substring(0, 4), PartyId = party };
            // Every line carries 13% VAT, which produces the totals checked below.
            inv.Lines.Add(new InvoiceLine { ProductId = product, ProductText = "Rice", Unit = "kg", Qty = qty, Rate = rate, VatRate = 13 });
            return InvoiceService.Save(inv);
        }

        [Fact]
        public void Bills_move_stock_and_ledger_balances()
        {
            TestEnv.NewCompany();
            long supplier = Party("Everest Traders", "Supplier"), customer = Party("Ram Stores", "Customer");
            // The product starts with no opening stock, so its stock comes only from the bills.
            long rice = ProductService.Save(0, "R1", "Rice", "", "kg", 80, 100, 13, 0, 0);

            long p = Bill("P", supplier, rice, 10, 80);
            Assert.Equal(10, StockService.StockNow(rice));
            long s = Bill("S", customer, rice, 4, 100);
            // 10 bought minus 4 sold leaves 6.
            Assert.Equal(6, StockService.StockNow(rice));   // the cache rebuilt after the write

            Invoice sale = InvoiceService.Load(s), purchase = InvoiceService.Load(p);
            Assert.Equal(4, sale.Lines[0].Qty);
            // The sale is 4 × 100 = 400 plus 52 VAT, or 452. The purchase is 10 × 80 = 800 plus
            // 104 VAT, or 904.
            Assert.Equal(452, sale.Total);
            Assert.Equal(904, purchase.Total);
            Dictionary<long, double> bal = Accounting.BalancesAsOf(DateTime.Today);
            Assert.Equal(452, bal[Accounting.PartyLedger(App.Db, customer)]);
            // Credits are negative: the supplier is owed 904 and sales are credited 400.
            Assert.Equal(-904, bal[Accounting.PartyLedger(App.Db, supplier)]);
            Assert.Equal(-400, bal[Accounting.LedgerByKey(App.Db, "SALES")]);
            // VAT nets the sides: 104 debited on the purchase minus 52 credited on the sale leaves
            // 52.
            Assert.Equal(52, bal[Accounting.LedgerByKey(App.Db, "VAT")]);
        }

        [Fact]
        public void Nested_transaction_that_throws_rolls_back_all()
        {
            TestEnv.NewCompany();
            // The party count is taken first, so the rollback can be checked against it.
            long parties = App.Db.ScalarLong("SELECT COUNT(*) FROM parties");
            // The outer transaction wraps a party save, which nests its own transaction, and an
            // inner level that throws. The BizException must reach the caller unchanged and undo
            // every level.
            BizException e = Assert.Throws<BizException>(() => App.Db.InTransaction(delegate
            {
                Party("Rolled Back", "Customer");   // nests its own transaction (audit)
                App.Db.InTransaction(delegate
                {
                    App.Db.Exec("INSERT INTO settings(key,value) VALUES('t_inner','1')");
                    throw new BizException("inner");
                });
            }));
            Assert.Equal("inner", e.Message);
            // Neither the party nor the inner setting survives.
            Assert.Equal(parties, App.Db.ScalarLong("SELECT COUNT(*) FROM parties"));
            Assert.Null(App.Db.Scalar("SELECT value FROM settings WHERE key='t_inner'"));

            // an inner failure the outer level catches undoes only the inner level
            App.Db.InTransaction(delegate
            {
                // A DateTime with a time of day is bound as a parameter. The read-back below shows
                // it stored as the date alone.
                App.Db.Exec("INSERT INTO settings(key,value) VALUES('t_outer',?)", new DateTime(2025, 7, 17, 10, 30, 0));
                // The inner level writes a row and then fails on a missing table. The outer
                // delegate swallows the DbException, so the outer level still commits.
                try { App.Db.InTransaction(delegate { App.Db.Exec("INSERT INTO settings(key,value) VALUES('t_inner','1')"); App.Db.Exec("INSERT INTO no_such_table VALUES(1)"); }); }
                catch (DbException) { }
            });
            Assert.Equal("2025-07-17", App.Db.Scalar("SELECT value FROM settings WHERE key='t_outer'"));
            // The outer row stays, while the inner row is gone.
            Assert.Null(App.Db.Scalar("SELECT value FROM settings WHERE key='t_inner'"));
        }

        [Fact]
        public void Query_types_follow_the_data()
        {
            TestEnv.NewCompany();
            // Column types come from the values returned. NULL gives no type of its own.
            DataTable t = App.Db.Query("SELECT 1 AS i, 2.5 AS r, 'x' AS s, NULL AS n UNION ALL SELECT 2, 3, 'y', NULL");
            Assert.Equal(typeof(long), t.Columns["i"].DataType);
            Assert.Equal(typeof(double), t.Columns["r"].DataType);   // 3 joins 2.5 as a double
            // The integer 3 in the second row is read back as the double 3.0.
            Assert.Equal(3.0, t.Rows[1]["r"]);
            Assert.Equal(typeof(string), t.Columns["s"].DataType);
            Assert.Equal(DBNull.Value, t.Rows[0]["n"]);
            Assert.Null(App.Db.Scalar("SELECT NULL"));
            // COALESCE turns the NULL sum of an empty table into 0.
            Assert.Equal(0, App.Db.ScalarDouble("SELECT COALESCE(SUM(grand_total),0) FROM invoices"));
            // Foreign key enforcement is on for this connection.
            Assert.Equal(1, App.Db.ScalarLong("PRAGMA foreign_keys"));
        }

        [Fact]
        public void Backup_validates_and_restores()
        {
            TestEnv.NewCompany();
            ProductService.Save(0, "B1", "Before backup", "", "pcs", 10, 12, 13, 0, 0);
            // Create returns the backup's path. A null from Validate means no problem was found.
            string bak = BackupService.Create(DataPaths.BackupDir, "test");
            Assert.Null(BackupService.Validate(bak));
            ProductService.Save(0, "B2", "After backup", "", "pcs", 10, 12, 13, 0, 0);
            // The revision is taken before the restore, so the test can check that it rises across
            // it.
            long rev = App.Db.Revision;

            // Restore returns the path of a second backup, and that file must also validate.
            string safety = BackupService.Restore(bak);
            Assert.True(App.Db.Revision > rev);
            Assert.Equal(1, App.Db.ScalarLong("SELECT COUNT(*) FROM products WHERE code='B1'"));
            // B2 was saved after the backup, so the restore removes it.
            Assert.Equal(0, App.Db.ScalarLong("SELECT COUNT(*) FROM products WHERE code='B2'"));
            Assert.Null(BackupService.Validate(safety));

            string junk = Path.Combine(TestEnv.Root, "junk.db");
            // The file starts like an SQLite header but is plain text, so Validate must return a
            // message.
            File.WriteAllText(junk, "SQLite format 3\0 but not a database at all, just text");
            Assert.NotNull(BackupService.Validate(junk));

            // A stored auto-backup password that can't be unprotected stops the run instead of
            // writing plain .zip copies.
            AutoBackup.Folder = Path.Combine(TestEnv.Root, "auto");
            Directory.CreateDirectory(AutoBackup.Folder);
            AppConfig.Set("autobk_pass", Convert.ToBase64String(new byte[] { 1, 2, 3, 4 }));
            try
            {
                // The run copies nothing and leaves a message that mentions the password.
                AutoBackup.Result r = AutoBackup.Run(true, null);
                Assert.Equal(0, r.Done);
                Assert.Contains("password", AutoBackup.LastError);
            }
            finally { AutoBackup.Folder = ""; AppConfig.Set("autobk_pass", ""); }
        }

        [Fact]
        public void Accountant_without_sales_permission_is_refused()
        {
            TestEnv.NewCompany();
            long customer = Party("Hari Kirana", "Customer"), supplier = Party("Om Suppliers", "Supplier");
            long rice = ProductService.Save(0, "R1", "Rice", "", "kg", 80, 100, 13, 0, 0);
            UserService.Add("clerk", "Clerk", "Accountant", "secret1");
            long clerk = App.Db.ScalarLong("SELECT id FROM users WHERE username='clerk'");
            Dictionary<string, string> perms = Perm.Defaults();
            // The defaults are taken first, and only sales is turned off, so every other
            // permission keeps its default.
            perms["sales"] = "0";
            Perm.Save(clerk, perms);

            // The calls from here on run as the Accountant.
            TestEnv.SignIn("clerk", "secret1");
            BizException e = Assert.Throws<BizException>(() => Bill("S", customer, rice, 1, 100));
            Assert.Contains("not allowed", e.Message);
            Assert.True(Bill("P", supplier, rice, 1, 80) > 0);   // purchase stays allowed
            Assert.Throws<BizException>(() => Perm.Save(clerk, Perm.Defaults()));   // only the Admin edits permissions
        }

        [Fact]
        public void Opening_balances_post_only_when_they_tally_and_then_lock()
        {
            TestEnv.NewCompany();
            long cash = Accounting.LedgerByKey(App.Db, "CASH"), capital = Accounting.LedgerByKey(App.Db, "CAPITAL_AC");
            long rice = ProductService.Save(0, "R1", "Rice", "", "kg", 80, 100, 13, 0, 0);
            // The pair is quantity and rate: 5 kg at 80 adds 400 to the opening total.
            var stock = new Dictionary<long, double[]> { { rice, new[] { 5.0, 80 } } };

            // A negative amount is a credit, so capital stands at 1500 Cr.
            OpeningService.SaveDraft(new Dictionary<long, double> { { cash, 1000 }, { capital, -1500 } }, stock);
            Assert.Throws<BizException>(() => OpeningService.Finalize());   // 1000 + 400 <> 1500
            Assert.False(OpeningService.IsFinal);
            Assert.True(OpeningService.HasDraft);
            // A failed Finalize keeps the draft but writes nothing to the ledgers.
            Assert.Equal(0, App.Db.ScalarDouble("SELECT opening_balance FROM ledgers WHERE id=?", cash));

            // 1100 + 400 = 1500, so the opening now tallies.
            OpeningService.SaveDraft(new Dictionary<long, double> { { cash, 1100 }, { capital, -1500 } }, stock);
            OpeningService.Finalize();
            Assert.True(OpeningService.IsFinal);
            Assert.False(OpeningService.HasDraft);
            // The credit is stored as a positive amount with the type 'Cr'.
            Assert.Equal(1500, App.Db.ScalarDouble("SELECT opening_balance FROM ledgers WHERE id=? AND opening_type='Cr'", capital));
            Assert.Equal(5, App.Db.ScalarDouble("SELECT opening_stock FROM products WHERE id=?", rice));

            DataRow c = App.Db.Query("SELECT name, group_id FROM ledgers WHERE id=?", cash).Rows[0];
            // Once finalized, a ledger's opening can't be edited until Unlock is called.
            Assert.Throws<BizException>(() => Accounting.SaveLedger(cash, (string)c["name"], (long)c["group_id"], 2000, "Dr"));
            OpeningService.Unlock();
            Accounting.SaveLedger(cash, (string)c["name"], (long)c["group_id"], 2000, "Dr");
            Assert.Equal(2000, App.Db.ScalarDouble("SELECT opening_balance FROM ledgers WHERE id=?", cash));

            // The page's search takes % and * as plain characters.
            OpeningPage page = new OpeningPage();
            // The page loads its ledger table first, so the search text set next has rows to
            // filter.
            page.RefreshData();
            ((TextBox)typeof(OpeningPage).GetField("_search", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(page)).Text = "Cash 5% *";
            // An empty view shows that no ledger matched the literal text, which means % and *
            // were not treated as wildcards.
            Assert.Empty(((DataTable)typeof(OpeningPage).GetField("_ledgerTable", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(page)).DefaultView);
        }

        [Fact]
        public void Year_end_close_writes_the_opening_voucher_that_no_edit_may_change()
        {
            TestEnv.NewCompany();
            long capital = Accounting.LedgerByKey(App.Db, "CAPITAL_AC");
            // The ledger is placed in the group whose system key is FIXED.
            long furniture = Accounting.SaveLedger(0, "Furniture", App.Db.ScalarLong("SELECT id FROM account_groups WHERE system_key='FIXED'"), 0, "Dr");
            // 1000 Dr against 1000 Cr with no stock tallies, so Finalize succeeds.
            OpeningService.SaveDraft(new Dictionary<long, double> { { furniture, 1000 }, { capital, -1000 } }, new Dictionary<long, double[]>());
            OpeningService.Finalize();
            // Closing the year writes the opening voucher, which is then found by is_opening=1.
            Accounting.CloseYear(App.Session.Fy.Id);
            Voucher ob = VoucherService.Load(App.Db.ScalarLong("SELECT id FROM vouchers WHERE is_opening=1"));
            Assert.Equal(1000, ob.Lines.Find(l => l.LedgerId == furniture).Dr);

            // The in-memory flag is cleared, yet Save still refuses. The refusal therefore does
            // not depend on the voucher object passed in.
            ob.IsOpening = false;
            ob.Narration = "edited";
            Assert.Throws<BizException>(() => VoucherService.Save(ob));
            // The stored narration is unchanged and was not replaced by "edited".
            Assert.StartsWith("Opening balances", (string)App.Db.Scalar("SELECT narration FROM vouchers WHERE id=?", ob.Id));
        }
    }
}
