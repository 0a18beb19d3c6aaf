/*
 * Reminders, the calendar, the notices, and cancelling or changing saved bills, through the
 * services on a small temp company: a customer, a product with opening stock and sales bills of
 * today.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Xunit;
using Zenretra.Core;
using Zenretra.UI;

namespace Branolio.Tests
{
    /// <summary>
    /// Each fact begins with TestEnv.NewCompany, so no fact sees another fact's parties, bills or
    /// reminders.
    /// </summary>
    public class CalendarNoticeTests
    {
        static long Customer(string name)
        {
            // Id 0 saves a new party, and the call returns its id. The other arguments leave it
            // with no opening balance.
            return PartyService.Save(0, name, "", "", "", "", "Customer", 0, "Dr");
        }

        static long Product()
        {
            // The random six-hex-digit suffix keeps codes distinct when one test calls this twice.
            // The 20 is the opening stock the cancel test relies on: 20 before a sale, 16 after
            // selling 4.
            return ProductService.Save(0, "PEN" + Guid.NewGuid().ToString("N").Substring(0, 6), "Pen", "", "Pcs", 80, 100, 13, 20, 0);
        }

        static long Sell(long party, long product, double qty, string mode = "Credit", ChequeDetail cheque = null)
        {
            // The bill is dated today and numbered within the fiscal year that contains today.
            long fy = FiscalYearService.ForDate(DateTime.Today).Id;
            Invoice inv = new Invoice { Type = "S", FyId = fy, No = InvoiceService.NextSalesNo(fy), Date = DateTime.Today, PartyId = party, PaymentMode = mode, Cheque = cheque };
            // Each line costs 100 a unit plus 13% VAT. Qty 2 gives 200 + 26 = 226, qty 4 gives
            // 452, qty 8 gives 904 and qty 9 gives 1017.
            inv.Lines.Add(new InvoiceLine { ProductId = product, ProductText = "Pen", Unit = "Pcs", Qty = qty, Rate = 100, VatRate = 13 });
            return InvoiceService.Save(inv);
        }

        static double Balance(long party)
        {
            // A positive result is a debit, meaning the customer owes money. Zero after a cancel
            // means the bill's postings were fully reversed.
            return Accounting.BalancesAsOf(DateTime.Today)[Accounting.PartyLedger(App.Db, party)];
        }

        [Fact]
        public void Reminder_is_saved_marked_done_and_deleted()
        {
            TestEnv.NewCompany();
            // The calendar setting is turned on because the next fact shows that reminder notices
            // appear only while it is "1".
            App.SetSetting("use_calendar", "1");
            DateTime today = DateTime.Today;
            // The note has spaces at both ends so the test can check that it is saved trimmed.
            long id = ReminderService.Save(0, today, "To Pay", null, 1500, "  Shop rent ");
            DataRow r = ReminderService.Get(id);
            Assert.Equal("Shop rent", (string)r["note"]);
            Assert.Equal(today, App.ParseDate(r["rem_date"]));

            CalItem item = Assert.Single(NotificationService.Calendar(today, today));
            // All five fields are compared as one array, so a failure shows every field at once.
            Assert.Equal(new object[] { "To Pay", id, false, "Shop rent", 1500.0 }, new object[] { item.Kind, item.RefId, item.Done, item.Text, item.Amount });
            // A reminder due today gets level 1. The next fact shows level 2 for one a day overdue
            // and level 0 for one three days ahead.
            Assert.Equal(1, Assert.Single(NotificationService.All(today), n => n.Kind == "Reminder" && n.RefId == id).Level);

            ReminderService.SetDone(id, true);
            // A reminder marked done stays on the calendar and only leaves the notices.
            Assert.True(Assert.Single(NotificationService.Calendar(today, today)).Done);
            Assert.DoesNotContain(NotificationService.All(today), n => n.Kind == "Reminder");

            ReminderService.Delete(id);
            Assert.Null(ReminderService.Get(id));
            Assert.Empty(NotificationService.Calendar(today, today));
            // The kind "Meeting" is refused, and so is a negative amount on the next line.
            Assert.Throws<BizException>(() => ReminderService.Save(0, today, "Meeting", null, 0, ""));
            Assert.Throws<BizException>(() => ReminderService.Save(0, today, "Note", null, -1, ""));
        }

        [Fact]
        public void Open_reminders_are_noticed_three_days_ahead_and_only_with_the_calendar_on()
        {
            TestEnv.NewCompany();
            DateTime today = DateTime.Today;
            long late = ReminderService.Save(0, today.AddDays(-1), "To Receive", null, 0, "late");
            long soon = ReminderService.Save(0, today.AddDays(3), "Note", null, 0, "soon");
            // This reminder is four days ahead, one day past the notice window, so it must not
            // appear.
            ReminderService.Save(0, today.AddDays(4), "Note", null, 0, "later");
            App.SetSetting("use_calendar", "0");
            // With the setting off, even the overdue reminder raises no notice.
            Assert.DoesNotContain(NotificationService.All(today), n => n.Kind == "Reminder");

            App.SetSetting("use_calendar", "1");
            List<Notice> all = NotificationService.All(today).Where(n => n.Kind == "Reminder").ToList();
            // The overdue reminder comes before the upcoming one, and the four-day one is absent.
            Assert.Equal(new[] { late, soon }, all.Select(n => n.RefId).ToArray());
            Assert.Equal(new[] { 2, 0 }, all.Select(n => n.Level).ToArray());
        }

        [Fact]
        public void Calendar_shows_a_cheque_on_its_date_and_at_the_end_of_its_validity()
        {
            TestEnv.NewCompany();
            // The validity end comes from ChequeService, so the test follows whatever period that
            // service sets.
            DateTime today = DateTime.Today, until = ChequeService.ValidUntil(today);
            long party = Customer("Hari Stores");
            // A cheque sale of 2 pens comes to 226, the amount the calendar item must carry.
            Sell(party, Product(), 2, "Cheque", new ChequeDetail { No = "445566", Date = today, BankName = "NIC" });

            CalItem inItem = Assert.Single(NotificationService.Calendar(today, today));
            Assert.Equal("Cheque In", inItem.Kind);
            Assert.Equal(226.0, inItem.Amount);
            Assert.Contains("445566", inItem.Text);
            Assert.Equal("Cheque Expiry", Assert.Single(NotificationService.Calendar(until, until)).Kind);
            // The days between the cheque date and its expiry hold nothing, so a cheque shows on
            // exactly two dates.
            Assert.Empty(NotificationService.Calendar(today.AddDays(1), until.AddDays(-1)));
            Assert.Equal(1, Assert.Single(NotificationService.All(today), n => n.Kind == "Cheque").Level);
        }

        [Fact]
        public void A_customer_over_the_credit_limit_raises_a_debtor_notice()
        {
            TestEnv.NewCompany();
            long over = Customer("Over Limit Traders"), within = Customer("Within Limit Traders"), product = Product();
            // Both customers get a limit of 1000, which the two sales below straddle.
            PartyService.SetCredit(over, 30, 1000);
            PartyService.SetCredit(within, 30, 1000);
            // 9 × 100 = 900, plus 13% VAT, is 1017, which is over 1000. Eight pens come to 904,
            // which is within the limit.
            Sell(over, product, 9);     // Rs 1,017
            Sell(within, product, 8);   // Rs 904

            List<Notice> debtors = NotificationService.All(DateTime.Today).Where(n => n.Kind == "Debtor").ToList();
            // Only the customer over the limit raises a debtor notice.
            Notice n1 = Assert.Single(debtors);
            Assert.Equal(over, n1.RefId);
            Assert.Equal(1, n1.Level);
            Assert.Contains("credit limit", n1.Detail);
        }

        [Fact]
        public void Cancelling_a_saved_bill_reverses_stock_and_ledger()
        {
            TestEnv.NewCompany();
            long party = Customer("Sita Traders"), product = Product();
            long id = Sell(party, product, 4);
            Assert.Equal(16, StockService.StockNow(product));
            // 4 × 100 = 400, plus 52 VAT, is 452, owed by the customer.
            Assert.Equal(452, Balance(party));

            // A one-letter reason is refused, while "wrong customer" on the next line is accepted.
            Assert.Throws<BizException>(() => InvoiceService.Cancel(id, "x"));
            InvoiceService.Cancel(id, "wrong customer");
            Assert.Equal(20, StockService.StockNow(product));
            // The stock is back to 20 and the balance back to 0, so both the stock movement and
            // the ledger postings were undone.
            Assert.Equal(0, Balance(party));
            Invoice inv = InvoiceService.Load(id);
            Assert.True(inv.Cancelled);
            Assert.StartsWith("CANCELLED on ", InvoiceEdit.CancelledText(inv));
            Assert.EndsWith("Reason: wrong customer", InvoiceEdit.CancelledText(inv));
            // A bill that is already cancelled can't be cancelled a second time.
            Assert.Throws<BizException>(() => InvoiceService.Cancel(id, "again please"));
        }

        [Fact]
        public void Changing_a_printed_bill_needs_a_reason()
        {
            TestEnv.NewCompany();
            long id = Sell(Customer("Gita Traders"), Product(), 1);
            Invoice inv = InvoiceService.Load(id);
            Assert.True(InvoiceEdit.AskEditReason(inv));   // not printed: no question
            // From here on the bill counts as printed.
            InvoiceService.MarkPrinted(id, "Print");

            inv.Remarks = "changed";
            // Without an EditReason, saving a changed printed bill fails with "already printed".
            BizException x = Assert.Throws<BizException>(() => InvoiceService.Save(inv));
            Assert.Contains("already printed", x.Message);
            inv.EditReason = "customer asked for remarks";
            // Once a reason is set, the same save goes through and the new remarks are stored.
            InvoiceService.Save(inv);
            Assert.Equal("changed", InvoiceService.Load(id).Remarks);
        }
    }
}
