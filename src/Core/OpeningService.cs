/*
 * The opening balances' draft and finalisation. A draft is kept in opening_drafts (kind 'L' per
 * ledger with its net debit, 'P' per product with quantity and rate) and posts nothing. Finalize
 * takes the draft, or the stored value where the draft has none, checks that debit plus opening
 * stock equals credit, copies the figures into the ledgers, parties and products, clears the draft
 * and sets the setting opening_final. While it is set, opening figures cannot be changed until the
 * main user unlocks them.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;

namespace Zenretra.Core
{
    public static class OpeningService
    {
        public static bool IsFinal { get { return App.Setting("opening_final", "0") == "1"; } }

        public static bool HasDraft { get { return App.Db.ScalarLong("SELECT COUNT(*) FROM opening_drafts") > 0; } }

        public static void EnsureNotFinal()
        {
            if (IsFinal) throw new BizException("Opening balances are finalized. The Admin can correct them in Opening Balances (Unlock, edit, Finalize).");
        }

        /// <summary>Ledger id to net debit (credit negative) of the saved draft.</summary>
        public static Dictionary<long, double> DraftLedgers()
        {
            Dictionary<long, double> d = new Dictionary<long, double>();
            foreach (DataRow r in App.Db.Query("SELECT ref_id, amount FROM opening_drafts WHERE kind='L'").Rows)
                d[(long)r["ref_id"]] = Convert.ToDouble(r["amount"]);
            return d;
        }

        /// <summary>Product id to {qty, rate} of the saved draft.</summary>
        public static Dictionary<long, double[]> DraftStock()
        {
            Dictionary<long, double[]> d = new Dictionary<long, double[]>();
            foreach (DataRow r in App.Db.Query("SELECT ref_id, qty, rate FROM opening_drafts WHERE kind='P'").Rows)
                d[(long)r["ref_id"]] = new[] { Convert.ToDouble(r["qty"]), Convert.ToDouble(r["rate"]) };
            return d;
        }

        /// <summary>Replaces the draft with these figures. Nothing is posted.</summary>
        public static void SaveDraft(Dictionary<long, double> ledgers, Dictionary<long, double[]> stock)
        {
            License.EnsureWritable();
            Perm.Require("masters", "enter opening balances");
            EnsureNotFinal();
            foreach (double[] v in stock.Values)
                if (v[0] < 0 || v[1] < 0) throw new BizException("Opening quantity and rate cannot be negative.");
            long stockOb = Accounting.LedgerByKey(App.Db, "STOCK_OB");
            App.Db.InTransaction(delegate
            {
                App.Db.Exec("DELETE FROM opening_drafts");
                foreach (KeyValuePair<long, double> kv in ledgers)
                    if (kv.Key != stockOb)
                        App.Db.Exec("INSERT INTO opening_drafts(kind,ref_id,amount) VALUES('L',?,?)", kv.Key, App.R2(kv.Value));
                foreach (KeyValuePair<long, double[]> kv in stock)
                    App.Db.Exec("INSERT INTO opening_drafts(kind,ref_id,amount,qty,rate) VALUES('P',?,?,?,?)",
                        kv.Key, App.R2(kv.Value[0] * kv.Value[1]), kv.Value[0], kv.Value[1]);
            });
        }

        /// <summary>Posts the opening balances and locks them, when debit + opening stock = credit.</summary>
        public static string Finalize()
        {
            License.EnsureWritable();
            UserService.RequireMain();
            if (IsFinal) throw new BizException("Opening balances are already finalized.");
            Dictionary<long, double> draftL = DraftLedgers();
            Dictionary<long, double[]> draftP = DraftStock();

            // the same ledgers and products the Opening Balances page lists
            Dictionary<long, double> led = new Dictionary<long, double>();
            double dr = 0, cr = 0, st = 0;
            foreach (LedgerInfo l in Accounting.Ledgers(false))
            {
                if (!l.IsBS || l.SystemKey == "STOCK_OB" || l.SystemKey == "RETAINED") continue;
                double net;
                if (!draftL.TryGetValue(l.Id, out net)) net = l.OpeningNetDr;
                net = App.R2(net);
                led[l.Id] = net;
                if (net > 0) dr += net; else cr -= net;
            }
            Dictionary<long, double[]> stk = new Dictionary<long, double[]>();
            foreach (DataRow r in App.Db.Query("SELECT id, opening_stock, opening_rate FROM products WHERE active=1").Rows)
            {
                double[] v;
                if (!draftP.TryGetValue((long)r["id"], out v)) v = new[] { Convert.ToDouble(r["opening_stock"]), Convert.ToDouble(r["opening_rate"]) };
                stk[(long)r["id"]] = v;
                st += App.R2(v[0] * v[1]);
            }
            double diff = App.R2(dr + st - cr);
            string totals = "Debit " + N(dr) + ", Credit " + N(cr) + ", Opening stock " + N(st);
            if (Math.Abs(diff) >= 0.005)
                throw new BizException("The opening balances do not tally: debit + opening stock must equal credit.\n" + totals +
                    ". Difference " + N(Math.Abs(diff)) + (diff > 0 ? " (more debit - add capital/credit)." : " (more credit)."));

            App.Db.InTransaction(delegate
            {
                foreach (KeyValuePair<long, double> kv in led) Accounting.SaveOpeningBalance(kv.Key, kv.Value);
                foreach (KeyValuePair<long, double[]> kv in stk) Accounting.SaveOpeningStock(kv.Key, kv.Value[0], kv.Value[1]);
                App.Db.Exec("DELETE FROM opening_drafts");
                App.SetSetting("opening_final", "1");
                Accounting.AfterOpeningChange();
                Audit.Log("Change", "FINALIZE", "Opening balances", null, string.Empty, "Opening balances posted and locked. " + totals);
            });
            return "Opening balances posted and locked.\n" + totals + ".";
        }

        /// <summary>Lets the main user correct finalized balances; the posted figures stay until
        /// the next Finalize.</summary>
        public static void Unlock()
        {
            License.EnsureWritable();
            UserService.RequireMain();
            if (!IsFinal) return;
            App.Db.InTransaction(delegate
            {
                App.SetSetting("opening_final", "0");
                Audit.Log("Change", "UNLOCK", "Opening balances", null, string.Empty, "Opening balances unlocked for correction. The posted figures stay until they are finalized again.");
            });
        }

        static string N(double v) { return v.ToString("#,##0.00", CultureInfo.InvariantCulture); }
    }
}
