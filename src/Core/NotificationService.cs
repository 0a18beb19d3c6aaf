/*
 * Gathers what the Calendar page shows for a month and what the notification bell lists today:
 * reminders, cheque dates and the end of a cheque's six-month validity, batch expiries (when
 * expiry dates are in use) and customers over their credit limit or credit days. Everything is read
 * from the reminders, cheques, parties and invoices tables and from ProductService.ExpiryList and
 * Accounting.BalancesAsOf; nothing is written.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Zenretra.Core
{
    public static class NotificationService
    {
        /// <summary>
        /// A pending cheque whose last valid day is this close gets a warning.
        /// </summary>
        const int ValidityWarnDays = 15;
        /// <summary>
        /// Within this many days of its last valid day the warning turns to danger.
        /// </summary>
        const int ValidityDangerDays = 7;
        /// <summary>
        /// A cheque dated this close ahead shows as information.
        /// </summary>
        const int ChequeLeadDays = 3;
        /// <summary>
        /// Reminders with their party's name; the caller adds the condition and order.
        /// </summary>
        const string ReminderSql = "SELECT r.id, r.rem_date, r.kind, r.amount, r.note, r.done, p.name AS party FROM reminders r " +
            "LEFT JOIN parties p ON p.id=r.party_id WHERE ";

        /// <summary>
        /// Items dated from..to, both included: reminders (done ones too), cheque dates, the last
        /// valid day of pending cheques and, when expiry dates are in use, batch expiries.
        /// </summary>
        public static List<CalItem> Calendar(DateTime from, DateTime to)
        {
            from = from.Date; to = to.Date;
            List<CalItem> list = new List<CalItem>();
            foreach (DataRow r in App.Db.Query(ReminderSql + "r.rem_date BETWEEN ? AND ? ORDER BY r.rem_date, r.id",
                App.D(from), App.D(to)).Rows)
            {
                list.Add(new CalItem
                {
                    Date = App.ParseDate(r["rem_date"]), Kind = (string)r["kind"], RefId = (long)r["id"],
                    Done = Convert.ToInt64(r["done"]) != 0, Amount = Convert.ToDouble(r["amount"]), Text = ReminderText(r)
                });
            }
            foreach (DataRow c in App.Db.Query(
                "SELECT c.id, c.direction, c.cheque_no, c.cheque_date, c.amount, c.status, l.name AS party FROM cheques c " +
                "JOIN ledgers l ON l.id=c.party_ledger_id WHERE c.cheque_date BETWEEN ? AND ? ORDER BY c.cheque_date, c.id",
                App.D(from), App.D(to)).Rows)
            {
                list.Add(new CalItem
                {
                    Date = App.ParseDate(c["cheque_date"]), Kind = (string)c["direction"] == "R" ? "Cheque In" : "Cheque Out",
                    RefId = (long)c["id"], Done = (string)c["status"] != "Pending", Amount = Convert.ToDouble(c["amount"]), Text = ChequeText(c)
                });
            }
            foreach (DataRow c in ChequeService.Pending().Rows)
            {
                DateTime until = ChequeService.ValidUntil(App.ParseDate(c["cheque_date"]));
                if (until < from || until > to) continue;
                list.Add(new CalItem
                {
                    Date = until, Kind = "Cheque Expiry", RefId = (long)c["id"], Amount = Convert.ToDouble(c["amount"]),
                    Text = ChequeText(c) + " - last valid day"
                });
            }
            if (App.UseExpiry)
            {
                foreach (DataRow e in ProductService.ExpiryList().Rows)
                {
                    DateTime exp = ((DateTime)e["Expiry"]).Date;
                    if (exp < from || exp > to) continue;
                    list.Add(new CalItem
                    {
                        Date = exp, Kind = "Expiry", RefId = (long)e["pid"], Amount = 0,
                        Text = "Expiry: " + ExpiryName(e)
                    });
                }
            }
            return list;
        }

        /// <summary>
        /// Today's notices, most urgent first: pending cheques, batch expiries, customers over
        /// their credit terms and, when the calendar is in use, open reminders due soon.
        /// </summary>
        public static List<Notice> All(DateTime today)
        {
            today = today.Date;
            // Each notice is kept with a date so notices of one level are listed oldest first.
            List<KeyValuePair<Notice, DateTime>> found = new List<KeyValuePair<Notice, DateTime>>();
            Action<int, string, string, string, long, DateTime> add = (level, title, detail, kind, refId, date) =>
                found.Add(new KeyValuePair<Notice, DateTime>(new Notice { Level = level, Title = title, Detail = detail, Kind = kind, RefId = refId }, date));

            // ---- cheques
            foreach (DataRow c in ChequeService.Pending().Rows)
            {
                DateTime date = App.ParseDate(c["cheque_date"]), until = ChequeService.ValidUntil(date);
                bool rec = (string)c["direction"] == "R";
                string what = ChequeText(c) + ", Rs " + N(Convert.ToDouble(c["amount"])) + ", dated " + NepaliDate.ToBS(date) + " BS";
                if (until < today)
                    add(2, "Cheque expired", what + " - not valid after 6 months (" + NepaliDate.ToBS(until) + " BS)", "Cheque", (long)c["id"], until);
                else if (until <= today.AddDays(ValidityWarnDays))
                    add(until <= today.AddDays(ValidityDangerDays) ? 2 : 1, "Cheque validity ends " + NepaliDate.ToBS(until) + " BS",
                        what + (rec ? " - deposit it before then" : " - it may still be presented"), "Cheque", (long)c["id"], until);
                else if (date <= today)
                    add(1, rec ? "Cheque to deposit" : "Issued cheque may be presented",
                        what + (rec ? string.Empty : " - keep funds in the bank"), "Cheque", (long)c["id"], date);
                else if (date <= today.AddDays(ChequeLeadDays))
                    add(0, rec ? "Cheque to deposit soon" : "Issued cheque due soon", what, "Cheque", (long)c["id"], date);
            }

            // ---- expiry: one summary per level
            if (App.UseExpiry)
            {
                DateTime alert = today.AddDays(App.ExpiryAlertDays);
                List<string> expired = new List<string>(), soon = new List<string>();
                DateTime firstExpired = DateTime.MaxValue, firstSoon = DateTime.MaxValue;
                foreach (DataRow e in ProductService.ExpiryList().Rows)
                {
                    DateTime exp = ((DateTime)e["Expiry"]).Date;
                    string name = ExpiryName(e);
                    if (exp < today) { expired.Add(name); if (exp < firstExpired) firstExpired = exp; }
                    else if (exp <= alert) { soon.Add(name); if (exp < firstSoon) firstSoon = exp; }
                }
                if (expired.Count > 0)
                    add(2, expired.Count + (expired.Count == 1 ? " batch has" : " batches have") + " expired", Names(expired), "Expiry", 0, firstExpired);
                if (soon.Count > 0)
                    add(1, soon.Count + (soon.Count == 1 ? " batch expires" : " batches expire") + " within " + App.ExpiryAlertDays + " days", Names(soon), "Expiry", 0, firstSoon);
            }

            // ---- debtors: over the credit limit, or bills older than the credit days
            DataTable parties = App.Db.Query(
                "SELECT p.id, p.name, p.credit_days, p.credit_limit, l.id AS ledger_id FROM parties p JOIN ledgers l ON l.party_id=p.id " +
                "WHERE p.party_kind='Normal' AND p.active=1 AND p.party_type IN ('Customer','Both') AND (p.credit_days>0 OR p.credit_limit>0) ORDER BY p.name");
            if (parties.Rows.Count > 0)
            {
                Dictionary<long, double> bal = Accounting.BalancesAsOf(today);
                foreach (DataRow p in parties.Rows)
                {
                    double b;
                    if (!bal.TryGetValue((long)p["ledger_id"], out b) || b <= 0.005) continue;
                    long days = Convert.ToInt64(p["credit_days"]);
                    double limit = Convert.ToDouble(p["credit_limit"]);
                    string over = null, late = null;
                    if (limit > 0 && b > limit + 0.005)
                        over = "owes Rs " + N(b) + ", above the credit limit of Rs " + N(limit);
                    if (days > 0)
                    {
                        // FIFO: payments settle the oldest bills first, so what is owed beyond the
                        // bills of the last credit_days days is overdue.
                        double recent = App.Db.ScalarDouble(
                            "SELECT COALESCE(SUM(grand_total),0) FROM invoices WHERE party_id=? AND inv_type='S' AND cancelled=0 AND inv_date>?",
                            (long)p["id"], App.D(today.AddDays(-days)));
                        double overdue = App.R2(b - recent);
                        if (overdue > 0.005) late = "Rs " + N(overdue) + " is older than " + days + " credit days";
                    }
                    if (over == null && late == null) continue;
                    add(1, (string)p["name"] + (over != null && late != null ? " - over limit and overdue" : over != null ? " - over credit limit" : " - bills overdue"),
                        over != null && late != null ? over + "; " + late : over ?? late, "Debtor", (long)p["id"], today);
                }
            }

            // ---- reminders, only while the calendar (where they are marked done) is in use
            if (App.UseCalendar)
            {
                foreach (DataRow r in App.Db.Query(ReminderSql + "r.done=0 AND r.rem_date<=? ORDER BY r.rem_date, r.id",
                    App.D(today.AddDays(ReminderService.LeadDays))).Rows)
                {
                    DateTime d = App.ParseDate(r["rem_date"]);
                    double amt = Convert.ToDouble(r["amount"]);
                    string when = d < today ? "overdue since " + NepaliDate.ToBS(d) + " BS" : d == today ? "today" : "on " + NepaliDate.ToBS(d) + " BS";
                    add(d < today ? 2 : d == today ? 1 : 0, (string)r["kind"] + " - " + when,
                        ReminderText(r) + (amt > 0 ? ", Rs " + N(amt) : string.Empty), "Reminder", (long)r["id"], d);
                }
            }

            return found.OrderByDescending(x => x.Key.Level).ThenBy(x => x.Value).Select(x => x.Key).ToList();
        }

        /// <summary>
        /// Party name and note joined, or the kind when both are blank.
        /// </summary>
        static string ReminderText(DataRow r)
        {
            string party = r["party"] is DBNull ? string.Empty : (string)r["party"];
            string note = Convert.ToString(r["note"]).Trim();
            string s = party + (party != string.Empty && note != string.Empty ? ": " : string.Empty) + note;
            return s == string.Empty ? (string)r["kind"] : s;
        }

        static string ChequeText(DataRow c)
        {
            string no = Convert.ToString(c["cheque_no"]);
            return "Cheque " + (no == string.Empty ? string.Empty : no + " ") + ((string)c["direction"] == "R" ? "from " : "to ") + c["party"];
        }

        /// <summary>
        /// Product name, with the batch in brackets when it has one.
        /// </summary>
        static string ExpiryName(DataRow e)
        {
            string batch = Convert.ToString(e["Batch"]);
            return Convert.ToString(e["Product"]) + (batch == string.Empty ? string.Empty : " (" + batch + ")");
        }

        static string N(double v) { return v.ToString("#,##0.00", System.Globalization.CultureInfo.InvariantCulture); }

        /// <summary>
        /// Up to three names, then a count of the rest.
        /// </summary>
        static string Names(List<string> names)
        {
            string s = string.Join(", ", names.Take(3).ToArray());
            return names.Count > 3 ? s + " and " + (names.Count - 3) + " more" : s;
        }
    }
}
