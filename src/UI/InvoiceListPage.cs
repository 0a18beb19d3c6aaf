/*
 * Lists one kind of invoice, chosen by a type code ("S", "P", "SR" or "PR"), for the session's
 * fiscal year. The constructor builds the toolbar, grid and total line, and the search box re-runs
 * RefreshData on every keystroke. Every toolbar action works on the row id from Ui.SelectedId.
 * Opening a form refreshes the list once the dialog closes, and cancelling refreshes it only when
 * InvoiceEdit.Cancel reports success.
 */
using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using Zenretra.Core;
using App = Zenretra.Core.App;

namespace Zenretra.UI
{
    public class InvoiceListPage : Page
    {
        /// <summary>
        /// The type code picks the page title, info text, button captions, SQL query and count
        /// wording.
        /// </summary>
        private readonly string _type;
        private DataGridView _grid;
        private TextBox _search;
        private Label _total;

        public InvoiceListPage(string type)
            : base(PageTitle(type), PageInfo(type))
        {
            _type = type;
            _grid = Ui.Grid();
            // Row index -1 is the header, so double-clicking a column header opens nothing.
            _grid.CellDoubleClick += delegate(object s, DataGridViewCellEventArgs e) { if (e.RowIndex >= 0) Open(Ui.SelectedId(_grid), false); };
            // Marking Enter handled stops the grid's default move to the next row, so the row the
            // user pressed Enter on is the one opened.
            _grid.KeyDown += delegate(object s, KeyEventArgs e) { if (e.KeyCode == Keys.Return) { e.Handled = true; Open(Ui.SelectedId(_grid), false); } };
            _grid.CellFormatting += delegate(object s, DataGridViewCellFormattingEventArgs e)
            {
                // The Party cell turns red and bold when Mode is "Others". Only the sales and
                // purchase query returns a Mode column, which is why the column is checked first.
                if (e.RowIndex >= 0 && _grid.Columns.Contains("Mode") && _grid.Columns[e.ColumnIndex].Name == "Party"
                    && Convert.ToString(_grid.Rows[e.RowIndex].Cells["Mode"].Value) == "Others")
                { e.CellStyle.ForeColor = Ui.Danger; e.CellStyle.Font = Ui.Bold; }
                // In a cancelled row every cell turns red, and the Status cell is also bold.
                if (e.RowIndex >= 0 && _grid.Columns.Contains("Status") && Convert.ToString(_grid.Rows[e.RowIndex].Cells["Status"].Value) == "CANCELLED")
                { e.CellStyle.ForeColor = Ui.Danger; if (_grid.Columns[e.ColumnIndex].Name == "Status") e.CellStyle.Font = Ui.Bold; }
            };

            FlowLayoutPanel bar = Ui.Flow(DockStyle.Top);
            // Id 0 asks Open for a blank new document; HandleKey sends F5 the same way.
            bar.Controls.Add(Ui.Btn(type == "S" ? "+ New Bill  (F5)" : type == "P" ? "+ New Purchase  (F5)" :
                type == "SR" ? "+ New Credit Note  (F5)" : "+ New Debit Note  (F5)", Ui.BtnKind.Primary, delegate { Open(0, false); }));
            bar.Controls.Add(Ui.Btn("Edit", Ui.BtnKind.Secondary, delegate { Open(Ui.SelectedId(_grid), false); }));
            bar.Controls.Add(Ui.Btn("View", Ui.BtnKind.Secondary, delegate { Open(Ui.SelectedId(_grid), true); }));
            bar.Controls.Add(Ui.Btn("Print", Ui.BtnKind.Secondary, delegate { PrintSelected(); }));
            bar.Controls.Add(Ui.Btn(IsReturn ? "Cancel Note" : "Cancel Bill", Ui.BtnKind.Danger, delegate { CancelSelected(); }));
            bar.Controls.Add(Ui.Btn("History", Ui.BtnKind.Secondary, delegate
            {
                long hid = Ui.SelectedId(_grid);
                // History needs a selected row, so an id of 0 does nothing.
                if (hid > 0) AuditTrailPage.ShowHistory(this, "%", hid, "Bill");
            }));
            bar.Controls.Add(Ui.Lbl(IsReturn ? "   Search note / bill / party:" : "   Search bill / party:"));
            _search = Ui.Txt(200);
            _search.TextChanged += delegate { RefreshData(); };
            bar.Controls.Add(_search);

            _total = new Label() { Dock = DockStyle.Bottom, Height = Ui.S(34), TextAlign = ContentAlignment.MiddleRight,
                                   Font = Ui.F(10.5f, FontStyle.Bold), ForeColor = Ui.Text };
            // The grid gets a white card so its rounded corners show a page-coloured gap, not panel colour.
            Body.Controls.Add(Ui.CardPanel(_grid, 0));
            Body.Controls.Add(_total);
            Body.Controls.Add(bar);
        }

        private bool IsReturn { get { return _type == "SR" || _type == "PR"; } }
        private static string PageTitle(string t) { return t == "S" ? "Sales (Billing)" : t == "P" ? "Purchase Entry" : t == "SR" ? "Sales Return (Credit Note)" : "Purchase Return (Debit Note)"; }
        private static string PageInfo(string t)
        {
            if (t == "S") return "Sales bills of the selected fiscal year. Each bill reduces stock and posts Party / Sales / VAT automatically.";
            if (t == "P") return "Purchase bills of the selected fiscal year. Each bill increases stock and posts Purchase / VAT / Party automatically.";
            if (t == "SR") return "Goods returned by customers, always against the sales bill (full or partial). Stock comes back; Sales Return + VAT are debited and the customer credited (or refunded).";
            return "Goods returned to suppliers, always against the purchase bill (full or partial). Stock goes out; the supplier is debited (or refunds) and Purchase Return + VAT credited.";
        }

        /// <summary>
        /// Returning true tells the caller F5 was consumed; every other key is passed back as
        /// unhandled.
        /// </summary>
        public override bool HandleKey(Keys k) { if (k == Keys.F5) { Open(0, false); return true; } return false; }

        public override void RefreshData()
        {
            // Without a fiscal year the grid is emptied and the total line carries the prompt;
            // Open checks for the same condition.
            if (App.Session.Fy == null) { _grid.DataSource = null; _total.Text = "Select or create a fiscal year first."; return; }
            // The search term is wrapped in % so it matches anywhere; an empty box gives "%%",
            // which lists every row.
            string like = "%" + _search.Text.Trim() + "%";
            // Both queries return the same Miti, Date, Party, PAN, Taxable, VAT, Grand Total,
            // Status and Prints columns, newest date first with higher id breaking ties. Returns
            // LEFT JOIN the original bill, so a note still lists if that bill is missing, and the
            // search also matches the bill number. Money maps 'Credit' to 'Adjusted' and any other
            // mode to "Refund " plus the mode, e.g. 'Refund Cash'. For bills, Return shows
            // 'Returned' only when a non-cancelled note references the bill.
            DataTable dt = IsReturn
                ? App.Db.Query(@"SELECT i.id, '' AS [Miti (BS)], i.inv_date AS [Date (AD)], i.inv_no AS [" + (_type == "SR" ? "Credit Note" : "Debit Note") + @"], o.inv_no AS [Against Bill], p.name AS Party, p.pan AS PAN,
                    CASE i.payment_mode WHEN 'Credit' THEN 'Adjusted' ELSE 'Refund ' || i.payment_mode END AS Money, i.remarks AS Reason,
                    i.taxable_amount AS Taxable, i.vat_amount AS VAT, i.grand_total AS [Grand Total],
                    CASE WHEN i.cancelled=1 THEN 'CANCELLED' ELSE '' END AS Status, i.print_count AS Prints
                FROM invoices i JOIN parties p ON p.id=i.party_id LEFT JOIN invoices o ON o.id=i.ref_invoice_id
                WHERE i.inv_type=? AND i.fy_id=? AND (i.inv_no LIKE ? OR p.name LIKE ? OR o.inv_no LIKE ?)
                ORDER BY i.inv_date DESC, i.id DESC", _type, App.Session.Fy.Id, like, like, like)
                : App.Db.Query(@"SELECT i.id, '' AS [Miti (BS)], i.inv_date AS [Date (AD)], i.inv_no AS [Bill No], p.name AS Party, p.pan AS PAN, i.payment_mode AS Mode,
                    (SELECT COUNT(*) FROM invoice_items x WHERE x.invoice_id=i.id) AS Items,
                    i.taxable_amount AS Taxable, i.vat_amount AS VAT, i.grand_total AS [Grand Total],
                    CASE WHEN EXISTS (SELECT 1 FROM invoices r WHERE r.ref_invoice_id=i.id AND r.cancelled=0) THEN 'Returned' ELSE '' END AS [Return],
                    CASE WHEN i.cancelled=1 THEN 'CANCELLED' ELSE '' END AS Status, i.print_count AS Prints
                FROM invoices i JOIN parties p ON p.id=i.party_id
                WHERE i.inv_type=? AND i.fy_id=? AND (i.inv_no LIKE ? OR p.name LIKE ?)
                ORDER BY i.inv_date DESC, i.id DESC", _type, App.Session.Fy.Id, like, like);
            // The loop fills the empty Miti column from the AD date and sums only non-cancelled
            // totals: 1000, 500 (cancelled) and 250 give a total of 1250 with 1 cancelled.
            double total = 0; int cancelled = 0;
            foreach (DataRow r in dt.Rows)
            {
                r["Miti (BS)"] = NepaliDate.ToBS(r["Date (AD)"]);
                if (Convert.ToString(r["Status"]) == "CANCELLED") cancelled++; else total += Convert.ToDouble(r["Grand Total"]);
            }
            // The table is bound only after the loop, so the grid shows the converted dates.
            _grid.DataSource = dt;
            if (_grid.Columns.Contains("Status")) _grid.Columns["Status"].MinimumWidth = Ui.S(90);
            // Example text: "3 bills (1 cancelled)     Total: Rs " followed by Ui.N(1250), plus a
            // read-only note when the fiscal year is closed.
            _total.Text = dt.Rows.Count + (IsReturn ? (_type == "SR" ? " credit notes" : " debit notes") : " bills") + (cancelled > 0 ? " (" + cancelled + " cancelled)" : string.Empty) +
                "     Total: Rs " + Ui.N(total) + (App.Session.Fy.Closed ? "     (Fiscal year closed - read only)" : string.Empty) + "  ";
        }

        private void Open(long id, bool readOnly)
        {
            if (App.Session.Fy == null) { Ui.Warn("Please select or create a fiscal year first."); return; }
            // View with nothing selected does nothing; id 0 with readOnly false opens a blank form
            // for a new entry.
            if (id == 0 && readOnly) return;
            // A closed fiscal year forces read-only whatever the caller asked. Both forms are
            // modal and disposed by using, and the list refreshes after they close in every case.
            if (IsReturn) { using (ReturnForm f = new ReturnForm(_type, id, readOnly || App.Session.Fy.Closed)) f.ShowDialog(this); }
            else { using (InvoiceForm f = new InvoiceForm(_type, id, readOnly || App.Session.Fy.Closed)) f.ShowDialog(this); }
            RefreshData();
        }

        private void PrintSelected()
        {
            long id = Ui.SelectedId(_grid);
            if (id == 0) return;
            // The document is built inside the delegate, so the invoice is loaded only when that
            // delegate is invoked.
            Ui.PrintMenu(this, delegate { return Reports.ReportBuilder.InvoiceDoc(InvoiceService.Load(id)); });
        }

        private void CancelSelected()
        {
            long id = Ui.SelectedId(_grid);
            if (id == 0) return;
            // The list refreshes only when InvoiceEdit.Cancel returns true.
            if (InvoiceEdit.Cancel(this, id)) RefreshData();
        }
    }
}
