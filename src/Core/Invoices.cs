/*
 * Holds an invoice in memory: its header fields, product lines and purchase-side expense lines.
 * Each line rounds with App.R2 at every step. Example: Qty 3 at Rate 10.5 gives Amount 31.5.
 * Discount 1.5 gives Taxable 30, 5% VAT gives 1.5, and Customs 2 gives Total 33.5. Invoice totals
 * add up the already rounded line values and round again, so they can differ slightly from
 * rounding the raw sums.
 */
using System;
using System.Collections.Generic;

namespace Zenretra.Core
{
    public class InvoiceLine
    {
        public long ProductId;
        public string ProductText;
        public string Unit;
        public string Batch = "";
        public double Qty, Rate, Discount, VatRate, SP, Customs, AllocExp;
        public double? VatOverride;
        public DateTime? Expiry;
        public long? RefItemId; // for returns: the sales/purchase invoice line being returned

        public double Amount { get { return App.R2(Qty * Rate); } }
        public double Taxable { get { return App.R2(Amount - Discount); } }
        /// <summary>
        /// A VAT override replaces the rate-based amount but is still rounded.
        /// </summary>
        public double Vat { get { return VatOverride.HasValue ? App.R2(VatOverride.Value) : App.R2(Taxable * VatRate / 100.0); } }
        /// <summary>
        /// Allocated expense is left out of Total but counted in LandedCost, and VAT is left out of
        /// LandedCost.
        /// </summary>
        public double Total { get { return App.R2(Taxable + Customs + Vat); } }
        public double LandedCost { get { return App.R2(Taxable + Customs + AllocExp); } }
    }

    public class ExpenseLine
    {
        // Purchase-side cost line ("Other Expenses"): the ledger charged and the ledger it is paid from.
        public long LedgerId, PaidFromId;
        public string LedgerName, PaidFromName;
        public double Amount;
    }

    public class Invoice
    {
        public long Id;
        public string Type;                          // S, P, SR, PR
        public string BillType = "V";
        public long? RefInvoiceId;                  // for returns: the sales/purchase invoice being returned
        public double Margin;
        public double? SupplierTotal;                 // purchase invoices only: supplier's own invoice total
        public bool VatInCost;                           // purchase invoices only: include input VAT in landed cost
        public long FyId;
        public string No;
        public DateTime Date = DateTime.Today;
        public long PartyId;
        public string PaymentMode = "Credit";
        public string Remarks;
        public long? BankLedgerId;
        public bool IsImport;
        public long? CustomsLedgerId;
        public List<ExpenseLine> Expenses = new List<ExpenseLine>();
        public List<InvoiceLine> Lines = new List<InvoiceLine>();

        public double Customs { get { double s = 0; foreach (var l in Lines) s += l.Customs; return App.R2(s); } }  // total — sums each line's own Customs amount
        /// <summary>
        /// Expense lines are kept apart from the product lines and are not part of Total below.
        /// </summary>
        public double OtherExp { get { double s = 0; foreach (var e in Expenses) s += e.Amount; return App.R2(s); } }
        public double Gross { get { double s = 0; foreach (var l in Lines) s += l.Amount; return App.R2(s); } }
        public double Discount { get { double s = 0; foreach (var l in Lines) s += l.Discount; return App.R2(s); } }
        public double Taxable { get { double s = 0; foreach (var l in Lines) s += l.Taxable; return App.R2(s); } }
        public double Vat { get { double s = 0; foreach (var l in Lines) s += l.Vat; return App.R2(s); } }
        /// <summary>
        /// Sum of the line totals, which is taxable plus customs plus VAT; discounts are already
        /// taken out at line level.
        /// </summary>
        public double Total { get { double s = 0; foreach (var l in Lines) s += l.Total; return App.R2(s); } }
        public ChequeDetail Cheque;
        public bool Cancelled;
        public string CancelReason, CancelledBy, CancelledAt, CreatedAt;
        public int PrintCount;
        public string EditReason;

        public string TypeName { get { return InvoiceService.TypeName(Type); } }
        /// <summary>
        /// Only SR and PR count as returns, matching the types that use RefInvoiceId and RefItemId.
        /// </summary>
        public bool IsReturn { get { return Type == "SR" || Type == "PR"; } }
    }
}
