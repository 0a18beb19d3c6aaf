/*
 * Defines ReportFilters as a bit-flag enum, so its power-of-two values combine with bitwise OR into option
 * sets.
 */
using System;
using System.Windows.Forms;
using Zenretra.Core;

namespace Zenretra.UI
{
    [Flags]
    public enum ReportFilters
    {
        None = 0, Range = 1, AsOn = 2, Customer = 4, Supplier = 8, AnyParty = 16, Ledger = 32,
        Category = 64, Search = 128, Threshold = 256, PartyRequired = 512, Product = 1024,
    }
}
