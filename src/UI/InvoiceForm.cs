/*
 * Lays out and runs one sales or purchase bill editor. The constructor builds the header, the
 * purchase strip, the batch loader, the line grid, the import-expense grid and the totals footer,
 * then loads lookup lists and the invoice. A cell edit goes to RecalcRow, which builds an
 * InvoiceLine through LineOf and writes back taxable, VAT, total and a suggested selling price.
 * RecalcTotals then rebuilds a scratch Invoice from all lines and expenses to fill the footer, the
 * supplier-total check and the low-price marks. The shared _loading flag stops these handlers
 * while code writes many cells at once. Saving runs Collect, then the supplier-total confirm, the
 * edit reason and InvoiceService.Save.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using Zenretra.Core;
using Zenretra.Reports;

namespace Zenretra.UI {
  public class InvoiceForm : Form {
    /// <summary>
    /// Two-decimal format with thousands separators, passed to most numeric grid columns.
    /// </summary>
    const string N = "#,##0.00";
    /// <summary>
    /// "S" means a sales bill and anything else is treated as purchase; NewInvoice uses "P" for
    /// purchase defaults.
    /// </summary>
    readonly string _type;
    /// <summary>
    /// True when the caller asked for read-only or the loaded invoice is cancelled.
    /// </summary>
    readonly bool _readOnly;
    /// <summary>
    /// Replaced by a fresh invoice after "Save &amp; New", so everything reads it through the field
    /// and not a cached copy.
    /// </summary>
    Invoice _inv;

    // header controls
    TextBox _no, _remarks;
    NepDateBox _date;
    ComboBox _party, _mode, _bank, _customsFrom;
    ChequeDetail _cheque;
    LinkLabel _chqLink;
    CheckBox _import;
    Label _partyInfo;
    FlowLayoutPanel _importBar;
    /// <summary>
    /// Purchase bills only: "V" when the supplier's bill carries VAT, "P" for a PAN bill;
    /// SetBillType keeps it to these two values.
    /// </summary>
    string _billType = "V";
    /// <summary>
    /// Kind of the chosen party: "Normal", "CashSales" or "Cancelled", set by ApplyKind.
    /// "Cancelled" disables the grid and blocks the product picker, batch loading and focus moves
    /// into the grid.
    /// </summary>
    string _kind = "Normal";
    TextBox _batchBox;
    TextBox _marginBox;
    TextBox _supTotalBox;
    Label _supCheck;
    /// <summary>
    /// Key is "productId|batch", value is the quantity this saved bill already holds. It is filled
    /// only when an existing bill is loaded, and is added back to stock figures that already count
    /// this bill. Example: saved lines of 5 and 3 of product 12 in batch B1 give "12|B1" = 8.
    /// </summary>
    readonly Dictionary<string, double> _origQty = new Dictionary<string, double>();
    Label _billNote;
    FlowLayoutPanel _batchBar;
    ComboBox _loadBatch;
    /// <summary>
    /// Set while code clears the load-batch combo, so its SelectedIndexChanged handler does not
    /// start another load.
    /// </summary>
    bool _batchPicking;
    /// <summary>
    /// Batch name last applied from the batch box; BatchChanged renames only lines that still carry
    /// it or carry none.
    /// </summary>
    string _lastBatch = string.Empty;
    // lines
    EntryGrid _grid;
    Label _lineInfo;
    // footer
    Label _gross, _discount, _taxable, _vatAmt, _extra, _grand, _words;
    // import expenses
    EntryGrid _expenseGrid;
    Panel _expPanel;
    RoundButton _vatBillBtn, _panBillBtn;

    /// <summary>
    /// While true, the grid's CellValueChanged handlers skip recalculation and some prompts;
    /// methods that set it usually keep the old value and restore it, so nested calls don't clear
    /// it early.
    /// </summary>
    bool _loading;
    /// <summary>
    /// Set after a successful save so FormClosing does not ask about discarding changes.
    /// </summary>
    bool _skipConfirm;

    /// <summary>
    /// id &gt; 0 loads that saved invoice and id 0 starts a new one. Controls are created and
    /// docked first, lookup data and events come next, and LoadInvoice runs last so all the
    /// handlers it triggers already exist.
    /// </summary>
    public InvoiceForm(string type, long id, bool readOnly) {
      _type = type;
      _inv = id > 0 ? InvoiceService.Load(id) : NewInvoice();
      // A cancelled invoice is always opened read-only, whatever the caller asked.
      readOnly = readOnly || _inv.Cancelled;
      _readOnly = readOnly;
      var name = type == "S" ? "Sales Bill" : "Purchase Bill";
      // Example titles: id 0 on sales gives "New Sales Bill   [FY …]"; an editable saved purchase
      // numbered 123 gives "Edit Purchase Bill - 123   [FY …]".
      Text = (id == 0 ? "New " : _inv.Cancelled ? "CANCELLED " : readOnly ? "View " : "Edit ") + name + (id > 0 ? " - " + _inv.No : string.Empty) + "   [FY " + App.Session.Fy.Name + "]";
      Font = Ui.Body;
      BackColor = Ui.Bg;
      StartPosition = FormStartPosition.CenterParent;
      Size = new Size(Ui.S(1220), Ui.S(720));
      MinimumSize = new Size(Ui.S(960), Ui.S(600));
      WindowState = FormWindowState.Maximized;
      // Keeps the maximised window inside the working area of the screen under the mouse.
      MaximizedBounds = Screen.FromPoint(Cursor.Position).WorkingArea;
      ShowInTaskbar = false;
      KeyPreview = true;
      // Padding order is left, top, right, bottom, so the larger value is the bottom gap.
      Padding = new Padding(Ui.S(10), Ui.S(10), Ui.S(10), Ui.S(26));   // bottom gap: the (fixed) taskbar sits on top of it

      // ===== header (two-row label/value grid, vertically tidy)
      var head = new TableLayoutPanel { Dock = DockStyle.Top, AutoSize = true, ColumnCount = 7, BackColor = Color.White,
        Padding = new Padding(Ui.S(10), Ui.S(6), Ui.S(10), Ui.S(2)) };
      _no = Ui.Txt(150); _no.Font = Ui.F(10.5f, FontStyle.Bold);
      _date = new NepDateBox(true);
      _party = Ui.Combo(330, true);
      // Opens the same party editor as F3; it has no tab stop, so Enter and Tab move past it.
      var newParty = Ui.Btn("+", Ui.BtnKind.Primary, delegate { NewParty(); }, 34);
      newParty.AutoSize = false;
      newParty.Padding = new Padding(0);
      newParty.MinimumSize = new Size(Ui.S(34), Ui.S(30));
      newParty.Size = new Size(Ui.S(34), Ui.S(30));
      newParty.TabStop = false;
      new ToolTip().SetToolTip(newParty, "Add a new party (F3)");
      _mode = Ui.Combo(150, false);
      _bank = Ui.Combo(200, false);
      _remarks = Ui.Txt(330);

      var partyRow = new FlowLayoutPanel { AutoSize = true, WrapContents = false, Margin = new Padding(0) };
      partyRow.Controls.Add(_party);
      partyRow.Controls.Add(newParty);

      // The header table has seven columns and fills row by row: three label/value pairs plus the
      // one-pixel spacer make row one, so the second row starts with Payment.
      head.Controls.Add(Ui.Lbl(IsSale ? "Bill No" : "Supplier Bill No", null, Ui.Muted)); head.Controls.Add(_no);
      head.Controls.Add(Ui.Lbl("Miti (BS / AD)", null, Ui.Muted)); head.Controls.Add(_date);
      head.Controls.Add(Ui.Lbl(IsSale ? "Customer" : "Supplier", null, Ui.Muted)); head.Controls.Add(partyRow);
      // Fills the seventh cell of row one so that Payment lines up under Bill No.
      head.Controls.Add(new Label { Width = 1 });
      head.Controls.Add(Ui.Lbl("Payment", null, Ui.Muted)); head.Controls.Add(_mode);
      var bankRow = new FlowLayoutPanel { AutoSize = true, WrapContents = false, Margin = new Padding(0) };
      _chqLink = new LinkLabel { AutoSize = true, Visible = false, Margin = new Padding(Ui.S(6), Ui.S(9), 0, 0), TabStop = false };
      // The cheque link shows the entered cheque and reopens the dialog, but only on an editable
      // bill.
      _chqLink.LinkClicked += delegate { if (!_readOnly) AskCheque(); };
      bankRow.Controls.Add(_bank); bankRow.Controls.Add(_chqLink);
      head.Controls.Add(Ui.Lbl("Bank A/c", null, Ui.Muted)); head.Controls.Add(bankRow);
      head.Controls.Add(Ui.Lbl("Remarks", null, Ui.Muted)); head.Controls.Add(_remarks);

      // ===== party info strip
      _partyInfo = new OneLineLabel { Dock = DockStyle.Fill, BackColor = Color.FromArgb(238, 241, 255), ForeColor = Ui.Muted,
        Padding = new Padding(Ui.S(10), 0, Ui.S(14), 0), Font = Ui.F(9.5f), TextAlign = ContentAlignment.MiddleRight, AutoEllipsis = true, UseMnemonic = false };
      _import = new CheckBox { Text = "Import", AutoSize = true, Font = Ui.Bold, ForeColor = Color.FromArgb(28, 41, 112),
        Margin = new Padding(Ui.S(14), Ui.S(8), Ui.S(6), 0) };
      new ToolTip().SetToolTip(_import, "Import bill: customs duty, customs VAT and other direct expenses (landed cost)");
      _customsFrom = Ui.Combo(200, false);

      // purchase strip: bill type, batch, margin, supplier total and import
      _importBar = new FlowLayoutPanel { Dock = DockStyle.Top, AutoSize = true, WrapContents = true, BackColor = Color.FromArgb(238, 241, 255),
        Padding = new Padding(Ui.S(8), Ui.S(3), Ui.S(8), Ui.S(3)), Visible = !IsSale };

      // VAT / PAN bill buttons
      _vatBillBtn = (RoundButton)Ui.Btn("VAT Bill", Ui.BtnKind.Primary, delegate { SetBillType("V"); });
      _panBillBtn = (RoundButton)Ui.Btn("PAN Bill", Ui.BtnKind.Secondary, delegate { SetBillType("P"); });
      // Taken out of the tab order so that Enter navigation goes from field to field without
      // stopping on the toggle buttons.
      foreach (var tb in new RoundButton[] { _vatBillBtn, _panBillBtn }) { tb.TabStop = false; tb.Margin = new Padding(0, Ui.S(2), Ui.S(4), Ui.S(2)); }
      new ToolTip().SetToolTip(_vatBillBtn, "Supplier's bill shows 13% VAT: enter the rate before VAT, exactly as printed on the bill");
      new ToolTip().SetToolTip(_panBillBtn, "Supplier's bill has no VAT (PAN bill): the rate is the final rate");

      // batch line
      _batchBox = Ui.Txt(120); _batchBox.Font = Ui.Bold;
      _marginBox = Ui.Txt(60); _marginBox.TextAlign = HorizontalAlignment.Right;
      _supTotalBox = Ui.Txt(110); _supTotalBox.TextAlign = HorizontalAlignment.Right;
      new ToolTip().SetToolTip(_supTotalBox, "Type the GRAND TOTAL printed on the supplier's bill - BRANOLIO checks that your entry gives the same total");
      _supCheck = new Label { AutoSize = true, Font = Ui.Bold, Margin = new Padding(Ui.S(4), Ui.S(9), Ui.S(10), 0), UseMnemonic = false };
      {
        // The Expenses button shows or hides the expense panel, then rewrites its own caption with
        // the expense count and sum.
        _expToggle = (RoundButton)Ui.Btn("Expenses", Ui.BtnKind.Secondary,
          delegate { _expPanel.Visible = !_expPanel.Visible; ShowExpToggle(); });
        _expToggle.TabStop = false;
      }
      _importBar.Controls.Add(_vatBillBtn);
      _importBar.Controls.Add(_panBillBtn);
      _importBar.Controls.Add(Ui.Lbl("   Batch", null, Ui.Muted)); _importBar.Controls.Add(_batchBox);
      _importBar.Controls.Add(Ui.Lbl("  Margin %", null, Ui.Muted)); _importBar.Controls.Add(_marginBox);
      _importBar.Controls.Add(Ui.Lbl("  Supplier bill total", null, Ui.Muted)); _importBar.Controls.Add(_supTotalBox);
      _importBar.Controls.Add(_supCheck);
      _importBar.Controls.Add(_import);
      var customsLbl = Ui.Lbl("Customs + VAT paid from", null, Ui.Muted);
      _importBar.Controls.Add(customsLbl);
      _importBar.Controls.Add(_customsFrom);
      _importBar.Controls.Add(_expToggle);
      // Shown only for editable sales bills when batch billing is switched on; the same condition
      // later decides whether the batch list is filled.
      _batchBar = new FlowLayoutPanel { Dock = DockStyle.Left, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, WrapContents = false,
        BackColor = Color.FromArgb(238, 241, 255), Padding = new Padding(Ui.S(8), Ui.S(3), Ui.S(8), Ui.S(3)),
        Visible = IsSale && App.BatchBilling && !readOnly };
      _loadBatch = Ui.Combo(380, true);
      new ToolTip().SetToolTip(_loadBatch, "Choose a batch from the list (or type part of the batch / supplier and press Enter) - its products come with stock and selling price");
      _loadBatch.MaxDropDownItems = 15;
      _loadBatch.DropDownWidth = Ui.S(640);
      _batchBar.Controls.Add(Ui.Lbl("Load batch", Ui.Bold, Color.FromArgb(28, 41, 112)));
      _batchBar.Controls.Add(_loadBatch);
      _batchBar.Controls.Add(Ui.Btn("Load All Products of Batch", Ui.BtnKind.Primary, delegate { LoadBatchLines(); }));

      // The strip is taller (scaled 42 instead of 28) when it also has to hold the batch loader
      // next to the party info.
      var dockRows = new Panel { Dock = DockStyle.Top, Height = Ui.S(_batchBar.Visible ? 42 : 28), BackColor = Color.FromArgb(238, 241, 255) };
      dockRows.Controls.Add(_partyInfo);
      dockRows.Controls.Add(_batchBar);

      // bill type note (purchase bills)
      _billNote = new Label { Dock = DockStyle.Top, Height = Ui.S(22), BackColor = Color.FromArgb(255, 247, 237), ForeColor = Color.FromArgb(154, 52, 18),
        Font = Ui.F(9.5f, FontStyle.Bold), Padding = new Padding(Ui.S(14), Ui.S(3), 0, 0), Visible = false, UseMnemonic = false };
      // ===== lines
      _grid = new EntryGrid();
      _grid.AddCol("sn", "#", 24, true, false, N);
      _grid.AddLookupCol("product", "Product  (type to search / F2)", 300);
      // Sales pick a batch from stock through a lookup (F2), while purchase batches are plain text
      // taken from the batch box.
      if (IsSale) _grid.AddLookupCol("batch", "Batch", 85);
      else _grid.AddCol("batch", "Batch", 85, false, false, N);
      // Filled by UpdateAvail on sales bills only; it turns red when the line's quantity is more
      // than is available.
      var availCol = _grid.AddCol("avail", "Avail. Qty", 70, true, true, "#,##0.###");
      availCol.Visible = IsSale;
      availCol.DefaultCellStyle.ForeColor = Color.FromArgb(22, 101, 52);
      // expiry column - editable, purchase bills only (format yyyy-mm-dd)
      var expiryCol = _grid.AddCol("expiry", "Expiry (BS)", 90, false, false, N);
      expiryCol.ToolTipText = "Expiry date in BS, format yyyy-mm-dd (e.g. 2084-03-15)";
      expiryCol.Visible = !IsSale && App.UseExpiry;
      _grid.AddCol("qty", "Qty", 62, false, true, "#,##0.###");
      _grid.AddCol("unit", "Unit", 42, true, false, N);
      _grid.AddCol("rate", IsSale ? "Rate" : "Cost Rate", 92, false, true, N);
      _grid.AddCol("disc", "Disc.", 55, false, true, N);
      _grid.AddCol("vatp", "VAT%", 42, false, true, "0.##");
      var customsCol = _grid.AddCol("customs", "Customs", 70, false, true, N);
      customsCol.Visible = false;
      _grid.AddCol("taxable", "Taxable", 85, true, true, N);
      _grid.AddCol("vat", "VAT", 72, true, true, N);
      // Suggested from the margin by RecalcRow until the user types a value, which sets the spman
      // marker.
      var spCol = _grid.AddCol("sp", "Sell Price", 72, false, true, N);
      spCol.Visible = !IsSale;          // suggested from Margin %; editable per line
      _grid.AddCol("total", "Total", 92, true, true, N);
      // Holds the product id as text; an empty pid is how every method recognises a blank line.
      var pidCol = _grid.AddCol("pid", "pid", 10, true, false, N); pidCol.Visible = false;
      // "1" means the user typed the VAT of an import line, so LineOf keeps that amount instead of
      // working it out.
      var vatManual = _grid.AddCol("vatman", "vatman", 10, true, false, N); vatManual.Visible = false;   // VAT typed by hand for an import line
      // "1" means the selling price was typed or loaded from a saved line, so RecalcRow stops
      // overwriting it with a suggestion.
      var spManual = _grid.AddCol("spman", "spman", 10, true, false, N); spManual.Visible = false;
      // Keeps the product's own rate so that switching a PAN bill back to a VAT bill can restore
      // each line's VAT %.
      var pvatCol = _grid.AddCol("pvat", "pvat", 10, true, false, N); pvatCol.Visible = false;          // product's own VAT rate (for batch loading)
      // These columns accept arithmetic such as 1450/500+20; ValidateCell checks them with Calc.
      foreach (var c in new[] { "qty", "rate", "disc", "customs", "vat", "sp" }) _grid.ExprColumns.Add(c);
      _grid.Columns["sp"].DefaultCellStyle.ForeColor = Color.FromArgb(22, 101, 52);

      // The product column goes to the product picker, and the only other lookup column on this
      // grid, batch, goes to the batch picker.
      _grid.LookupRequested += delegate(int row, string col, string text) {
        if (col == "product") PickProduct(row, text); else PickBatch(row, text);
      };
      // Ignored while loading and for the header row. On sales, a change to product, batch or
      // quantity refreshes the available quantity. The marker writes below are wrapped in _loading
      // so they don't re-enter this handler before the row and totals are worked out once.
      _grid.CellValueChanged += delegate(object s, DataGridViewCellEventArgs e) {
        if (_loading || e.RowIndex < 0) return;
        var col = _grid.Columns[e.ColumnIndex].Name;
        if (IsSale && (col == "batch" || col == "pid" || col == "product" || col == "qty")) UpdateAvail(e.RowIndex);
        if (col == "vat" && ImportMode) { _loading = true; _grid.Rows[e.RowIndex].Cells["vatman"].Value = "1"; _loading = false; }
        // Clearing the selling price clears spman, so RecalcRow writes a fresh suggestion in its
        // place.
        if (col == "sp" && !IsSale) { _loading = true; _grid.Rows[e.RowIndex].Cells["spman"].Value = _grid.Rows[e.RowIndex].Cells["sp"].Value == null ? (object)null : "1"; _loading = false; }
        RecalcRow(e.RowIndex);
        RecalcTotals();
      };
      _grid.CurrentCellChanged += delegate { ShowLineInfo(); };
      // expiry column: empty BS date shows a placeholder hint (painted, no typing needed)
      _grid.CellPainting += delegate(object s, DataGridViewCellPaintingEventArgs e) {
        if (e.RowIndex < 0 || e.ColumnIndex < 0 || _grid.Columns[e.ColumnIndex].Name != "expiry") return;
        if (Convert.ToString(e.Value) != string.Empty) return;
        // The cell being edited is left alone so that the editor shows what the user types.
        if (_grid.IsCurrentCellInEditMode && _grid.CurrentCell != null && _grid.CurrentCell.RowIndex == e.RowIndex && _grid.CurrentCell.ColumnIndex == e.ColumnIndex) return;
        DataGridViewRow pr = _grid.Rows[e.RowIndex];
        if (Convert.ToString(pr.Cells["pid"].Value) == string.Empty) return;   // blank row
        // Paints everything but the text, draws the hint on top, and marks the event handled so
        // the default painting does not cover it.
        e.Paint(e.CellBounds, DataGridViewPaintParts.All & ~DataGridViewPaintParts.ContentForeground);
        TextRenderer.DrawText(e.Graphics, "yyyy-mm-dd", Ui.F(8.5f, FontStyle.Italic), e.CellBounds,
          Color.FromArgb(160, 170, 185), TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.NoPrefix);
        e.Handled = true;
      };
      // Adding or removing lines renumbers the # column and refreshes the totals.
      _grid.LinesChanged += delegate { Renumber(); RecalcTotals(); };
      // A row can be left only when it is blank or has a product chosen, so half-typed product
      // text is never left behind on a line.
      _grid.CanLeaveRow = delegate(int r) { return _grid.RowIsBlank(r) || Convert.ToString(_grid.Rows[r].Cells["pid"].Value) != string.Empty; };
      _grid.CellValidating += ValidateCell;

      // grid panel
      var gridPanel = new Panel { Dock = DockStyle.Fill, BackColor = Color.White, Padding = new Padding(Ui.S(8), Ui.S(4), Ui.S(8), Ui.S(4)) };
      _lineInfo = new Label { Dock = DockStyle.Bottom, Height = Ui.S(22), ForeColor = Ui.Muted, Font = Ui.F(9.5f) };
      var keys = new Label { Dock = DockStyle.Bottom, Height = Ui.S(24), ForeColor = Color.FromArgb(28, 41, 112), BackColor = Color.FromArgb(238, 241, 255),
        Font = Ui.F(9f), TextAlign = ContentAlignment.MiddleLeft,
        Text = readOnly ? "  Read only."
          : "  Enter: next cell / new line    F2: list (product / batch)    F4: new product    F3: new party    Insert: insert line    Ctrl+Del: remove line    Ctrl+S: save    Ctrl+P: print    Esc: close" };
      // WinForms docks controls from the end of the collection backwards, so the keys help takes
      // the bottom edge, the line info sits above it and the grid fills the rest.
      gridPanel.Controls.Add(_grid);
      gridPanel.Controls.Add(_lineInfo);
      gridPanel.Controls.Add(keys);

      // ===== import expenses panel (other direct expenses)
      _expenseGrid = new EntryGrid();
      _expenseGrid.AddLookupCol("ledger", "Other direct expense (transport, labour, clearing...)", 260);
      _expenseGrid.AddCol("amount", "Amount", 90, false, true, N);
      _expenseGrid.AddLookupCol("paid", "Paid from (cash / bank / party)", 220);
      // Hidden ids of the expense ledger and the paid-from ledger, kept as text; Expenses parses
      // them and treats empty as 0.
      _expenseGrid.AddCol("lid", "lid", 5, true, false, N).Visible = false;
      _expenseGrid.AddCol("pid", "pid", 5, true, false, N).Visible = false;
      _expenseGrid.LookupRequested += delegate(int row, string col, string text) { PickExpenseLedger(row, col, text); };
      // Any expense edit refreshes the totals, because expenses change the grand total and the
      // landed cost.
      _expenseGrid.CellValueChanged += delegate(object s, DataGridViewCellEventArgs e) { if (!_loading) RecalcTotals(); };
      _expenseGrid.LinesChanged += RecalcTotals;
      // Hidden until the bill is an import; ApplyImport also hides it whenever import is switched
      // off.
      _expPanel = new Panel { Dock = DockStyle.Bottom, Height = Ui.S(128), BackColor = Color.White,
        Padding = new Padding(Ui.S(8), Ui.S(4), Ui.S(8), Ui.S(4)), Visible = false };
      _expPanel.Controls.Add(_expenseGrid);
      var expNote = new Label { Dock = DockStyle.Top, Height = Ui.S(20), Text = "Import expenses - spread over the lines by value (landed cost). VAT is entered per line in the VAT column.", ForeColor = Ui.Muted, Font = Ui.F(9f) };
      _expPanel.Controls.Add(expNote);

      // ===== footer
      var footer = new Panel { Dock = DockStyle.Bottom, Height = Ui.S(176), BackColor = Ui.Bg, Padding = new Padding(0, Ui.S(6), 0, 0) };
      var totals = new TableLayoutPanel { Dock = DockStyle.Right, Width = Ui.S(400), ColumnCount = 2, BackColor = Color.White,
        Padding = new Padding(Ui.S(14), Ui.S(4), Ui.S(14), Ui.S(4)) };
      totals.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50));
      totals.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 50));
      // Each TotalRow call adds a caption label and then a value label to the two-column table and
      // returns the value label.
      _gross = TotalRow(totals, "Gross Amount", false);
      _discount = TotalRow(totals, "Less: Discount", false);
      _taxable = TotalRow(totals, "Taxable / Non-taxable", false);
      _extra = TotalRow(totals, "Customs / Other exp.", false);
      // ApplyTaxView finds this row's caption as the control just before _vatAmt, so the
      // caption/value order in TotalRow must stay as it is.
      _vatAmt = TotalRow(totals, "VAT 13%", false);
      _grand = TotalRow(totals, "Grand Total", true);
      var left = new Panel { Dock = DockStyle.Fill, BackColor = Ui.Bg };
      _words = new Label { Dock = DockStyle.Top, Height = Ui.S(44), ForeColor = Ui.Muted, Font = Ui.F(9.5f, FontStyle.Italic), Padding = new Padding(0, Ui.S(4), Ui.S(10), 0) };
      var btns = new FlowLayoutPanel { Dock = DockStyle.Bottom, AutoSize = true, Padding = new Padding(0, 0, 0, Ui.S(6)) };
      // Save, Save & New and Remove Line exist only on editable bills; Save & New is offered only
      // for a new bill.
      if (!readOnly) {
        var save = Ui.Btn("Save  (Ctrl+S)", Ui.BtnKind.Primary, delegate { Save(false); });
        btns.Controls.Add(save);
        // Both grids get the save button as their ExitTo target.
        _grid.ExitTo = save; _expenseGrid.ExitTo = save;
        if (id == 0) btns.Controls.Add(Ui.Btn("Save && New", Ui.BtnKind.Secondary, delegate { Save(true); }));
        btns.Controls.Add(Ui.Btn("Remove Line", Ui.BtnKind.Danger, delegate { _grid.RemoveCurrentLine(); }));
      }
      btns.Controls.Add(Ui.Btn("Print  (Ctrl+P)", Ui.BtnKind.Secondary, delegate { PrintThis(); }));
      btns.Controls.Add(Ui.Btn("Close", Ui.BtnKind.Secondary, delegate { Close(); }));
      left.Controls.Add(btns);
      left.Controls.Add(_words);
      footer.Controls.Add(left);
      footer.Controls.Add(totals);

      // Given the reverse docking order, head takes the top edge first, then the batch/party
      // strip, the purchase strip and the bill note below it; the footer takes the bottom, with
      // the expense panel above it.
      Controls.Add(gridPanel);
      Controls.Add(_expPanel);
      Controls.Add(footer);
      Controls.Add(_billNote);
      Controls.Add(_importBar);
      Controls.Add(dockRows);
      Controls.Add(head);
      // Moves the fill panel to the front of the z-order, so it is docked last and takes only the
      // space left over.
      gridPanel.BringToFront();

      // data
      LoadParties();
      // Bank list: active ledgers of the bank group, by name.
      foreach (DataRow r in App.Db.Query("SELECT l.id, l.name FROM ledgers l JOIN account_groups g ON g.id=l.group_id WHERE g.system_key='BANKG' AND l.active=1 ORDER BY l.name").Rows)
        _bank.Items.Add(new Item((long)r["id"], (string)r["name"], null));
      // Accounts for paying customs: active cash ledgers first, then bank, then creditors, each
      // sorted by name; the first one is preselected.
      foreach (DataRow r in App.Db.Query(
        "SELECT l.id, l.name FROM ledgers l JOIN account_groups g ON g.id=l.group_id WHERE g.system_key IN ('CASHG','BANKG','CREDITORS') AND l.active=1 ORDER BY CASE g.system_key WHEN 'CASHG' THEN 0 WHEN 'BANKG' THEN 1 ELSE 2 END, l.name").Rows)
        _customsFrom.Items.Add(new Item((long)r["id"], (string)r["name"], null));
      if (_customsFrom.Items.Count > 0) _customsFrom.SelectedIndex = 0;

      // SelectionChangeCommitted fires only on a user pick and not on a SelectedValue set in code;
      // typed names are matched when the combo loses focus.
      _party.SelectionChangeCommitted += delegate { PartyChanged(); };
      _party.Leave += delegate { MatchParty(); };
      // Bank is enabled only for the Bank mode, and the first bank is preselected. Choosing Cheque
      // by hand opens the cheque dialog once, only if no details are held yet.
      _mode.SelectedIndexChanged += delegate {
        _bank.Enabled = !_readOnly && (string)_mode.SelectedItem == "Bank";
        if (_bank.Enabled && _bank.SelectedIndex < 0 && _bank.Items.Count > 0) _bank.SelectedIndex = 0;
        if ((string)_mode.SelectedItem == "Cheque" && !_loading && !_readOnly && _cheque == null) AskCheque();
        ShowCheque();
      };
      // Ticking Import by hand also opens the expense panel; ApplyImport then sets the import
      // columns and recalculates.
      _import.CheckedChanged += delegate {
        if (_import.Checked && !_loading) _expPanel.Visible = true;
        ApplyImport();
      };
      // Every suggested selling price depends on the margin, so a margin change recalculates all
      // rows.
      _marginBox.TextChanged += delegate { if (!_loading) RecalcAll(); };
      _supTotalBox.TextChanged += delegate { if (!_loading) RecalcTotals(); };
      // The batch name is applied when the box loses focus or on Enter; BatchChanged ignores a
      // repeat of the same name.
      _batchBox.Leave += delegate { BatchChanged(); };
      _batchBox.KeyDown += delegate(object s, KeyEventArgs e) { if (e.KeyCode == Keys.Return) BatchChanged(); };

      // LoadInvoice runs with _loading set, so the import and tax views are applied afterwards to
      // match the loaded bill.
      LoadInvoice();
      ApplyImport();
      ApplyTaxView();
      if (IsSale && App.BatchBilling && !readOnly) {
        FillBatchList();
        _loadBatch.KeyDown += delegate(object s, KeyEventArgs e) {
          if (e.KeyCode == Keys.Return) { e.Handled = e.SuppressKeyPress = true; LoadBatchLines(); }
        };
        _loadBatch.SelectedIndexChanged += delegate {
          if (_batchPicking || _loading || _loadBatch.SelectedIndex < 0) return;
          // BeginInvoke runs the load after the combo has finished its own selection handling;
          // with no window handle yet, nothing is loaded.
          if (IsHandleCreated) BeginInvoke(new Action(LoadBatchLines));
        };
      }
      // Read-only mode disables every header input and makes both grids read-only; clearing
      // LookupColumns also removes their pickers.
      if (readOnly) {
        foreach (var c in new Control[] { _no, _date, _party, _remarks, _mode, _bank, newParty, _import,
          _customsFrom, _vatBillBtn, _panBillBtn, _batchBox, _marginBox, _supTotalBox }) c.Enabled = false;
        _grid.ReadOnly = true; _grid.LookupColumns.Clear();
        _expenseGrid.ReadOnly = true; _expenseGrid.LookupColumns.Clear();
        if (App.Session.Fy.Closed) Text += "  (fiscal year closed - read only)";
      }

      KeyDown += OnKey;
      // No prompt for read-only bills, after a save or during sign-out; otherwise it asks only
      // when at least one product line exists.
      FormClosing += delegate(object s, FormClosingEventArgs e) {
        // sign-out must never hang behind a 'discard changes?' prompt
        if (_readOnly || DialogResult == DialogResult.OK || _skipConfirm || IdleLock.SigningOut) return;
        if (Lines().Count > 0 && !Ui.Confirm("Close without saving this bill?")) e.Cancel = true;
      };
      // A new bill starts with no party and the Normal kind. Focus goes to the supplier bill
      // number on a new purchase and to the party in every other editable case.
      Shown += delegate {
        if (_inv.Id == 0) {
          _party.SelectedIndex = -1; _party.Text = string.Empty; ApplyKind("Normal");
        }
        if (!_readOnly) { if (_inv.Id == 0 && !IsSale) _no.Focus(); else _party.Focus(); }
      };

      // Added last, so it is docked first and sits above the header.
      if (_inv.Cancelled) {
        var banner = new Label { Dock = DockStyle.Top, Height = Ui.S(34), Text = "   " + InvoiceEdit.CancelledText(_inv),
          Font = Ui.F(10.5f, FontStyle.Bold), ForeColor = Color.White, BackColor = Ui.Danger, TextAlign = ContentAlignment.MiddleLeft, UseMnemonic = false };
        Controls.Add(banner);
      }
    }

    /// <summary>
    /// The dialog gets the current cheque and the bill date; a null result keeps the previous
    /// details unchanged.
    /// </summary>
    void AskCheque() {
      var c = ChequeUi.Ask(this, _cheque, IsSale, _date.Value);
      if (c != null) _cheque = c;
      ShowCheque();
    }

    /// <summary>
    /// Returns early if the link has not been created yet; the link is shown only for the Cheque
    /// mode.
    /// </summary>
    void ShowCheque() {
      if (_chqLink == null) return;
      bool cheque = (string)_mode.SelectedItem == "Cheque";
      _chqLink.Visible = cheque;
      _chqLink.Text = _cheque == null ? "Enter cheque details..."
        : ChequeUi.Summary(_cheque);
    }

    bool IsSale { get { return _type == "S"; } }
    /// <summary>
    /// Import applies only to purchase bills with the Import box ticked.
    /// </summary>
    bool ImportMode { get { return !IsSale && _import.Checked; } }

    /// <summary>
    /// Sales bills get the next sales number now, while purchase bills wait for the supplier's
    /// number to be typed. The date is today when it falls in the open fiscal year, otherwise the
    /// year's end; purchase bills start with the default margin.
    /// </summary>
    Invoice NewInvoice() {
      var inv = new Invoice { Type = _type, FyId = App.Session.Fy.Id };
      if (_type == "S") inv.No = InvoiceService.NextSalesNo(inv.FyId);
      inv.Date = App.Session.Fy.Contains(DateTime.Today) ? DateTime.Today : App.Session.Fy.End;
      if (_type == "P") inv.Margin = App.DefaultMargin;
      return inv;
    }

    // purchase bills: VAT bill (rate before VAT) or PAN bill (no VAT)
    void SetBillType(string t) {
      if (_readOnly || IsSale) return;
      _billType = t == "P" ? "P" : "V";
      Style(_vatBillBtn, _billType == "V");
      Style(_panBillBtn, _billType == "P");
      bool lk = _loading; _loading = true;
      foreach (DataGridViewRow r in _grid.Rows) {
        if (Convert.ToString(r.Cells["pid"].Value) == string.Empty) continue;
        r.Cells["vatp"].Value = _billType == "P" ? 0d : EntryGrid.Num(r.Cells["pvat"].Value);
      }
      _loading = lk;
      ApplyTaxView();
      if (!_loading) RecalcAll();
    }

    /// <summary>
    /// Gives the chosen bill-type button the accent look and the other one the plain look, then
    /// repaints it.
    /// </summary>
    static void Style(RoundButton b, bool on) {
      b.Kind = on ? Ui.BtnKind.Primary : Ui.BtnKind.Secondary;
      b.BackColor = on ? Ui.Accent : Color.White;
      b.ForeColor = on ? Color.White : Ui.Text;
      b.Font = on ? Ui.Bold : Ui.Body;
      b.FlatAppearance.BorderColor = on ? Ui.AccentDark : Color.FromArgb(203, 213, 225);
      b.Invalidate();
    }

    /// <summary>
    /// Sales show the VAT columns when the company is VAT-registered on the bill date, and
    /// purchases show them for VAT bills. VAT % is locked on PAN purchases. The rate heading and
    /// the note explain how to enter the rate, and the footer caption says whether the VAT goes
    /// into cost.
    /// </summary>
    void ApplyTaxView() {
      bool vatCompany = App.IsVat(_date.Value);
      bool showVat = IsSale ? vatCompany : _billType == "V";
      _grid.Columns["vatp"].Visible = showVat;
      _grid.Columns["vat"].Visible = showVat;
      _grid.Columns["vatp"].ReadOnly = _readOnly || !IsSale && _billType == "P";
      if (!IsSale) {
        _grid.Columns["rate"].HeaderText = ImportMode ? "Value Rate (NPR)" : _billType == "V" ? "Rate (excl. VAT)" : "Rate";
        if (_billType == "V" && !vatCompany)
          _billNote.Text = "VAT Bill - this company is PAN only: the 13% VAT cannot be claimed, it is ADDED TO THE COST of the goods. Enter the rate before VAT as printed; check the grand total with the supplier's bill.";
        else if (_billType == "V")
          _billNote.Text = "VAT Bill - enter the rate BEFORE VAT exactly as printed on the supplier's bill. VAT 13% is added and claimed as input VAT.";
        else
          _billNote.Text = "PAN Bill - no VAT on this bill: the rate entered is the final rate.";
        _billNote.Visible = true;
      }
      // The caption is the control just before the VAT value label in the totals table, as
      // TotalRow adds them in pairs.
      var vatLabel = _vatAmt.Parent.Controls[_vatAmt.Parent.Controls.IndexOf(_vatAmt) - 1];
      vatLabel.Text = !IsSale && _billType == "V" && !vatCompany ? "VAT 13% (in cost)" : "VAT 13%";
    }

    // the batch box renames the lines that carry the previous batch name (or none)
    void BatchChanged() {
      if (IsSale || _readOnly) return;
      var name = _batchBox.Text.Trim();
      // Stops a second run when Enter is followed by the box losing focus with the same name.
      if (name == _lastBatch) return;
      bool lk = _loading;
      _loading = true;
      foreach (DataGridViewRow r in _grid.Rows) {
        if (Convert.ToString(r.Cells["pid"].Value) == string.Empty) continue;
        var cur = Convert.ToString(r.Cells["batch"].Value);
        if (cur == string.Empty || cur == _lastBatch) r.Cells["batch"].Value = name;
      }
      _loading = lk;
      _lastBatch = name;
    }

    /// <summary>
    /// Reads the margin with invariant culture; text that doesn't parse or is negative counts as 0.
    /// Example: "12.5" gives 12.5 and "abc" gives 0.
    /// </summary>
    double MarginPct {
      get { double d; return double.TryParse(_marginBox.Text.Trim(), System.Globalization.NumberStyles.Float,
          System.Globalization.CultureInfo.InvariantCulture, out d) && d >= 0 ? d : 0; }
    }

    void RecalcAll() { for (int i = 0; i < _grid.Rows.Count; i++) RecalcRow(i); RecalcTotals(); }

    // ===== batch-wise billing (sales bills only)
    void FillBatchList() {
      _loadBatch.Items.Clear();
      // OPENING batches of opening products have a blank purchase date, so no d filter here
      var dt = App.Db.Query(
        @"SELECT b.batch_no, MIN(b.d) AS d, COUNT(*) AS n, SUM(b.bal) AS qty, (SELECT pa.name FROM invoices pi JOIN invoice_items x ON x.invoice_id=pi.id JOIN parties pa ON pa.id=pi.party_id WHERE x.batch_no=b.batch_no AND pi.inv_type='P' ORDER BY pi.id LIMIT 1) AS supplier
                FROM (SELECT it.batch_no, it.product_id, MIN(CASE WHEN i.inv_type='P' THEN i.inv_date END) AS d,
                             SUM(CASE WHEN i.inv_type IN ('P','SR') THEN it.qty ELSE -it.qty END) AS bal
                      FROM invoice_items it JOIN invoices i ON i.id=it.invoice_id WHERE it.batch_no<>'' AND i.cancelled=0 GROUP BY it.batch_no, it.product_id) b
                WHERE b.bal > 0.0000001 GROUP BY b.batch_no ORDER BY MIN(b.d) DESC, b.batch_no DESC LIMIT 500");
      // The item id is just a running index here, not a database id.
      long n = 0;
      foreach (DataRow r in dt.Rows)
        _loadBatch.Items.Add(new Item(n++, r["batch_no"] + "   ·   " + r["n"] + " product(s), stock " + Ui.Q(Convert.ToDouble(r["qty"]))
          + (r["d"] is DBNull ? string.Empty : "   ·   " + NepaliDate.ToBS(r["d"])) + (r["supplier"] is DBNull ? string.Empty : "   ·   " + r["supplier"]), null));
    }

    // loads every product still in stock in the chosen batch as a bill line
    void LoadBatchLines() {
      if (_readOnly || _kind == "Cancelled") return;
      var raw = (_loadBatch.SelectedItem != null ? _loadBatch.SelectedItem.ToString() : _loadBatch.Text).Trim();
      int sep = raw.IndexOf("   ");
      string batch = sep > 0 ? raw.Substring(0, sep).Trim() : raw;
      if (batch == string.Empty) { Ui.Warn("Choose a batch first."); return; }
      // Lines are added in the batch's first-entry order; the price is the highest purchase
      // selling price, falling back to the product's sales price.
      DataTable src = App.Db.Query(
        @"SELECT p.id, p.code, p.name, p.unit, p.vat_rate, p.sales_price,
                    SUM(CASE WHEN i.inv_type IN ('P','SR') THEN it.qty ELSE -it.qty END) AS bal,
                    MAX(CASE WHEN i.inv_type='P' THEN it.sp END) AS sp, MIN(it.id) AS first_line
                FROM invoice_items it JOIN invoices i ON i.id=it.invoice_id JOIN products p ON p.id=it.product_id
                WHERE it.batch_no=? AND i.cancelled=0 GROUP BY p.id ORDER BY first_line", batch);
      int loaded = 0;
      // Taken once from the bill date; a non-VAT company gets 0 VAT % on every loaded line.
      bool vat = App.IsVat(_date.Value);
      // Cells are written without triggering recalculation; the finally block always sets _loading
      // back to false, even on an error.
      _loading = true;
      try {
        foreach (DataRow r in src.Rows) {
          long pid = Convert.ToInt64(r["id"]);
          // balance already includes this bill's own saved lines: add them back
          double bal = Convert.ToDouble(r["bal"]);
          double own;
          if (_origQty.TryGetValue(pid + "|" + batch, out own)) bal += own;
          foreach (DataGridViewRow er in _grid.Rows) {
            if (Convert.ToString(er.Cells["pid"].Value) == pid.ToString() && Convert.ToString(er.Cells["batch"].Value) == batch)
              bal -= EntryGrid.Num(er.Cells["qty"].Value);
          }
          bal = Math.Round(bal, 3);
          if (bal <= 0) continue;                 // already fully on this bill
          // Reuses the last blank row, usually the empty line at the bottom, before adding a new
          // one.
          int row = -1;
          for (int i = _grid.Rows.Count - 1; i >= 0; i--)
            if (_grid.RowIsBlank(i)) { row = i; break; }
          if (row < 0) row = _grid.NewLine();
          DataGridViewRow g = _grid.Rows[row];
          double sp = r["sp"] is DBNull ? 0 : Convert.ToDouble(r["sp"]);
          g.Cells["pid"].Value = pid.ToString();
          g.Cells["product"].Value = r["code"] + " - " + r["name"];
          g.Cells["unit"].Value = r["unit"];
          g.Cells["pvat"].Value = Convert.ToDouble(r["vat_rate"]);
          g.Cells["vatp"].Value = vat ? Convert.ToDouble(r["vat_rate"]) : 0d;
          g.Cells["batch"].Value = batch;
          g.Cells["qty"].Value = bal;
          g.Cells["disc"].Value = 0d;
          g.Cells["rate"].Value = sp > 0 ? sp : Convert.ToDouble(r["sales_price"]);
          loaded++;
        }
      } finally {
        _loading = false;
      }
      // Nothing was left to load: the combo is cleared under _batchPicking so clearing does not
      // start another load.
      if (loaded == 0) {
        _batchPicking = true; try { _loadBatch.SelectedIndex = -1; _loadBatch.Text = string.Empty; } finally { _batchPicking = false; }
        Ui.Warn("Nothing left to bill in batch " + batch + " (all of it is sold or already on this bill).");
        return;
      }
      // Keeps an empty line at the end for the next entry.
      if (!_grid.RowIsBlank(_grid.Rows.Count - 1)) _grid.NewLine();
      Renumber();
      // The loaded rows were written under _loading, so every row and the totals are calculated
      // here.
      for (int i = 0; i < _grid.Rows.Count; i++) RecalcRow(i);
      RecalcTotals();
      _batchPicking = true;
      try { _loadBatch.SelectedIndex = -1; _loadBatch.Text = string.Empty; } finally { _batchPicking = false; }
      _lineInfo.Text = loaded + " product(s) of batch " + batch + " loaded - check the quantities and rates, remove lines not sold (Ctrl+Del), then save.";
      _lineInfo.ForeColor = Color.FromArgb(28, 41, 112);
      _grid.Focus();
    }

    RoundButton _expToggle;
    /// <summary>
    /// The caption shows the panel state and, when there are expenses, their count and sum (for
    /// example "(2: Rs " and the Ui.N sum); the width is reset to fit the new text.
    /// </summary>
    void ShowExpToggle() {
      int n = 0; double sum = 0;
      foreach (var x in Expenses()) { n++; sum += x.Amount; }
      _expToggle.Text = (_expPanel.Visible ? "Hide expenses ▴" : "Expenses ▾")
        + (n > 0 ? "  (" + n + ": Rs " + Ui.N(sum) + ")" : string.Empty);
      _expToggle.Width = _expToggle.GetPreferredSize(Size.Empty).Width;
    }

    /// <summary>
    /// Shows the customs column, makes VAT typeable, and sets the headings and the customs-from
    /// controls for import bills; it hides them all otherwise. The label is found by its "Customs"
    /// text prefix, and an empty expense line is added when import starts with none.
    /// </summary>
    void ApplyImport() {                              // "VAT (customs)" / "Value Rate" appear on import bills
      bool imp = ImportMode;
      _grid.Columns["customs"].Visible = imp;
      _grid.Columns["vat"].ReadOnly = !imp || _readOnly;
      _grid.Columns["vat"].DefaultCellStyle.BackColor = imp ? Color.White : Color.FromArgb(241, 245, 249);
      _grid.Columns["vat"].HeaderText = imp ? "VAT (customs)" : "VAT";
      _grid.Columns["rate"].HeaderText = IsSale ? "Rate" : imp ? "Value Rate (NPR)" : _billType == "V" ? "Rate (excl. VAT)" : "Rate";
      if (!imp) _expPanel.Visible = false;
      _customsFrom.Visible = imp; _expToggle.Visible = imp;
      foreach (Control c in _importBar.Controls)
        if (c is Label && ((Label)c).Text.StartsWith("Customs")) c.Visible = imp;
      if (imp && _expenseGrid.Rows.Count == 0) _expenseGrid.NewLine();
      if (imp) ShowExpToggle();
      // Recalculates because customs and the VAT override only count in import mode.
      if (!_loading) { for (int i = 0; i < _grid.Rows.Count; i++) RecalcRow(i); RecalcTotals(); }
    }

    // ===== key handling
    void OnKey(object s, KeyEventArgs e) {
      if (e.Control && e.KeyCode == Keys.S && !_readOnly) { e.SuppressKeyPress = true; Save(false); }
      else if (e.Control && e.KeyCode == Keys.P) { e.SuppressKeyPress = true; PrintThis(); }
      else if (e.KeyCode == Keys.F3 && !_readOnly) { e.SuppressKeyPress = true; NewParty(); }
      else if (e.KeyCode == Keys.F4 && !_readOnly && _grid.ContainsFocus) { e.SuppressKeyPress = true; NewProduct(); }
      else if (e.KeyCode == Keys.Escape) { e.SuppressKeyPress = true; Close(); }
      else if (e.KeyCode == Keys.Return && !_grid.ContainsFocus && !_expenseGrid.ContainsFocus && !_readOnly && !(ActiveControl is Button)) {
        e.SuppressKeyPress = true;
        // The mode is disabled for Cancelled and CashSales parties, so there is nothing to fill
        // between the party and the lines.
        if (_remarks.Focused || (_party.Focused && !_mode.Enabled)) { FocusGrid(); return; }
        SelectNextControl(ActiveControl, true, true, true, true);
        if (ActiveControl == _bank && !_bank.Enabled) SelectNextControl(ActiveControl, true, true, true, true);
        if (ActiveControl == _import || ActiveControl == _customsFrom) FocusGrid();
      }
    }

    /// <summary>
    /// Goes to the product cell of the last line, adding a line if the grid is empty; it does
    /// nothing for a Cancelled-kind bill.
    /// </summary>
    void FocusGrid() {
      if (_kind == "Cancelled") return;
      _grid.Focus();
      if (_grid.Rows.Count == 0) _grid.NewLine();
      _grid.GoTo(_grid.Rows.Count - 1, "product");
    }

    // ===== helpers
    static Label TotalRow(TableLayoutPanel t, string label, bool big) {
      var f = big ? Ui.F(14, FontStyle.Bold) : Ui.F(10);
      t.Controls.Add(new Label { Text = label, AutoSize = true, Font = f, ForeColor = big ? Ui.Text : Ui.Muted,
        Margin = new Padding(0, Ui.S(4), 0, Ui.S(1)), UseMnemonic = false });
      var v = new Label { Text = "0.00", Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleRight, Font = f, ForeColor = big ? Ui.Accent : Ui.Text };
      t.Controls.Add(v);
      return v;
    }

    /// <summary>
    /// If a saved bill's party is not among the lookup rows, it is added from PartyService.Get so
    /// the saved party can still be shown and selected. The added values must follow the table's
    /// column order: id, name, pan, party kind, address.
    /// </summary>
    void LoadParties() {
      DataTable dt = PartyService.Lookup(_type);
      if (_inv.Id > 0 && dt.Select("id=" + _inv.PartyId).Length == 0) {
        DataRow p = PartyService.Get(_inv.PartyId);
        dt.Rows.Add(_inv.PartyId, p["name"], p["pan"], p["party_kind"], p["address"]);
      }
      _party.DisplayMember = "name";
      _party.ValueMember = "id";
      _party.DataSource = dt;
    }
    /// <summary>
    /// Matches typed text to a party name, ignoring case and outside spaces; the first match wins
    /// and is applied like a user pick.
    /// </summary>
    void MatchParty() {
      if (_party.SelectedIndex >= 0 || _party.Text.Trim() == string.Empty) return;
      foreach (DataRowView v in ((DataTable)_party.DataSource).DefaultView) {
        if (string.Equals((string)v["name"], _party.Text.Trim(), StringComparison.OrdinalIgnoreCase)) {
          _party.SelectedValue = v["id"]; PartyChanged(); return;
        }
      }
    }
    /// <summary>
    /// 0 means no party is selected.
    /// </summary>
    long PartyId { get { return _party.SelectedIndex < 0 || _party.SelectedValue == null ? 0 : Convert.ToInt64(_party.SelectedValue); } }

    /// <summary>
    /// With no party it clears the info strip and resets to Normal. Otherwise it reads the party's
    /// kind, applies it and shows PAN, address and today's balance for Normal parties. A failed
    /// balance lookup shows a balance of 0.
    /// </summary>
    void PartyChanged() {
      long pid = PartyId;
      if (pid == 0) { _partyInfo.Text = string.Empty; ApplyKind("Normal"); return; }
      DataRow p = PartyService.Get(pid);
      string kind = (string)p["party_kind"];
      
      // Only a new purchase bill copies the bill type last used with this supplier; a saved bill
      // keeps its own.
      if (!IsSale && _inv.Id == 0 && !_loading) SetBillType(InvoiceService.LastBillType(pid));
      if (kind == "Cancelled" && Lines().Count > 0 && !Ui.Confirm("A bill for 'Cancelled' has zero value. Remove the entered lines?")) {
        // Refusing to drop the lines goes back to the bill's saved party (0 on a new bill).
        _party.SelectedValue = _inv.PartyId; return;
      }
      ApplyKind(kind);
      double bal = 0;
      try {
        double b;
        if (Accounting.BalancesAsOf(DateTime.Today)
          .TryGetValue(Accounting.PartyLedger(App.Db, pid), out b)) bal = b;
      } catch { }
      _partyInfo.Text = kind == "Normal"
        ? "PAN " + (p["pan"] is DBNull || (string)p["pan"] == string.Empty ? "-" : p["pan"])
          + "   ·   " + (p["address"] as string ?? "-")
          + "   ·   Balance " + Accounting.DrCr(bal)
        : (kind == "Cancelled" ? "Cancelled bill: keeps the bill number in sequence with zero value. No stock or accounting effect."
           : "Cash Sales: payment is always Cash.");
      _partyInfo.ForeColor = kind == "Cancelled" ? Ui.Danger : Ui.Muted;
    }

    // mode / lock depend on the party kind
    void ApplyKind(string kind) {
      _kind = kind;
      // Clearing the items resets the selection, so a mode is always chosen again below.
      _mode.Items.Clear();
      if (kind == "Cancelled") { _mode.Items.Add("Others"); _mode.SelectedIndex = 0; _mode.Enabled = false; ClearLines(); _grid.Enabled = false; }
      else if (kind == "CashSales") { _mode.Items.Add("Cash"); _mode.SelectedIndex = 0; _mode.Enabled = false; _grid.Enabled = !_readOnly; }
      else {
        _mode.Items.AddRange(new object[] { "Credit", "Cash", "Bank", "Cheque" });
        _mode.SelectedItem = _inv.PaymentMode == "Cash" || _inv.PaymentMode == "Bank" || _inv.PaymentMode == "Cheque" ? _inv.PaymentMode : "Credit";
        _mode.Enabled = !_readOnly; _grid.Enabled = true;
      }
      _bank.Enabled = !_readOnly && (string)_mode.SelectedItem == "Bank";
      if (_grid.Rows.Count == 0) _grid.NewLine();
      RecalcTotals();
    }

    /// <summary>
    /// After a party is created, the list is reloaded so the new party can be selected, and focus
    /// moves to the payment mode.
    /// </summary>
    void NewParty() {
      long id = Editors.Party(this, 0, IsSale ? "Customer" : "Supplier");
      if (id <= 0) return;
      LoadParties(); _party.SelectedValue = id; PartyChanged(); _mode.Focus();
    }

    /// <summary>
    /// Everything is written under _loading so cell events don't fire. A purchase bill's batch box
    /// takes the first line's batch, or the next batch name on a new bill with none. Quantities are
    /// stored in _origQty only for saved bills. Bill type, row calculation and party follow after
    /// _loading is cleared.
    /// </summary>
    void LoadInvoice() {
      _loading = true;
      _no.Text = _inv.No;
      _date.Value = _inv.Date;
      _remarks.Text = _inv.Remarks;
      _import.Checked = _inv.IsImport;
      if (!IsSale) {
        _marginBox.Text = _inv.Margin.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture);
        _supTotalBox.Text = _inv.SupplierTotal.HasValue ? _inv.SupplierTotal.Value.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture) : string.Empty;
        string savedBatch = _inv.Lines.Count > 0 ? (_inv.Lines[0].Batch ?? string.Empty) : string.Empty;
        if (_inv.Id == 0 && savedBatch == string.Empty) savedBatch = InvoiceService.NextBatchName(_inv.FyId);
        _batchBox.Text = savedBatch;
        _lastBatch = savedBatch;
      }
      if (_inv.CustomsLedgerId.HasValue) {
        foreach (Item i in _customsFrom.Items) if (i.Id == _inv.CustomsLedgerId.Value) _customsFrom.SelectedItem = i;
      }
      _grid.Rows.Clear();
      _origQty.Clear();
      foreach (InvoiceLine ln in _inv.Lines) {
        // NewLine returns the index of the row it added.
        DataGridViewRow r = _grid.Rows[_grid.NewLine()];
        r.Cells["pid"].Value = ln.ProductId.ToString();
        r.Cells["product"].Value = ln.ProductText;
        r.Cells["unit"].Value = ln.Unit;
        // Example: two saved lines of product 7 in batch "A", quantities 2 and 3, leave "7|A" = 5.
        if (_inv.Id > 0) {
          var key = ln.ProductId + "|" + (ln.Batch ?? string.Empty);
          double oq; _origQty.TryGetValue(key, out oq);
          _origQty[key] = oq + ln.Qty;
        }
          r.Cells["batch"].Value = ln.Batch;
        r.Cells["qty"].Value = ln.Qty;
        r.Cells["rate"].Value = ln.Rate;
        r.Cells["disc"].Value = ln.Discount;
        r.Cells["vatp"].Value = ln.VatRate;
        // A saved line with VAT 0 (for example on a PAN bill) falls back to the product's current
        // rate, so switching to a VAT bill can restore it.
        r.Cells["pvat"].Value = ln.VatRate > 0 ? ln.VatRate : ProductVat(ln.ProductId);
        // A saved selling price is marked as typed, so it is not replaced by a suggestion.
        if (ln.SP > 0) { r.Cells["sp"].Value = ln.SP; r.Cells["spman"].Value = "1"; }
        if (ln.Expiry.HasValue) r.Cells["expiry"].Value = NepaliDate.ToBS(ln.Expiry.Value);
          if (ln.Customs > 0) r.Cells["customs"].Value = ln.Customs;
        // The saved import VAT comes back as a typed amount, so it is not worked out again.
        if (_inv.IsImport && ln.VatOverride.HasValue) { r.Cells["vat"].Value = ln.VatOverride.Value; r.Cells["vatman"].Value = "1"; }
      }
      if (_grid.Rows.Count == 0) _grid.NewLine();

      _expenseGrid.Rows.Clear();
      foreach (ExpenseLine x in _inv.Expenses) {
        DataGridViewRow r = _expenseGrid.Rows[_expenseGrid.NewLine()];
        r.Cells["lid"].Value = x.LedgerId.ToString();
        r.Cells["ledger"].Value = x.LedgerName;
        r.Cells["amount"].Value = x.Amount;
        r.Cells["pid"].Value = x.PaidFromId.ToString();
        r.Cells["paid"].Value = x.PaidFromName;
      }

      _loading = false;
      // Called with _loading set, so SetBillType skips its own RecalcAll; the loop below
      // recalculates every row.
      if (!IsSale) { _loading = true; SetBillType(_inv.BillType); _loading = false; }
      for (int i = 0; i < _grid.Rows.Count; i++) { RecalcRow(i); UpdateAvail(i); }
      // Set before the party and mode are restored, so selecting "Cheque" below finds details
      // present and does not open the cheque dialog.
      _cheque = _inv.Cheque;
      // Setting SelectedValue in code does not raise SelectionChangeCommitted, so PartyChanged is
      // called directly. Its ApplyKind rebuilds the mode list, which is why the saved mode and
      // bank are selected again afterwards.
      if (_inv.Id > 0) {
        _party.SelectedValue = _inv.PartyId;
        PartyChanged();
        if (_mode.Items.Contains(_inv.PaymentMode)) _mode.SelectedItem = _inv.PaymentMode;
        if (_inv.BankLedgerId.HasValue)
          foreach (Item i in _bank.Items) if (i.Id == _inv.BankLedgerId.Value) _bank.SelectedItem = i;
        _cheque = _inv.Cheque;
        ShowCheque();
      }
      Renumber();
      RecalcTotals();
    }

    /// <summary>
    /// A product that cannot be found gives a rate of 0.
    /// </summary>
    static double ProductVat(long pid) { DataRow p = ProductService.Get(pid); return p == null ? 0 : Convert.ToDouble(p["vat_rate"]); }

    void ClearLines() { _loading = true; _grid.Rows.Clear(); _grid.NewLine(); _loading = false; RecalcTotals(); }

    // ===== product / batch pickers
    void PickProduct(int row, string text) {
      if (_readOnly || _kind == "Cancelled") return;
      DataRow p = Editors.PickProduct(this, text, _type);
      if (p == null) { _grid.Focus(); return; }
      SetProduct(row, p);
    }
    /// <summary>
    /// The row expects the product pick table's columns (id, Code, Product, Unit, VAT %, Sales
    /// Rate, Purchase Rate). Old VAT and selling-price markers are cleared so the new product is
    /// calculated fresh. Quantity defaults to 1 and discount to 0. The user is then left editing
    /// the quantity.
    /// </summary>
    void SetProduct(int row, DataRow p) {
      DataGridViewRow r = _grid.Rows[row];
      long pid = Convert.ToInt64(p["id"]);
      _loading = true;
      r.Cells["pid"].Value = pid.ToString();
      r.Cells["product"].Value = p["Code"] + " - " + p["Product"];
      r.Cells["unit"].Value = p["Unit"];
      r.Cells["pvat"].Value = Convert.ToDouble(p["VAT %"]);
      // && binds tighter than ||: VAT % is 0 on sales when the company isn't VAT-registered on the
      // bill date, and on PAN purchase bills.
      r.Cells["vatp"].Value = IsSale && !App.IsVat(_date.Value) || !IsSale && _billType == "P" ? 0d : Convert.ToDouble(p["VAT %"]);
      r.Cells["vatman"].Value = null;
      r.Cells["vat"].Value = null;
      r.Cells["spman"].Value = null;
      r.Cells["sp"].Value = null;
      if (IsSale) {
        r.Cells["rate"].Value = Convert.ToDouble(p["Sales Rate"]);
        AutoBatch(row, pid);
      } else {
        r.Cells["rate"].Value = Convert.ToDouble(p["Purchase Rate"]);
        // An existing batch on the row is kept; otherwise the batch box is used, then the default
        // batch for the bill date.
        if (Convert.ToString(r.Cells["batch"].Value) == string.Empty)
          r.Cells["batch"].Value = _batchBox.Text.Trim() != string.Empty ? _batchBox.Text.Trim() : InvoiceService.DefaultBatch(_date.Value);
      }
      if (EntryGrid.Num(r.Cells["qty"].Value) <= 0) r.Cells["qty"].Value = 1d;
      if (r.Cells["disc"].Value == null) r.Cells["disc"].Value = 0d;
      _loading = false;
      RecalcRow(row);
      Renumber();
      RecalcTotals();
      _grid.Focus();
      _grid.GoTo(row, "qty");
      _grid.BeginEdit(true);
    }

    // sales: choose the batch that is sold first (FIFO) and take its selling price
    void AutoBatch(int row, long pid) {
      DataGridViewRow r = _grid.Rows[row];
      foreach (DataRow b in BatchTable(pid).Rows) {
        if (Convert.ToDouble(b["Balance"]) <= 0) continue;
        r.Cells["batch"].Value = b["Batch"];
        double sp = Convert.ToDouble(b["Sell Price"]);
        if (sp > 0) r.Cells["rate"].Value = sp;
        return;
      }
      r.Cells["batch"].Value = string.Empty;          // no stock in any batch
    }

    /// <summary>
    /// Balances come from ProductService.Batches. This saved bill's own quantity for the batch is
    /// added back, with an empty batch number matched as "(none)". Quantities on other grid rows
    /// with the same product and batch are taken off. Example: balance 20, saved bill 5, another
    /// row 8 gives 17. First In shows "Opening" for dates starting "0000".
    /// </summary>
    System.Data.DataTable BatchTable(long pid) {
      var t = new System.Data.DataTable();
      t.Columns.Add("id", typeof(long)); t.Columns.Add("Batch"); t.Columns.Add("First In");
      t.Columns.Add("Balance", typeof(double)); t.Columns.Add("Sell Price", typeof(double)); t.Columns.Add("Cost", typeof(double));
      long k = 0;
      double def = Convert.ToDouble(ProductService.Get(pid)["sales_price"]);
      foreach (DataRow r in ProductService.Batches(pid).Rows) {
        string b = (string)r["Batch"];
        double bal = Convert.ToDouble(r["Balance"]);
        if (_inv.Id > 0) {
          bal += App.Db.ScalarDouble(
            "SELECT COALESCE(SUM(qty),0) FROM invoice_items WHERE invoice_id=? AND product_id=? AND COALESCE(NULLIF(batch_no,''),'(none)')=?",
            _inv.Id, pid, b);
        }
        // The current row is left out because its quantity is the one being placed.
        int cur = _grid.CurrentCell == null ? -1 : _grid.CurrentCell.RowIndex;
        for (int i = 0; i < _grid.Rows.Count; i++) {
          if (i == cur) continue;
          if (Convert.ToString(_grid.Rows[i].Cells["pid"].Value) == pid.ToString()
            && Convert.ToString(_grid.Rows[i].Cells["batch"].Value) == b)
            bal -= EntryGrid.Num(_grid.Rows[i].Cells["qty"].Value);
        }
        string first = Convert.ToString(r["First"]);
        double sp = r["SP"] is DBNull ? 0 : Convert.ToDouble(r["SP"]);
        // The batch's own selling price is used when above 0, otherwise the product's default
        // sales price.
        t.Rows.Add(++k, b, first.StartsWith("0000") ? "Opening" : NepaliDate.ToBS((object)first), bal, sp > 0 ? sp : def,
          r["Cost"] is DBNull ? 0d : Convert.ToDouble(r["Cost"]));
      }
      return t;
    }

    /// <summary>
    /// Without a product on the row, F2 on the batch opens the product picker instead. The batch
    /// picker fills from BatchTable. A chosen batch sets its selling price as the rate when above
    /// 0, and focus moves to the quantity.
    /// </summary>
    void PickBatch(int row, string text) {
      if (_readOnly || !IsSale) return;           // purchase batches are typed / auto
      var pid = Convert.ToString(_grid.Rows[row].Cells["pid"].Value);
      if (pid == string.Empty) { PickProduct(row, text); return; }
      using (var dlg = new Picker("Select Batch", delegate { return BatchTable(long.Parse(pid)); },
        new string[] { "Batch", "First In", "Balance", "Sell Price", "Cost" }, new[] { "Batch" }, text)) {
        if (dlg.ShowDialog(this) != DialogResult.OK) { _grid.Focus(); return; }
        _loading = true;
        _grid.Rows[row].Cells["batch"].Value = dlg.SelectedRow["Batch"];
        double sp = Convert.ToDouble(dlg.SelectedRow["Sell Price"]);
        if (sp > 0) _grid.Rows[row].Cells["rate"].Value = sp;
        _loading = false;
        RecalcRow(row);
        RecalcTotals();
        _grid.Focus();
        _grid.GoTo(row, "qty");
      }
    }

    /// <summary>
    /// The same ledger picker serves both columns. A pick in the ledger column fills the ledger id
    /// and name and moves to the amount; a pick in the paid-from column fills its id and name and
    /// stays there.
    /// </summary>
    void PickExpenseLedger(int row, string col, string text) {
      if (_readOnly) return;
      DataRow led = Editors.PickLedger(this, text);
      if (led == null) { _expenseGrid.Focus(); return; }
      _loading = true;
      if (col == "ledger") {
        _expenseGrid.Rows[row].Cells["lid"].Value = Convert.ToString(led["id"]);
        _expenseGrid.Rows[row].Cells["ledger"].Value = led["Ledger"];
      } else {
        _expenseGrid.Rows[row].Cells["pid"].Value = Convert.ToString(led["id"]);
        _expenseGrid.Rows[row].Cells["paid"].Value = led["Ledger"];
      }
      _loading = false;
      RecalcTotals();
      _expenseGrid.Focus();
      _expenseGrid.GoTo(row, col == "ledger" ? "amount" : "paid");
    }

    /// <summary>
    /// With no batch, the whole product stock is shown; otherwise that batch's balance, or 0 if the
    /// batch isn't found or the lookup fails. This saved bill's own quantity is added back.
    /// Example: available 3 and quantity 5 marks the cell red and bold.
    /// </summary>
    void UpdateAvail(int row) {
      if (!IsSale || row < 0 || row >= _grid.Rows.Count) return;
      DataGridViewRow r = _grid.Rows[row];
      long pid;
      if (!long.TryParse(Convert.ToString(r.Cells["pid"].Value), out pid) || pid <= 0) {
        r.Cells["avail"].Value = null; return;
      }
      string batch = Convert.ToString(r.Cells["batch"].Value);
      double avail = 0;
      try {
        if (batch == string.Empty) avail = ProductService.CurrentStock(pid);
        else {
          foreach (DataRow b in ProductService.Batches(pid).Rows)
            if ((string)b["Batch"] == batch) avail = Convert.ToDouble(b["Balance"]);
        }
      } catch { }
      // editing a saved bill: its own lines still hold stock, so add them back once
      double ownQty;
      if (_origQty.TryGetValue(pid + "|" + batch, out ownQty)) avail += ownQty;
      bool lk = _loading; _loading = true;
      r.Cells["avail"].Value = Math.Round(avail, 3);
      // The 1e-9 tolerance stops floating-point noise from flagging a quantity equal to the stock.
      bool notEnoughStock = EntryGrid.Num(r.Cells["qty"].Value) > avail + 1e-9;
      r.Cells["avail"].Style.ForeColor = notEnoughStock ? Ui.Danger : Color.FromArgb(22, 101, 52);
      r.Cells["avail"].Style.Font = notEnoughStock ? Ui.Bold : null;
      _loading = lk;
    }

    /// <summary>
    /// A product created with F4 is found again in the pick table and put on the current row, just
    /// like a picked one.
    /// </summary>
    void NewProduct() {
      long id = Editors.Product(this, 0);
      if (id <= 0 || _grid.CurrentCell == null) return;
      foreach (DataRow p in Editors.ProductPickTable().Rows)
        if ((long)p["id"] == id) { SetProduct(_grid.CurrentCell.RowIndex, p); return; }
    }

    // just-validate numeric cells - expressions like 1450/500+20 are allowed
    void ValidateCell(object s, DataGridViewCellValidatingEventArgs e) {
      string col = _grid.Columns[e.ColumnIndex].Name;
      if (col != "qty" && col != "rate" && col != "disc" && col != "vatp" && col != "sp" && col != "customs" && col != "vat") return;
      string v = Convert.ToString(e.FormattedValue).Replace(",", string.Empty).Trim();
      double d2;
      if (v != string.Empty && Calc.IsExpression(v) && _grid.ExprColumns.Contains(col)) {
        if (!Calc.TryEval(v, out d2) || d2 < 0) {
          _lineInfo.Text = "Cannot calculate '" + v + "' - use numbers with + - * / ( ) only, e.g. 1450/500+20."; _lineInfo.ForeColor = Ui.Danger; e.Cancel = true;
        }
        return;
      }
      double d;
      if (v != string.Empty && (!double.TryParse(v, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out d) || d < 0)) {
        _lineInfo.Text = "Please enter a valid positive number (or a sum like 230+500+200)."; _lineInfo.ForeColor = Ui.Danger; e.Cancel = true; return;
      }
      if (col == "vatp" && v != string.Empty && double.Parse(v, System.Globalization.CultureInfo.InvariantCulture) != 0
        && double.Parse(v, System.Globalization.CultureInfo.InvariantCulture) != 13) {
        _lineInfo.Text = "VAT % must be 13 (taxable) or 0 (exempt)."; _lineInfo.ForeColor = Ui.Danger; e.Cancel = true;
      }
    }

    /// <summary>
    /// Blank rows lose their computed cells. Other rows take taxable, VAT and total from LineOf. On
    /// editable purchase bills without a typed price, the selling price is suggested from the unit
    /// cost and the margin. Example: qty 10, taxable 1000, VAT 130 kept in cost gives a unit cost
    /// of 113.
    /// </summary>
    void RecalcRow(int i) {
      if (i < 0 || i >= _grid.Rows.Count) return;
      if (IsSale) UpdateAvail(i);
      DataGridViewRow r = _grid.Rows[i];
      bool lk = _loading; _loading = true;
      // _loading is restored before this early return, so a blank row does not leave it stuck on.
      if (Convert.ToString(r.Cells["pid"].Value) == string.Empty) { r.Cells["taxable"].Value = null; r.Cells["vat"].Value = null; r.Cells["total"].Value = null; _loading = lk; return; }
      InvoiceLine l = LineOf(r);
      r.Cells["taxable"].Value = l.Taxable;
      r.Cells["vat"].Value = l.Vat;
      r.Cells["total"].Value = l.Total;
      if (!IsSale && Convert.ToString(r.Cells["spman"].Value) != "1" && !_readOnly) {
        // VAT is added to cost only when it can't be claimed (VatInCostNow); a zero quantity gives
        // cost 0.
        double lc = l.Qty > 0 ? (l.Taxable + (VatInCostNow ? l.Vat : 0)) / l.Qty : 0;
        double sp = InvoiceService.SellPrice(lc, MarginPct);
        r.Cells["sp"].Value = sp > 0 ? (object)sp : null;
      }
      _loading = lk;
      ShowLineInfo();
    }

    /// <summary>
    /// strict throws BizException for an expiry that isn't a valid BS date; otherwise such a line
    /// comes back without expiry. On import bills, customs is read and the VAT override is either
    /// the typed amount or (taxable + customs) × VAT % / 100, rounded by App.R2. Example: taxable
    /// 1000, customs 200, 13% gives 156.
    /// </summary>
    InvoiceLine LineOf(DataGridViewRow r, bool strict = false) {
      var l = new InvoiceLine {
        ProductId = Convert.ToInt64(r.Cells["pid"].Value),
        ProductText = Convert.ToString(r.Cells["product"].Value),
        Unit = Convert.ToString(r.Cells["unit"].Value),
        Qty = EntryGrid.Num(r.Cells["qty"].Value),
        Rate = EntryGrid.Num(r.Cells["rate"].Value),
        Discount = EntryGrid.Num(r.Cells["disc"].Value),
        VatRate = EntryGrid.Num(r.Cells["vatp"].Value),
        Batch = Convert.ToString(r.Cells["batch"].Value),
        SP = IsSale ? 0 : EntryGrid.Num(r.Cells["sp"].Value)
      };
      string expTxt = Convert.ToString(r.Cells["expiry"].Value).Trim();  // purchase only
      if (!IsSale && expTxt != string.Empty) {
        DateTime ex;
        if (!NepaliDate.TryParseBS(expTxt, out ex)) {
          if (strict) throw new BizException("Expiry date '" + expTxt + "' is not a valid BS date (format 2084-03-15).");
          // This early return also skips the import fields below.
          return l;                                    // live recalc tolerates a half-typed value
        }
        l.Expiry = ex;
      }
      if (ImportMode) {
        l.Customs = EntryGrid.Num(r.Cells["customs"].Value);
        l.VatOverride = Convert.ToString(r.Cells["vatman"].Value) == "1"
          ? EntryGrid.Num(r.Cells["vat"].Value) : App.R2((l.Taxable + l.Customs) * l.VatRate / 100);
      }
      return l;
    }

    /// <summary>
    /// True for a purchase VAT bill while the company isn't VAT-registered on the bill date, so the
    /// 13% can't be claimed and is added to cost.
    /// </summary>
    bool VatInCostNow {
      get { return !IsSale && _billType == "V" && !App.IsVat(_date.Value); }
    }

    /// <summary>
    /// Uses strict parsing, so callers such as Save and the close prompt meet an invalid expiry as
    /// a BizException; blank rows are skipped.
    /// </summary>
    List<InvoiceLine> Lines() {
      var list = new List<InvoiceLine>();
      foreach (DataGridViewRow r in _grid.Rows) {
        if (Convert.ToString(r.Cells["pid"].Value) != string.Empty) list.Add(LineOf(r, true));
      }
      return list;
    }

    /// <summary>
    /// Empty unless the bill is an import. Rows with no ledger, no paid-from and a zero amount are
    /// skipped; a missing id is sent as 0.
    /// </summary>
    List<ExpenseLine> Expenses() {
      var list = new List<ExpenseLine>();
      if (!ImportMode) return list;
      foreach (DataGridViewRow r in _expenseGrid.Rows) {
        string lid = Convert.ToString(r.Cells["lid"].Value);
        string pid = Convert.ToString(r.Cells["pid"].Value);
        double amt = EntryGrid.Num(r.Cells["amount"].Value);
        if (lid == string.Empty && pid == string.Empty && amt == 0) continue;
        list.Add(new ExpenseLine { LedgerId = lid == string.Empty ? 0 : long.Parse(lid), PaidFromId = pid == string.Empty ? 0 : long.Parse(pid), Amount = amt,
          LedgerName = Convert.ToString(r.Cells["ledger"].Value), PaidFromName = Convert.ToString(r.Cells["paid"].Value) });
      }
      return list;
    }

    /// <summary>
    /// Writes 1, 2, 3… into the # column under _loading so the change handler doesn't recalculate.
    /// </summary>
    void Renumber() { bool lk = _loading; _loading = true; for (int i = 0; i < _grid.Rows.Count; i++) _grid.Rows[i].Cells["sn"].Value = (i + 1).ToString(); _loading = lk; }

    /// <summary>
    /// Builds a scratch Invoice from the current lines and expenses to get the footer figures.
    /// Lines with zero VAT count as exempt, and the taxable cell shows "taxable part / exempt
    /// part". Example: t.Taxable 1500 including a 500 zero-VAT line shows 1,000.00 / 500.00. On
    /// purchase bills it also runs the supplier check and the low-price marks.
    /// </summary>
    void RecalcTotals() {
      Invoice t = new Invoice { Lines = Lines(), Expenses = Expenses() };
      double vatExempt = 0;
      foreach (InvoiceLine ln in t.Lines) if (ln.Vat == 0) vatExempt += ln.Taxable;
      _gross.Text = Ui.N(t.Gross);
      _discount.Text = Ui.N(t.Discount);
      _taxable.Text = Ui.N(t.Taxable - vatExempt) + " / " + Ui.N(vatExempt);
      _extra.Text = Ui.N(t.Customs) + " / " + Ui.N(t.OtherExp);
      _vatAmt.Text = Ui.N(t.Vat);
      _grand.Text = "Rs " + Ui.N(t.Total);
      if (!IsSale) {
        CheckSupplierTotal(t.Total);
        MarkLowSellPrices(t);
        if (ImportMode) ShowExpToggle();
      }
      // Import bills add a split of supplier value, customs plus VAT, and other expenses; a
      // Cancelled kind with a zero total shows its note instead.
      _words.Text = t.Total > 0 ? ReportBuilder.AmountInWords(t.Total)
        + (ImportMode ? "   (supplier: Rs " + Ui.N(t.Taxable) + "; customs + VAT: Rs " + Ui.N(t.Customs + t.Vat) + "; other exp.: Rs " + Ui.N(t.OtherExp) + ")" : string.Empty)
        : (_kind == "Cancelled" ? "CANCELLED BILL - zero value" : string.Empty);
    }

    // ----- supplier bill total check (PAN / supplier's bill)
    double? SupplierTotalValue {
      get {
        var s = _supTotalBox == null ? string.Empty : _supTotalBox.Text.Replace(",", string.Empty).Trim();
        if (s == string.Empty) return null;
        double d;
        return Calc.TryEval(s, out d) && d >= 0 ? (double?)App.R2(d) : null;
      }
    }

    /// <summary>
    /// Blank input clears the mark and unreadable input shows "?". Otherwise totals within a cent
    /// match. Example: total 11,300 against "11300" matches; against 11,290 it shows a difference
    /// of Rs 10.
    /// </summary>
    void CheckSupplierTotal(double total) {
      double? st = SupplierTotalValue;
      if (st == null) { _supCheck.Text = _supTotalBox.Text.Trim() == string.Empty ? string.Empty : "?"; _supCheck.ForeColor = Ui.Muted; return; }
      double diff = App.R2(total - st.Value);
      if (Math.Abs(diff) < 0.01) { _supCheck.Text = "✔ matches"; _supCheck.ForeColor = Ui.Success; }
      else { _supCheck.Text = "✖ differs by Rs " + Ui.N(Math.Abs(diff)); _supCheck.ForeColor = Ui.Danger; }
    }

    // sell price below the per-unit cost
    void MarkLowSellPrices(Invoice tmp) {
      try { if (ImportMode) InvoiceService.AllocateExpenses(tmp); } catch { }
      int li = 0;
      foreach (DataGridViewRow r in _grid.Rows) {
        if (Convert.ToString(r.Cells["pid"].Value) == string.Empty) continue;
        if (li >= tmp.Lines.Count) break;
        InvoiceLine l = tmp.Lines[li++];
        double cpu = l.Qty > 0 ? (l.LandedCost + (VatInCostNow ? l.Vat : 0)) / l.Qty : 0;
        double sp = EntryGrid.Num(r.Cells["sp"].Value);
        bool low = sp > 0 && cpu > 0 && sp < cpu - 0.005;
        r.Cells["sp"].Style.BackColor = low ? Color.FromArgb(254, 226, 226) : Color.Empty;
        r.Cells["sp"].Style.ForeColor = low ? Ui.Danger : Color.Empty;
        r.Cells["sp"].ToolTipText = low ? "Selling price is below the cost per unit (" + Ui.N(cpu) + ")" : string.Empty;
      }
    }

    // stock of a product with this bill's other lines applied
    double StockFor(long pid, int exceptRow) {
      double s = ProductService.CurrentStock(pid);                 // includes saved version of this bill, if editing
      // if editing a saved bill, ignore its own old quantities for this product
      if (_inv.Id > 0) {
        double own = App.Db.ScalarDouble("SELECT COALESCE(SUM(qty),0) FROM invoice_items WHERE invoice_id=? AND product_id=?", _inv.Id, pid);
        s += IsSale ? own : -own;
      }
      for (int i = 0; i < _grid.Rows.Count; i++) {
        if (i == exceptRow) continue;
        if (Convert.ToString(_grid.Rows[i].Cells["pid"].Value) != pid.ToString()) continue;
        double q = EntryGrid.Num(_grid.Rows[i].Cells["qty"].Value);
        s += IsSale ? -q : q;
      }
      return s;
    }

    /// <summary>
    /// Shows the product, its stock as StockFor figures it, and, on sales, the chosen batch's
    /// balance through BatchTable, which leaves out this row. Both turn into red warnings when the
    /// quantity is too large and negative stock isn't allowed. Purchase lines show their unit cost;
    /// import lines show landed cost after expenses are spread.
    /// </summary>
    void ShowLineInfo() {
      if (_grid.CurrentCell == null) return;
      DataGridViewRow r = _grid.Rows[_grid.CurrentCell.RowIndex];
      var pid = Convert.ToString(r.Cells["pid"].Value);
      if (pid == string.Empty) { _lineInfo.Text = _readOnly ? string.Empty : "Type a product code or name in the Product column (or press F2)."; _lineInfo.ForeColor = Ui.Muted; return; }
      double stock = StockFor(long.Parse(pid), r.Index);
      double qty = EntryGrid.Num(r.Cells["qty"].Value);
      bool shortStock = IsSale && qty > stock + 1e-9 && !App.AllowNegativeStock;
      // batch balance also
      string extra = string.Empty;
      string bnow = Convert.ToString(r.Cells["batch"].Value);
      if (IsSale && bnow != string.Empty) {
        foreach (DataRow b in BatchTable(long.Parse(pid)).Rows) {
          if ((string)b["Batch"] == bnow) {
            double bbal = Convert.ToDouble(b["Balance"]);
            extra = "     Batch " + bnow + ": " + Ui.Q(bbal) + (qty > bbal + 1e-9 && !App.AllowNegativeStock ? "  (NOT ENOUGH IN THIS BATCH - press F2 on Batch)" : string.Empty);
            if (qty > bbal + 1e-9 && !App.AllowNegativeStock) shortStock = true;
          }
        }
      }
      if (ImportMode) {
        Invoice tmp = new Invoice { Lines = Lines(), Expenses = Expenses() };
        InvoiceService.AllocateExpenses(tmp);
        int li = 0;
        // Counts the product rows above the current one to find this row's position among the
        // scratch invoice's lines.
        for (int i = 0; i < _grid.CurrentCell.RowIndex; i++) if (Convert.ToString(_grid.Rows[i].Cells["pid"].Value) != string.Empty) li++;
        if (li < tmp.Lines.Count && tmp.Lines[li].Qty > 0) extra += "     Landed cost/unit: " + Ui.N(tmp.Lines[li].LandedCost / tmp.Lines[li].Qty) + " (excl. VAT)";
      } else if (!IsSale) {
        InvoiceLine ll = LineOf(r);
        if (ll.Qty > 0) {
          double cpu = (ll.Taxable + (VatInCostNow ? ll.Vat : 0)) / ll.Qty;
          extra += "     Cost/unit: Rs " + Ui.N(cpu) + (VatInCostNow ? " (VAT included - not claimable)" : _billType == "V" ? " (before VAT)" : string.Empty);
          double sp = EntryGrid.Num(r.Cells["sp"].Value);
          if (sp > 0 && sp < cpu - 0.005) extra += "     SELL PRICE BELOW COST";
        }
      }
      _lineInfo.Text = r.Cells["product"].Value + "     Stock: " + Ui.Q(stock) + " " + r.Cells["unit"].Value + extra
        + (shortStock && extra.IndexOf("NOT ENOUGH") < 0 ? "     NOT ENOUGH STOCK for " + Ui.Q(qty) : string.Empty);
      _lineInfo.ForeColor = shortStock ? Ui.Danger : Ui.Muted;
    }

    // ===== save
    void Collect() {
      MatchParty();
      _inv.PartyId = PartyId;
      _inv.No = _no.Text.Trim();
      _inv.Date = _date.Value;
      _inv.Remarks = _remarks.Text.Trim();
      _inv.FyId = App.Session.Fy.Id;
      _inv.PaymentMode = (string)_mode.SelectedItem ?? "Credit";
      _inv.BankLedgerId = _inv.PaymentMode == "Bank" && _bank.SelectedItem != null ? ((Item)_bank.SelectedItem).Id : (long?)null;
      if (_inv.PaymentMode == "Cheque" && _cheque == null) AskCheque();
      _inv.Cheque = _inv.PaymentMode == "Cheque" ? _cheque : null;
      _inv.IsImport = ImportMode;
      if (!IsSale) { _inv.BillType = _billType; _inv.Margin = MarginPct; _inv.SupplierTotal = SupplierTotalValue; }
      _inv.CustomsLedgerId = ImportMode && _customsFrom.SelectedItem != null ? ((Item)_customsFrom.SelectedItem).Id : (long?)null;
      _inv.Lines = _kind == "Cancelled" ? new List<InvoiceLine>() : Lines();
      _inv.Expenses = Expenses();
    }

    /// <summary>
    /// Pending cell edits are ended first so Collect reads what is on screen. A purchase whose
    /// total differs from the supplier's total needs a confirmation. After the edit reason is
    /// given, a failed save leaves the form open.
    /// </summary>
    void Save(bool andNew) {
      if (_grid.IsCurrentCellInEditMode) _grid.EndEdit();
      if (_expenseGrid.IsCurrentCellInEditMode) _expenseGrid.EndEdit();
      Collect();
      if (!IsSale && _inv.SupplierTotal != null && _inv.Lines.Count > 0) {
        // The total comes from a fresh Invoice of the collected lines and expenses, the same way
        // RecalcTotals gets it.
        double entered = new Invoice { Lines = _inv.Lines, Expenses = _inv.Expenses }.Total;
        if (Math.Abs(App.R2(entered - _inv.SupplierTotal.Value)) >= 0.01) {
          if (!Ui.Confirm("The grand total of this entry (Rs " + Ui.N(entered) + ") is NOT the same as the supplier's bill (Rs " + Ui.N(_inv.SupplierTotal.Value) + ").\n\nDifference: Rs " + Ui.N(Math.Abs(entered - _inv.SupplierTotal.Value))
            + (_billType == "P" ? "\n\nIs it a VAT bill? Then click 'VAT Bill' and enter the rate before VAT." : "\n\nCheck the rates (before VAT), quantities and discount.")
            + "\n\nSave anyway?")) return;
        }
      }
      if (!InvoiceEdit.AskEditReason(_inv)) return;
      if (!Ui.Try(delegate { InvoiceService.Save(_inv); })) return;

      // Save & New keeps the bill date, loads a fresh invoice and re-applies the import view. On
      // sales it refreshes the batch list, whose balances the saved bill has changed. The party is
      // then cleared and the last saved number shown in the title.
      if (andNew) {
        string savedNo = _inv.No;
        DateTime d = _inv.Date;
        _inv = NewInvoice();
        _inv.Date = d;
        LoadInvoice();
        ApplyImport();     // (expense lines are cleared in LoadInvoice)
        if (IsSale && App.BatchBilling) FillBatchList();
        _party.SelectedIndex = -1; _party.Text = string.Empty; _partyInfo.Text = string.Empty;
        ApplyKind("Normal");
        Text = "New " + (IsSale ? "Sales Bill" : "Purchase Bill") + "   [FY " + App.Session.Fy.Name + "]   - last saved: " + savedNo;
        if (!IsSale) _no.Focus(); else _party.Focus();
        return;
      }
      // Sales bills offer a print preview made from the invoice reloaded by id, so the preview
      // shows the stored bill.
      if (IsSale && Ui.Confirm("Bill " + _inv.No + " saved (Rs " + Ui.N(_inv.Total) + ").\n\nPrint it now?")) {
        Ui.Try(delegate { ReportPrinter.Preview(ReportBuilder.InvoiceDoc(InvoiceService.Load(_inv.Id))); });
      }
      // Set before closing so FormClosing doesn't ask about unsaved lines.
      _skipConfirm = true;
      DialogResult = DialogResult.OK;
      Close();
    }

    /// <summary>
    /// On editable bills it collects the screen first, so the print shows unsaved edits. A party is
    /// needed, and at least one line unless the bill is of Cancelled kind.
    /// </summary>
    void PrintThis() {
      if (!_readOnly) Collect();
      if (_inv.PartyId == 0 || (_inv.Lines.Count == 0 && _kind != "Cancelled")) { Ui.Warn("Select a party and add at least one line first."); return; }
      Ui.PrintMenu(this, delegate { return ReportBuilder.InvoiceDoc(_inv); });
    }
  }
}
