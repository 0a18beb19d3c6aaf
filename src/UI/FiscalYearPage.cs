/*
 * Admin screen for the fiscal-year chain. A grid lists each year with its AD dates, BS dates
 * converted after the query, open or closed status, and counts of bills, returns and standalone
 * vouchers. Each toolbar action resolves the selected row, checks for an admin, and calls
 * FiscalYearService or Accounting. On success it calls AfterChange, so the grid and the main
 * window's fiscal-year combo reload together. Most actions run inside Ui.Try and refresh only when
 * it reports success.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    public class FiscalYearPage : Page
    {
        private DataGridView _grid;
        public FiscalYearPage()
            : base("Fiscal Years", "Nepalese fiscal year: 1 Shrawan to the last day of Ashadh. Dates are converted exactly from the BS calendar.")
        {
            _grid = Ui.Grid();
            // Header double-clicks report RowIndex -1 and are ignored, so Edit only runs for a
            // real row.
            _grid.CellDoubleClick += delegate(object s, DataGridViewCellEventArgs e) { if (e.RowIndex >= 0) Edit(); };
            FlowLayoutPanel bar = Ui.Flow(DockStyle.Top);
            bar.Controls.Add(Ui.Btn("+ New Fiscal Year", Ui.BtnKind.Primary, delegate { New(); }));
            bar.Controls.Add(Ui.Btn("Edit", Ui.BtnKind.Secondary, delegate { Edit(); }));
            bar.Controls.Add(Ui.Btn("Year-end Close && Carry Forward", Ui.BtnKind.Success, delegate { YearEndClose(); }));
            bar.Controls.Add(Ui.Btn("Reopen Year", Ui.BtnKind.Secondary, delegate { ReopenYear(); }));
            bar.Controls.Add(Ui.Btn("Check / Repair Openings", Ui.BtnKind.Secondary, delegate { CheckOpenings(); }));
            bar.Controls.Add(Ui.Btn("Delete", Ui.BtnKind.Danger, delegate { Delete(); }));
            Body.Controls.Add(Ui.CardPanel(_grid));
            Body.Controls.Add(bar);
        }
        public override void RefreshData()
        {
            // The BS columns are selected as empty strings so the table has text columns the loop
            // below can fill. Vouchers counts only vouchers without an invoice_id, keeping
            // bill-generated vouchers out of that column. Newest years come first.
            DataTable t = App.Db.Query(@"SELECT f.id, f.name AS [Fiscal Year], '' AS [Opening (BS)], '' AS [Closing (BS)], f.start_date AS [Opening (AD)], f.end_date AS [Closing (AD)],
                CASE f.is_closed WHEN 1 THEN 'Closed' ELSE 'Open' END AS Status,
                (SELECT COUNT(*) FROM invoices i WHERE i.fy_id=f.id AND i.inv_type='S') AS [Sales Bills],
                (SELECT COUNT(*) FROM invoices i WHERE i.fy_id=f.id AND i.inv_type='P') AS [Purchase Bills],
                (SELECT COUNT(*) FROM invoices i WHERE i.fy_id=f.id AND i.inv_type IN ('SR','PR')) AS [Returns],
                (SELECT COUNT(*) FROM vouchers v WHERE v.fy_id=f.id AND v.invoice_id IS NULL) AS Vouchers
                FROM fiscal_years f ORDER BY f.start_date DESC");
            foreach (DataRow r in t.Rows)
            {
                // Only AD dates come from the database, so the BS text is produced here, row by
                // row, before binding.
                r["Opening (BS)"] = NepaliDate.ToBS(r["Opening (AD)"]);
                r["Closing (BS)"] = NepaliDate.ToBS(r["Closing (AD)"]);
            }
            _grid.DataSource = t;
        }

        /// <summary>
        /// The fiscal-year combo in the main window must be reloaded after any add, rename, close,
        /// reopen or delete, or it would keep listing stale years.
        /// </summary>
        private void AfterChange()
        {
            RefreshData();
            MainForm m = MainForm.Instance;
            if (m != null) m.LoadFyCombo();
        }

        private void New() { if (!Ui.RequireAdmin()) return; ShowDialog(null); }
        /// <summary>
        /// With no row selected the id is 0 and the method returns before the admin check, so no
        /// admin prompt appears.
        /// </summary>
        private void Edit()
        {
            long id = Ui.SelectedId(_grid);
            if (id == 0 || !Ui.RequireAdmin()) return;
            ShowDialog(FiscalYearService.Get(id));
        }

        private void ShowDialog(FiscalYear existing)
        {
            using (FormDialog d = new FormDialog(existing == null ? "New Fiscal Year" : "Edit Fiscal Year " + existing.Name, 560))
            {
                // The upper bound is one below NepaliDate.MaxYear because a year starting 1
                // Shrawan of year Y closes in Ashadh of Y+1, and that later date must still
                // convert.
                NumericUpDown bsYear = d.Row("BS start year",
                    new NumericUpDown { Minimum = NepaliDate.FirstYear, Maximum = NepaliDate.MaxYear - 1, Width = Ui.S(120), Font = Ui.Body,
                        Value = FiscalYearService.CurrentBsYearGuess() });
                TextBox name = d.Row("Name", Ui.Txt(200));
                NepDateBox start = d.Row("Opening (1 Shrawan)", new NepDateBox(true));
                NepDateBox end = d.Row("Closing (end of Ashadh)", new NepDateBox(true));
                d.Note("Choose the BS year: opening and closing dates are filled from the Nepali calendar (both BS and AD shown).");
                // Rebuilds name, opening and closing from the chosen BS year via SuggestNepali,
                // overwriting any hand edits to those fields.
                EventHandler suggest = delegate
                {
                    FiscalYear s = FiscalYearService.SuggestNepali((int)bsYear.Value);
                    name.Text = s.Name; start.Value = s.Start; end.Value = s.End;
                };
                // A new year is filled once immediately and then on every spinner change. An
                // existing year keeps its stored values and locks the spinner, so only the fields
                // can be edited.
                if (existing == null) { bsYear.ValueChanged += suggest; suggest(null, null); }
                else { bsYear.Enabled = false; name.Text = existing.Name; start.Value = existing.Start; end.Value = existing.End; }
                // The save delegate reports Ui.Try's result back to the dialog.
                d.OnSave = delegate
                {
                    return Ui.Try(delegate
                    {
                        // Reusing the loaded object makes Save update that row; a fresh FiscalYear
                        // is inserted.
                        FiscalYear f = existing ?? new FiscalYear();
                        f.Name = name.Text;
                        f.Start = start.Value;
                        f.End = end.Value;
                        FiscalYearService.Save(f);
                    });
                };
                // Only an OK result triggers a reload; a cancelled dialog leaves grid and combo
                // untouched.
                if (d.ShowDialog(this) == DialogResult.OK) AfterChange();
            }
        }

        private void YearEndClose()
        {
            long id = Ui.SelectedId(_grid);
            if (id == 0 || !Ui.RequireAdmin()) return;
            FiscalYear fy = FiscalYearService.Get(id);
            // The year containing the day after this year's end is the carry-forward target. When
            // none exists, the confirmation text says it will be created.
            FiscalYear next = FiscalYearService.ForDate(fy.End.AddDays(1));
            if (!Ui.Confirm("YEAR-END CLOSE - FY " + fy.Name + "\n\n" +
                "1. A backup of all data is made first.\n" +
                "2. FY " + fy.Name + " is locked (reports stay available).\n" +
                "3. " + (next == null ? "The next fiscal year is created and an" : "An") + " opening voucher is " + (next == null ? "made" : "made / refreshed in FY " + next.Name) +
                ": every asset, liability, capital and party balance, closing stock as opening stock, and profit to Retained Earnings.\n\n" +
                "If you reopen " + fy.Name + " later and change anything, run Year-end Close again to refresh the openings.\n\n" +
                "Continue?")) return;
            Ui.Try(delegate
            {
                // The finally block restores the cursor even if CloseYear throws. AfterChange is
                // then skipped because the exception leaves the delegate first.
                Cursor = Cursors.WaitCursor;
                try { Ui.Info(Accounting.CloseYear(id)); } finally { Cursor = Cursors.Default; }
                AfterChange();
            });
        }

        /// <summary>
        /// Reopens the selected year; an open year gets a hint pointing to Year-end Close instead.
        /// </summary>
        private void ReopenYear()
        {
            long id = Ui.SelectedId(_grid);
            if (id == 0 || !Ui.RequireAdmin()) return;
            FiscalYear fy = FiscalYearService.Get(id);
            if (!fy.Closed) { Ui.Info("Fiscal year " + fy.Name + " is open.\nUse 'Year-end Close & Carry Forward' to close it."); return; }
            if (!Ui.Confirm("Reopen fiscal year " + fy.Name + "?\n\nYou can then correct its bills and vouchers. " +
                "Every change automatically updates the opening balances of the next year.\n" +
                "Run 'Year-end Close' again when the corrections are finished.")) return;
            if (Ui.Try(delegate { Accounting.ReopenYear(id); })) AfterChange();
        }

        private void CheckOpenings()
        {
            Ui.Try(delegate
            {
                // The staleness check runs before the admin check, so any user can see that all is
                // in order. Only the repair step needs an admin.
                List<string> problems = Accounting.StaleOpenings();
                if (problems.Count == 0) { Ui.Info("All opening balances match the previous year's closing balances. The year chain is in order."); return; }
                if (!Ui.RequireAdmin()) return;
                if (!Ui.Confirm("These fiscal years need attention:\n\n  " + string.Join("\n  ", problems.ToArray()) +
                    "\n\nRepair now?\n(A backup is made first. Opening vouchers are rebuilt in date order from each previous " +
                    "year's closing balances, and years before a closed year are closed too. Bills and vouchers are not changed.)")) return;
                Ui.Info(Accounting.RepairOpenings());
                AfterChange();
            });
        }

        private void Delete()
        {
            long id = Ui.SelectedId(_grid);
            if (id == 0 || !Ui.RequireAdmin()) return;
            FiscalYear fy = FiscalYearService.Get(id);
            if (!Ui.Confirm("Delete fiscal year " + fy.Name + "? (Only possible when it has no transactions.)")) return;
            if (Ui.Try(delegate
            {
                // The voucher check runs inside Ui.Try; throwing BizException stops the delete,
                // and the session and grid updates below are then skipped.
                if (App.Db.ScalarLong("SELECT COUNT(*) FROM vouchers WHERE fy_id=?", id) > 0)
                    throw new BizException("This fiscal year has vouchers and is kept as a historical record.");
                FiscalYearService.Delete(id);
            }))
            {
                // If the session was working in the deleted year, its fiscal year is cleared so it
                // no longer points at a missing row.
                if (App.Session.Fy != null && App.Session.Fy.Id == id) App.Session.Fy = null;
                AfterChange();
            }
        }
    }
}
