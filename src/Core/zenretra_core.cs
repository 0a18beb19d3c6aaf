/*
 * Holds the bookkeeping model objects: ledgers with their group, report placement and opening
 * balance, and vouchers holding Dr/Cr lines with optional cheque details. Ledger flags come from
 * exact, case-sensitive comparisons of string codes. Voucher totals are summed from the lines each
 * time they are read.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Security.Cryptography;

namespace Zenretra.Core
{
    // ---------------------------------------------------------------
    //  Model classes
    // ---------------------------------------------------------------

    /// <summary>
    /// A ledger in the chart of accounts. `Report` assigns it to Trading A/c (TR),
    /// Profit &amp; Loss (PL) or Balance Sheet (BS). `GroupKey` identifies the ledger's group,
    /// `SystemKey` identifies seeded special ledgers.
    /// </summary>
    public class LedgerInfo
    {
        public long Id, GroupId, TopGroupId;
        public long? PartyId;
        public string Name, GroupName, TopGroupName;
        public string Nature, Report, GroupKey, SystemKey;
        public int GroupSort, TopSort;
        public double OpeningNetDr;

        /// <summary>
        /// True only when Report is exactly "BS", so "bs" or null gives false.
        /// </summary>
        public bool IsBS { get { return Report == "BS"; } }
        public bool IsCashBank { get { return GroupKey == "CASHG" || GroupKey == "BANKG"; } }
        /// <summary>
        /// Extends IsCashBank with the two cheque ledgers picked out by SystemKey, so a ledger in
        /// any group counts when its SystemKey is CHQ_HAND or CHQ_ISSUED.
        /// </summary>
        public bool IsMoney { get { return IsCashBank || SystemKey == "CHQ_HAND" || SystemKey == "CHQ_ISSUED"; } }
    }

    /// <summary>One debit-or-credit line of a voucher. Exactly one of Dr/Cr is normally non-zero.</summary>
    public class VoucherLine
    {
        public long LedgerId;
        public string LedgerName;
        public double Dr, Cr;
        public string Narration;
    }

    /// <summary>An accounting voucher: header + its Dr/Cr lines.</summary>
    public class Voucher
    {
        public long Id, FyId;
        /// <summary>
        /// Defaults to "JV", so a new voucher shows as Journal through TypeName.
        /// </summary>
        public string Type = "JV", No;
        public DateTime Date = DateTime.Today;
        public string Narration;
        public long? InvoiceId, CancelOf;
        /// <summary>
        /// Starts as an empty list, so the totals work before any line is added; an empty list sums
        /// to zero.
        /// </summary>
        public List<VoucherLine> Lines = new List<VoucherLine>();
        public string CreatedAt;
        public bool IsOpening;
        /// <summary>Cheque details. Null for ordinary vouchers.</summary>
        public ChequeDetail Cheque;
        /// <summary>True for direct cheque-book entries.</summary>
        public bool IsChequeEntry;

        /// <summary>
        /// Sums every line's Dr on each read and passes the result through App.R2; nothing is
        /// cached.
        /// </summary>
        public double TotalDr { get { return App.R2(Lines.Sum(l => l.Dr)); } }
        public double TotalCr { get { return App.R2(Lines.Sum(l => l.Cr)); } }

        /// <summary>Readable name for a voucher type code (used in reports/grid).</summary>
        public static string TypeName(string t)
        {
            switch (t)
            {
                case "JV": return "Journal";
                case "RV": return "Receipt";
                case "PV": return "Payment";
                case "CV": return "Contra";
                case "SV": return "Sales";
                case "PU": return "Purchase";
                case "SR": return "Sales Return";
                case "PR": return "Purchase Return";
                // Unknown codes come back unchanged, and null returns null.
                default: return t;
            }
        }
    }
}
