/*
 * Keeps the back-office rules for company settings, users, fiscal years and parties, all through
 * the shared App.Db connection. App reads and writes key/value settings, and every other service
 * reads them for tax regime, lock date and printing options. Most changing calls check writability
 * and permission first, then validate, and only then write. After the write they log to Audit,
 * often inside Db.InTransaction so that linked rows and ledger postings are written together.
 * Fiscal-year checks (EnsureOpen) combine the year's own dates and closed flag with the
 * App.LockDate setting. Dates are stored as ISO yyyy-MM-dd text, so string comparison in SQL
 * follows calendar order.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Zenretra.Core {
    // ====================== Configuration ======================
    public static class App
    {
        /// <summary>
        /// The one connection every service in this file uses. Open replaces it and Close disposes
        /// and nulls it, so any call between Close and Open has no database to reach.
        /// </summary>
        public static Db Db;
        /// <summary>
        /// The signed-in user, null before login. SetSetting skips logging when it is null, and
        /// RequireMain lets the action through when it is null.
        /// </summary>
        public static Session Session;
        public static string Setting(string key, string def = "")
        {
            // Returns def when Scalar gives null, otherwise the stored value as text, so an empty
            // stored value comes back as an empty string rather than def.
            object v = Db.Scalar("SELECT value FROM settings WHERE key=?", key);
            return v == null ? def : v.ToString();
        }
        public static void SetSetting(string key, string value)
        {
            // change log: record only real changes, and only once signed in
            string before = Convert.ToString(Db.Scalar("SELECT value FROM settings WHERE key=?", key) ?? string.Empty);
            Db.Exec("INSERT INTO settings(key,value) VALUES(?,?) ON CONFLICT(key) DO UPDATE SET value=excluded.value", key, value);
            // A change is logged only when the value really differs, someone is signed in and the
            // key is not bookkeeping. For example, company_name going from "" to "Shop" logs
            // "company_name: (blank) -> Shop".
            if (before != (value ?? string.Empty) && Session != null && !NotLogged(key))
                Audit.Log("Change", "EDIT", "Settings", null, key,
                    key + ": " + (before == string.Empty ? "(blank)" : before) + " -> " + (string.IsNullOrEmpty(value) ? "(blank)" : value));
        }
        // internal bookkeeping, next-number counters, lock bookkeeping - never logged
        static bool NotLogged(string key)
        {
            // Exact keys plus whole prefix families: any key starting with last_, notice, dismiss
            // or seen_ is skipped. So a key such as "last_bill_no" never reaches the change log.
            return key == "schema_version" || key == "current_fy_id" || key == "app_version"
                || key == "trial_owner" || key == "audit_started"
                || key.StartsWith("last_") || key.StartsWith("notice") || key.StartsWith("dismiss")
                || key.StartsWith("seen_");
        }
        public static bool AllowNegativeStock { get { return Setting("allow_negative_stock", "0") == "1"; } }
        public static string CompanyName { get { return Setting("company_name", "My Company"); } }
        public static string CompanyAddress { get { return Setting("company_address", ""); } }
        public static string CompanyPan { get { return Setting("company_pan", ""); } }
        public static string CompanyPhone { get { return Setting("company_phone", ""); } }
        public static string CompanyMobile { get { return Setting("company_mobile", ""); } }

        // Printing options (all default OFF; batch is the exception, which defaults ON)
        public static bool Opt(string key) { return Setting(key, "0") == "1"; }
        public static bool PrintContact { get { return Opt("print_contact"); } }
        public static bool PrintHsCode { get { return Opt("print_hs_code"); } }
        /// <summary>
        /// Unlike Opt, the default here is "1", so a company that never saved this option still
        /// prints batches until "0" or any other value is stored.
        /// </summary>
        public static bool PrintBatch { get { return Setting("print_batch", "1") == "1"; } }
        public static bool UseExpiry { get { return Opt("use_expiry"); } }
        // Nepali (BS) calendar, switched on in Settings (default off).
        public static bool UseCalendar { get { return Opt("use_calendar"); } }
        // Bookkeeping lock: entries on/before this date are locked. Blank = nothing locked.
        public static DateTime? LockDate
        {
            get
            {
                string s = Setting("lock_date", string.Empty);
                DateTime d;
                // Only an exact yyyy-MM-dd value parses, read as a culture-free date. A blank or
                // malformed setting gives null, which EnsureOpen treats as no lock at all.
                return DateTime.TryParseExact(s, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture,
                    System.Globalization.DateTimeStyles.None, out d) ? (DateTime?)d : null;
            }
        }

        /// <summary>Company is not VAT registered. PAN-only: bills show no
        /// VAT line at all and nothing is counted VATable - IRD does not allow charging VAT
        /// without registration.</summary>
        public static bool PanOnlyCompany { get { return Setting("tax_regime", "VAT") == "PAN"; } }
        /// <summary>Date a PAN company registered for VAT (null = not set)</summary>
        public static DateTime? VatFrom
        {
            // A blank setting means no registration date. Any other text goes through ParseDate,
            // which throws if it is not yyyy-MM-dd.
            get { string s = Setting("vat_reg_date", string.Empty); return s == string.Empty ? (DateTime?)null : ParseDate(s); }
        }
        /// <summary>Is VAT being charged on bills dated this day? (a PAN company converts once -
        /// bills stay PAN-only before that date)</summary>
        public static bool IsVat(DateTime date)
        {
            // PAN companies never charge VAT. A VAT company with no vat_reg_date charges on every
            // date. A converted company charges from vat_reg_date on, so a bill dated the day
            // before that date gets false.
            return !PanOnlyCompany && (VatFrom == null || date >= VatFrom.Value);
        }
        /// <summary>Is VAT being charged on bills dated today?</summary>
        public static bool VatNow { get { return IsVat(DateTime.Today); } }
        /// <summary>The company's standard margin % for products nobody marked.</summary>
        public static double DefaultMargin
        {
            get
            {
                double v;
                // The value is parsed with the invariant culture, so "12.5" works whatever the
                // Windows locale. An unparseable or negative margin falls back to 0.
                return double.TryParse(Setting("default_margin", "0"), System.Globalization.NumberStyles.Float,
                    System.Globalization.CultureInfo.InvariantCulture, out v) && v >= 0 ? v : 0;
            }
        }
        /// <summary>Batch billing bar on the bill screen (on by default).</summary>
        public static bool BatchBilling { get { return Setting("batch_bar", "1") == "1"; } }

        /// <summary>PAN company -> VAT registered, in one safe step: verify the
        /// admin password, stamp the registration date (bills from that date charge VAT; older
        /// ones stay exactly as printed). Old bills are NEVER changed.</summary>
        public static void ConvertToVat(DateTime from, string adminPassword, bool set13OnProducts)
        {
            // Every check runs before anything is written: writable licence, Admin role, still
            // PAN-only, the re-typed password, and an open fiscal year containing the start date.
            // Any one of them throwing leaves the company unchanged.
            License.EnsureWritable();
            UserService.RequireMain();
            if (!PanOnlyCompany) throw new BizException("This company is already VAT registered.");
            // password re-type: the signed-in user must prove who they are
            DataTable me = Db.Query("SELECT salt, password_hash FROM users WHERE id=?", Session.UserId);
            // The password is checked against the session user's own salt and hash. A missing user
            // row fails the same way as a wrong password, and a null password is tried as empty
            // text.
            if (me.Rows.Count == 0 || !Security.Verify(adminPassword ?? string.Empty, (string)me.Rows[0]["salt"], (string)me.Rows[0]["password_hash"]))
                throw new BizException("The password is not correct. Nothing was changed.");
            // The start date must fall inside the session's current fiscal year, that year must be
            // open, and the date must be after the lock date. Otherwise the conversion is refused.
            FiscalYearService.EnsureOpen(Session.Fy.Id, from);  // no invoice dates in a closed year
            // The history entry, both settings and the optional product update all run inside one
            // Db.InTransaction call.
            Db.InTransaction(delegate
            {
                // written into the history BEFORE the company becomes VAT, so the old bills
                // (exempt) and the new ones (at 13%) are both explained
                Audit.Log("Change", "VAT REGISTRATION", "Company", null, CompanyName,
                    "Changed from PAN only to VAT registered from " + NepaliDate.ToBS(from) + " BS");
                // tax_regime and vat_reg_date are not in NotLogged, so SetSetting also writes its
                // own change-log line for each, next to the summary entry above.
                SetSetting("tax_regime", "VAT");
                SetSetting("vat_reg_date", D(from));
                // Only products at exactly 0 move to 13. Products already carrying any other rate
                // keep it.
                if (set13OnProducts)   // optional: products at 0% VAT move to 13%
                    Db.Exec("UPDATE products SET vat_rate=13 WHERE vat_rate=0");
            });
        }
        /// <summary>
        /// A non-numeric, zero or negative setting gives 30 days.
        /// </summary>
        public static int ExpiryAlertDays { get { int n; return int.TryParse(Setting("expiry_alert_days", "30"), out n) && n > 0 ? n : 30; } }
        public static string ContactLine
        {
            get
            {
                // Phone and mobile are joined with three spaces only when both are present. Both
                // set gives "Tel: X   Mobile: Y", mobile alone gives "Mobile: Y", and an empty
                // string comes back when printing is off or both are blank.
                if (!PrintContact) return string.Empty;
                string s = CompanyPhone != string.Empty ? "Tel: " + CompanyPhone : string.Empty;
                if (CompanyMobile != string.Empty) s += (s != string.Empty ? "   " : string.Empty) + "Mobile: " + CompanyMobile;
                return s;
            }
        }

        public static void Open(string root)
        {
            // Close runs first, so the previous company's connection is disposed before the new
            // root and database file are set.
            Close();
            DataPaths.Root = root;
            Db = new Db(DataPaths.DbFileFor(root), false);
        }
        public static void Close()
        {
            if (Db != null) { Db.Dispose(); Db = null; }
            License.CompanyOk = true; // assume valid until checked by next login
        }

        // ISO date helpers
        public static string D(DateTime d) { return d.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture); }
        /// <summary>
        /// Throws on anything not in exact yyyy-MM-dd form. Callers feed it values written by D.
        /// </summary>
        public static DateTime ParseDate(object o) { return DateTime.ParseExact(Convert.ToString(o), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture); }

        /// <summary>
        /// Rounds halves away from zero, so 0.125 becomes 0.13, where default banker's rounding
        /// would give 0.12.
        /// </summary>
        public static double R2(double v) { return Math.Round(v, 2, MidpointRounding.AwayFromZero); }
    }

    // ====================== Users ======================
    public static class UserService
    {
        /// <summary>
        /// Checked by Add against all rows with deleted=0, so deactivated users still take a place
        /// and only a soft delete frees one.
        /// </summary>
        public const int MaxUsers = 3;  // at most 3 users, the main user included

        /// <summary>Every failed login try is written to the audit log. Throttle: 5
        /// consecutive failed tries for the SAME username -> that user must wait 1 minute.</summary>
        public static Session Login(string username, string password)
        {
            // Lookup uses the trimmed username and ignores soft-deleted rows. A null username
            // throws at Trim before any query runs.
            DataTable tab = App.Db.Query("SELECT id,username,full_name,password_hash,salt,role,active FROM users WHERE username=? AND deleted=0", username.Trim());
            if (tab.Rows.Count == 0)
            {
                // An unknown name is logged with no entity id, so these tries never count toward
                // any user's throttle below.
                Audit.Act("LOGIN FAILED", "Unknown username '" + username.Trim() + "'", string.Empty, null, string.Empty);
                return null;
            }
            DataRow r = tab.Rows[0];

            // Reads the five newest LOGIN FAILED or LOGIN entries for this user. A single LOGIN
            // entry among them breaks the run, so only five failures in a row trigger the wait.
            DataTable recent = App.Db.Query("SELECT action, at FROM audit_log WHERE entity='User' AND entity_id=? AND action IN ('LOGIN FAILED','LOGIN') ORDER BY id DESC LIMIT 5", r["id"]);
            if (recent.Rows.Count == 5)
            {
                bool allFailed = true;
                foreach (DataRow e in recent.Rows)
                    if ((string)e["action"] != "LOGIN FAILED") { allFailed = false; break; }
                DateTime last;
                if (allFailed && DateTime.TryParse(Convert.ToString(recent.Rows[0]["at"]), System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, out last))
                {
                    // The wait is measured from the newest failure. If it was 42.3 seconds ago, 60
                    // - 42.3 = 17.7 rounds up to 18 seconds, and the minimum shown is 1.
                    double waited = (DateTime.Now - last).TotalSeconds;
                    if (waited < 60)
                        throw new BizException("Wrong password 5 times for '" + (string)r["username"] + "'. Please wait "
                            + Math.Max(1, (int)Math.Ceiling(60 - waited)) + " seconds and try again.");
                }
            }
            // The throttle runs before this check, so a locked-out user is refused even with the
            // right password until the minute passes.
            if (!Security.Verify(password, (string)r["salt"], (string)r["password_hash"]))
            {
                Audit.Act("LOGIN FAILED", "Wrong password for '" + username.Trim() + "'", "User", (long?)(long)r["id"], (string)r["username"]);
                return null;
            }
            // The active flag is checked only after a correct password. A wrong password on a
            // deactivated account returns null and is logged like any other failure.
            if (Convert.ToInt64(r["active"]) != 1) throw new BizException("This user account is deactivated.");
            // The last-login time uses SQLite's local clock, not DateTime.Now.
            App.Db.Exec("UPDATE users SET last_login=datetime('now','localtime') WHERE id=?", r["id"]);
            // The session uses the stored username, not the typed one. The full name falls back to
            // the username when it is NULL.
            return new Session {
                UserId = (long)r["id"], Username = (string)r["username"],
                FullName = r["full_name"] == DBNull.Value ? (string)r["username"] : (string)r["full_name"],
                Role = (string)r["role"], LoginAt = DateTime.Now
            };
        }
        /// <summary>Does this password belong to this active user? (lock/unlock screens)</summary>
        public static bool CheckPassword(long userId, string password)
        {
            // Deleted or inactive users always fail. A null password is tried as empty text.
            DataTable tab = App.Db.Query("SELECT password_hash,salt,active FROM users WHERE id=? AND deleted=0", userId);
            if (tab.Rows.Count == 0 || Convert.ToInt64(tab.Rows[0]["active"]) != 1) return false;
            return Security.Verify(password ?? string.Empty, (string)tab.Rows[0]["salt"], (string)tab.Rows[0]["password_hash"]);
        }

        /// <summary>Is this user told to set their own password?</summary>
        public static bool MustChange(long userId)
        {
            return App.Db.ScalarLong("SELECT must_change FROM users WHERE id=?", userId) == 1;
        }
        public static void ChangePassword(long userId, string oldPw, string newPw)
        {
            // The user must prove the current password. SetPassword then stores the new one with
            // must_change cleared.
            DataTable tab = App.Db.Query("SELECT password_hash,salt FROM users WHERE id=?", userId);
            if (tab.Rows.Count == 0) throw new BizException("User not found.");
            if (!Security.Verify(oldPw, (string)tab.Rows[0]["salt"], (string)tab.Rows[0]["password_hash"]))
                throw new BizException("Current password is incorrect.");
            SetPassword(userId, newPw, false);
        }
        /// <summary>Set a new password; optionally make them change it on next login</summary>
        public static void SetPassword(long userId, string newPw, bool mustChange = false)
        {
            // Every new password gets a fresh salt, so the same password set twice is stored with
            // different hashes.
            CheckStrength(newPw);
            string salt = Security.NewSalt();
            App.Db.Exec("UPDATE users SET password_hash=?, salt=?, must_change=? WHERE id=?", Security.Hash(newPw, salt), salt, mustChange ? 1 : 0, userId);
            Audit.Act("PASSWORD", mustChange ? "Password reset by the Admin" : "Password changed", "User", userId,
                Convert.ToString(App.Db.Scalar("SELECT username FROM users WHERE id=?", userId)));
        }
        public static void CheckStrength(string pw)
        {
            // Only length is checked: six characters of any kind pass.
            if (pw == null || pw.Length < 6) throw new BizException("Password must be at least 6 characters.");
        }

        public static DataTable List()
        {
            // Sorted by the raw role value, so 'Admin' rows come before 'User' rows, while the
            // shown column uses the screen names.
            return App.Db.Query("SELECT id, username AS Username, full_name AS [Full Name], "
                + "CASE role WHEN 'Admin' THEN 'Admin (Owner)' ELSE 'Accountant' END AS Role, "
                + "CASE active WHEN 1 THEN 'Active' ELSE 'Inactive' END AS Status, last_login AS [Last Login] "
                + "FROM users WHERE deleted=0 ORDER BY role, username");
        }

        // The program calls the two roles Admin and User inside; screens and the
        // user-facing words call them Admin (Owner) and Accountant.
        public static string RoleName(string role) { return role == "Admin" ? "Admin (Owner)" : "Accountant"; }

        /// <summary>
        /// Order of checks: licence, username present, Admin role, role name, unique name, user
        /// cap, then password strength. The row is written only when all of them pass.
        /// </summary>
        public static void Add(string username, string fullName, string role, string password)
        {
            License.EnsureWritable();
            if (string.IsNullOrWhiteSpace(username)) throw new BizException("Username is required.");
            RequireMain();   // only the main user may add users
            // The screen name Accountant is stored as User, so both names are accepted here.
            if (role == "Accountant") role = "User";   // the database row has always said User
            if (role != "Admin" && role != "User") throw new BizException("Role must be Admin (Owner) or Accountant.");
            // Deleted users do not block a name, because their usernames were renamed on delete.
            if (App.Db.ScalarLong("SELECT COUNT(*) FROM users WHERE username=? AND deleted=0", username.Trim()) > 0) throw new BizException("Username already exists.");
            if (App.Db.ScalarLong("SELECT COUNT(*) FROM users WHERE deleted=0") >= MaxUsers)
                throw new BizException("BRANOLIO allows at most " + MaxUsers + " users (including the main user). Deactivated users also count.\n"
                    + "Delete a user you no longer need before adding another.");
            CheckStrength(password);
            string salt = Security.NewSalt();
            // New users are stored with must_change=1 and are told to choose their own password,
            // as MustChange reports.
            long id = App.Db.Insert("INSERT INTO users(username,full_name,password_hash,salt,role,must_change) VALUES(?,?,?,?,?,1)",
                username.Trim(), fullName, Security.Hash(password, salt), salt, role);
            Audit.Log("Change", "ADD", "User", id, username.Trim(), "New user: " + fullName + ", role " + RoleName(role));
        }

        /// <summary>Only an Admin (Owner) may add, change or delete users - a day-to-day
        /// Accountant cannot.</summary>
        public static void RequireMain()
        {
            // With no session the check passes. Only a signed-in non-Admin is refused.
            if (App.Session != null && !App.Session.IsAdmin)
                throw new BizException("Only the Admin (Owner) can do this.");
        }
        public static void Delete(long id)
        {
            License.EnsureWritable();
            RequireMain();
            if (App.Session != null && id == App.Session.UserId) throw new BizException("You cannot delete your own account.");
            // keep at least one *other* admin
            if (App.Db.ScalarLong("SELECT COUNT(*) FROM users WHERE role='Admin' AND deleted=0 AND id<>?", id) == 0
                && App.Db.ScalarLong("SELECT COUNT(*) FROM users WHERE id=? AND role='Admin'", id) == 1)
                throw new BizException("At least one Admin (Owner) is required.");
            string name = Convert.ToString(App.Db.Scalar("SELECT username FROM users WHERE id=?", id));
            // soft delete: the username is freed for reuse
            App.Db.Exec("UPDATE users SET deleted=1, active=0, username=username || '#deleted' || id WHERE id=?", id);
            Audit.Log("Change", "DELETE", "User", id, name, "User deleted");
        }
        public static void SetActive(long id, bool active)
        {
            RequireMain();
            if (!active)
            {
                if (id == App.Session.UserId) throw new BizException("You cannot deactivate your own account.");
                // keep at least one *other* active admin
                if (App.Db.ScalarLong("SELECT COUNT(*) FROM users WHERE role='Admin' AND active=1 AND id<>?", id) == 0
                    && App.Db.ScalarLong("SELECT COUNT(*) FROM users WHERE id=? AND role='Admin'", id) == 1)
                    throw new BizException("At least one active administrator is required.");
            }
            App.Db.Exec("UPDATE users SET active=? WHERE id=?", active ? 1 : 0, id);
            Audit.Log("Change", active ? "ACTIVATE" : "DEACTIVATE", "User", id, Convert.ToString(App.Db.Scalar("SELECT username FROM users WHERE id=?", id)),
                active ? "Made active" : "Made inactive");
        }
    }

    // ====================== Fiscal years ======================
    public static class FiscalYearService
    {
        /// <summary>
        /// is_closed counts as closed only when it equals 1. Start and end go through ParseDate, so
        /// a stored non-ISO date throws here.
        /// </summary>
        static FiscalYear Map(DataRow r)
        {
            return new FiscalYear {
                Id = (long)r["id"], Name = (string)r["name"],
                Start = App.ParseDate(r["start_date"]), End = App.ParseDate(r["end_date"]),
                Closed = Convert.ToInt64(r["is_closed"]) == 1 };
        }
        public static List<FiscalYear> All()
        {
            List<FiscalYear> list = new List<FiscalYear>();
            foreach (DataRow r in App.Db.Query("SELECT * FROM fiscal_years ORDER BY start_date DESC").Rows) list.Add(Map(r));
            return list;
        }
        public static FiscalYear Get(long id)
        {
            DataTable t = App.Db.Query("SELECT * FROM fiscal_years WHERE id=?", id);
            return t.Rows.Count == 0 ? null : Map(t.Rows[0]);
        }
        /// <summary>Year to open by default: remembered last pick, else current year, else latest</summary>
        public static FiscalYear Default()
        {
            // First the remembered year from current_fy_id, if that row still exists. Then the
            // year containing today. Then the newest by start date, since All sorts descending.
            // Null only when no years exist.
            long id; if (long.TryParse(App.Setting("current_fy_id", string.Empty), out id))
            {
                FiscalYear f = Get(id); if (f != null) return f;
            }
            List<FiscalYear> all = All();
            foreach (FiscalYear f in all) if (f.Contains(DateTime.Today)) return f;
            return all.Count > 0 ? all[0] : null;
        }
        public static void Save(FiscalYear fy)
        {
            License.EnsureWritable();
            UserService.RequireMain();
            if (string.IsNullOrWhiteSpace(fy.Name)) throw new BizException("Fiscal year name is required (e.g. 2082/83).");
            // A new year has Id 0, so the "id<>?" checks below compare it against every existing
            // year.
            if (fy.End <= fy.Start) throw new BizException("Closing date must be after opening date.");
            if ((fy.End - fy.Start).TotalDays > 400) throw new BizException("A fiscal year cannot be longer than about one year.");
            // The name is trimmed before the duplicate check and the write, so "2082/83 " matches
            // an existing "2082/83".
            if (App.Db.ScalarLong("SELECT COUNT(*) FROM fiscal_years WHERE name=? AND id<>?", fy.Name.Trim(), fy.Id) > 0)
                throw new BizException("Fiscal year '" + fy.Name + "' already exists.");
            // no overlap
            object overlap = App.Db.Scalar("SELECT name FROM fiscal_years WHERE id<>? AND start_date<=? AND end_date>=?",
                fy.Id, App.D(fy.End), App.D(fy.Start));
            if (overlap != null) throw new BizException("The dates overlap with existing fiscal year " + overlap + ".");
            if (fy.Id > 0)
            {
                // keep transactions inside
                long outside = App.Db.ScalarLong("SELECT COUNT(*) FROM invoices WHERE fy_id=? AND (inv_date<? OR inv_date>?)",
                    fy.Id, App.D(fy.Start), App.D(fy.End));
                if (outside > 0) throw new BizException(outside + " transaction(s) would fall outside the new dates. Dates not changed.");
                App.Db.Exec("UPDATE fiscal_years SET name=?, start_date=?, end_date=? WHERE id=?",
                    fy.Name.Trim(), App.D(fy.Start), App.D(fy.End), fy.Id);
            }
            else
            {
                fy.Id = App.Db.Insert("INSERT INTO fiscal_years(name,start_date,end_date) VALUES(?,?,?)",
                    fy.Name.Trim(), App.D(fy.Start), App.D(fy.End));
            }
            Audit.Log("Change", "SAVE", "Fiscal year", fy.Id, fy.Name.Trim(),
                NepaliDate.ToBS(fy.Start) + " to " + NepaliDate.ToBS(fy.End) + " BS");
        }
        public static void SetClosed(long id, bool closed)
        {
            // Only flips the flag and logs it. EnsureOpen reads this flag to refuse entries in a
            // closed year.
            App.Db.Exec("UPDATE fiscal_years SET is_closed=? WHERE id=?", closed ? 1 : 0, id);
            Audit.Log("Change", closed ? "CLOSE" : "REOPEN", "Fiscal year", id,
                Convert.ToString(App.Db.Scalar("SELECT name FROM fiscal_years WHERE id=?", id)),
                closed ? "Fiscal year closed" : "Fiscal year reopened");
        }

        /// <summary>Delete the fiscal year - only the newest one, still open, with no
        /// vouchers and no transactions in it.</summary>
        public static void Delete(long id)
        {
            UserService.RequireMain();
            FiscalYear fy = Get(id);
            // A missing id is treated as already deleted and returns without error.
            if (fy == null) return;                      // already gone
            // Any year starting later blocks deletion, so years can only be removed from the
            // newest back.
            foreach (FiscalYear other in All())
                if (other.Start > fy.Start) throw new BizException("Only the latest fiscal year can be deleted (" + other.Name + " comes after " + fy.Name + ").");
            if (fy.Closed) throw new BizException("A closed fiscal year cannot be deleted.");
            if (App.Db.ScalarLong("SELECT COUNT(*) FROM vouchers WHERE fy_id=?", id) > 0)
                throw new BizException("This fiscal year has vouchers (including the opening voucher) and is kept as a record.");
            if (App.Db.ScalarLong("SELECT COUNT(*) FROM invoices WHERE fy_id=?", id) > 0)
                throw new BizException("This fiscal year has transactions and is kept as a historical record. It cannot be deleted (you can close it instead).");
            App.Db.Exec("DELETE FROM fiscal_years WHERE id=?", id);
        }
        /// <summary>Suggest a Nepali(BS) year, e.g. BS year 2082 -> 2082/83</summary>
        public static FiscalYear SuggestNepali(int bsYear)
        {
            // BS year 2082 gives the name "2082/83", starting on BS 2082-04-01 and ending the day
            // before BS 2083-04-01. For 2099 the suffix is (2100 % 100) = "00".
            return new FiscalYear { Name = bsYear + "/" + ((bsYear + 1) % 100).ToString("00"),
                Start = NepaliDate.ToAD(bsYear, 4, 1), End = NepaliDate.ToAD(bsYear + 1, 4, 1).AddDays(-1) };
        }
        public static int CurrentBsYearGuess()
        {
            int y, m, d; NepaliDate.FromAD(DateTime.Today, out y, out m, out d);
            // Months before the fourth BS month belong to the year that began the previous BS
            // year. BS month 2 of 2083 gives 2082.
            return m >= 4 ? y : y - 1;
        }
        /// <summary>Find the fiscal year that contains a date (null if none)</summary>
        public static FiscalYear ForDate(DateTime d)
        {
            // Checks years newest first and returns the first that contains the date.
            foreach (FiscalYear f in All()) if (f.Contains(d)) return f;
            return null;
        }
        /// <summary>Throws unless the fiscal year is open and the date falls inside it</summary>
        public static void EnsureOpen(long fyId, DateTime date)
        {
            // Checks run in a fixed order: the year exists, it is open, the date is inside it,
            // then the lock date. The first failure throws with its own message.
            FiscalYear fy = Get(fyId);
            if (fy == null) throw new BizException("Fiscal year not found.");
            if (fy.Closed) throw new BizException("Fiscal year " + fy.Name + " is closed. Transactions cannot be added, changed or deleted.");
            if (!fy.Contains(date)) throw new BizException("Date " + NepaliDate.ToBS(date) + " BS (" + App.D(date) + ") is outside fiscal year " + fy.Name
                + " (" + NepaliDate.ToBS(fy.Start) + " to " + NepaliDate.ToBS(fy.End) + ").");
            // bookkeeping lock: nothing may be entered on or before the locked date
            DateTime? locked = App.LockDate;
            // Only the date part is compared, and the locked day itself is refused. With a lock on
            // some date, entries on that date or before it fail and the next day passes.
            if (locked != null && date.Date <= locked.Value)
                throw new BizException("Entries up to " + NepaliDate.ToBS(locked.Value) + " BS are locked (Settings > Lock entries up to).\n"
                    + "Entries on or before that date cannot be added, changed or cancelled - use a later date (e.g. a return), or ask the Admin (Owner).");
        }
    }

    // ====================== Parties ======================
    public static class PartyService
    {
        public static DataTable List(string search, string type, bool includeInactive)
        {
            // System parties show "System" in the unnamed column and normal ones show blank. The
            // SQL grows with ? placeholders, and args is filled in the same order.
            string sql = "SELECT id, name AS Name, CASE party_kind WHEN 'Normal' THEN '' ELSE 'System' END AS [ ], party_type AS Type, address AS Address, pan AS [PAN/VAT], "
                + "mobile AS Mobile, email AS Email, opening_balance AS [Opening Bal], balance_type AS [Dr/Cr], CASE active WHEN 1 THEN 'Active' ELSE 'Inactive' END AS Status FROM parties WHERE 1=1";
            List<object> args = new List<object>();
            if (!includeInactive) sql += " AND active=1";
            // An empty type or "All" adds no filter. "Customer" matches only that exact value, not
            // "Both".
            if (!string.IsNullOrEmpty(type) && type != "All") { sql += " AND party_type=?"; args.Add(type); }
            if (!string.IsNullOrWhiteSpace(search))
            {
                sql += " AND (name LIKE ? OR pan LIKE ? OR mobile LIKE ? OR address LIKE ?)";
                // The same trimmed pattern is added four times, once for each placeholder. A
                // search for "98" finds it anywhere in name, PAN, mobile or address.
                string like = "%" + search.Trim() + "%"; args.Add(like); args.Add(like); args.Add(like); args.Add(like);
            }
            sql += " ORDER BY name";
            return App.Db.Query(sql, args.ToArray());
        }
        /// <summary>Parties valid for an invoice type: S -> customers, P -> suppliers</summary>
        public static DataTable Lookup(string invType)
        {
            // Any type other than "S" is treated as a purchase and looks for suppliers. Parties
            // marked Both appear for either side.
            string pt = invType == "S" ? "Customer" : "Supplier";
            // purchase bills need an ordinary supplier (a system party has no real VAT
            // number); the system parties come first, for sales
            return App.Db.Query("SELECT id, name, pan, party_kind, address FROM parties WHERE active=1 AND (party_type IN (?, 'Both') "
                + (invType == "P" ? "AND party_kind='Normal'" : string.Empty) + ") "
                + "ORDER BY CASE party_kind WHEN 'CashSales' THEN 0 WHEN 'Cancelled' THEN 1 ELSE 2 END, name", pt);
        }
        public static DataRow Get(long id)
        {
            DataTable t = App.Db.Query("SELECT * FROM parties WHERE id=?", id);
            return t.Rows.Count == 0 ? null : t.Rows[0];
        }
        public static string CheckPan(string pan, long id)
        {
            // A blank PAN is allowed and returned as null, so it is stored as NULL.
            pan = (pan ?? string.Empty).Trim();
            if (pan == string.Empty) return null;  // allowed for cash/unregistered customers
            // Digits are checked before length, so "12a" reports the digits message rather than a
            // length count.
            foreach (char c in pan)
                if (c < '0' || c > '9') throw new BizException("PAN/VAT number must contain digits only.");
            if (pan.Length != 9) throw new BizException("PAN/VAT number must be exactly 9 digits (entered " + pan.Length + ").");
            // Uniqueness skips the party's own row. A new party uses id 0, so it is compared
            // against all parties.
            object other = App.Db.Scalar("SELECT name FROM parties WHERE pan=? AND id<>?", pan, id);
            if (other != null) throw new BizException("PAN/VAT " + pan + " is already used by party '" + other + "'. Each PAN must be unique.");
            return pan;
        }
        public static string Kind(long id)
        {
            // A missing party, or a non-text value, counts as Normal.
            return App.Db.Scalar("SELECT party_kind FROM parties WHERE id=?", id) as string ?? "Normal";
        }

        /// <summary>Credit terms for one party: days allowed and amount allowed.</summary>
        public static void SetCredit(long id, int days, double limit)
        {
            License.EnsureWritable();
            // Days must be 0 to 3650 and the limit must not be negative.
            if (days < 0 || days > 3650 || limit < 0) throw new BizException("Credit days and credit limit cannot be negative.");
            DataTable cur = App.Db.Query("SELECT name, credit_days, credit_limit FROM parties WHERE id=?", id);
            // A missing party or unchanged terms return quietly, before the permission check and
            // without a log entry. The limit is compared after rounding, so a stored 5000.00
            // against a new 5000.004 is treated as no change.
            if (cur.Rows.Count == 0 || (Convert.ToInt64(cur.Rows[0]["credit_days"]) == days
                                        && Math.Abs(Convert.ToDouble(cur.Rows[0]["credit_limit"]) - App.R2(limit)) < 0.005)) return;
            Perm.Require("masters", "change parties");
            Perm.CheckMasterEdit("Party", id, "party");
            // The limit is stored rounded to two places, the same value the log line shows.
            App.Db.Exec("UPDATE parties SET credit_days=?, credit_limit=? WHERE id=?", days, App.R2(limit), id);
            Audit.Log("Change", "EDIT", "Party", id, (string)cur.Rows[0]["name"],
                "Credit days: " + cur.Rows[0]["credit_days"] + " -> " + days + "; credit limit: "
                + Convert.ToDouble(cur.Rows[0]["credit_limit"]).ToString("#,##0.00") + " -> " + App.R2(limit).ToString("#,##0.00"));
        }

        public static long Save(long id, string name, string address, string pan, string mobile, string email, string type, double opening, string drcr)
        {
            License.EnsureWritable();
            Perm.Require("masters", "add or change parties");
            if (id > 0) Perm.CheckMasterEdit("Party", id, "party");
            // A snapshot taken before the write lets Audit.Diff list exactly which fields changed.
            // A new party has no snapshot and is logged as "New party".
            string before = id > 0 ? Audit.RowSnapshot(App.Db, "parties", id) : null;
            long saved = SaveInner(id, name, address, pan, mobile, email, type, opening, drcr);
            // The log gets both the field diff and the full snapshot after the save.
            Audit.Log("Change", id > 0 ? "EDIT" : "ADD", "Party", saved, name.Trim(), before == null ? "New party" : Audit.Diff(before, Audit.RowSnapshot(App.Db, "parties", saved)),
                Audit.RowSnapshot(App.Db, "parties", saved));
            return saved;
        }
        static long SaveInner(long id, string name, string address, string pan, string mobile, string email, string type, double opening, string drcr)
        {
            if (string.IsNullOrWhiteSpace(name)) throw new BizException("Party name is required.");
            if (!string.IsNullOrWhiteSpace(email) && !email.Contains("@")) throw new BizException("Email address is not valid.");
            // The PAN is checked even for system parties, so an invalid PAN is refused even though
            // that branch never saves it.
            string p = CheckPan(pan, id);
            // System parties: their displayed data (address/contact) is still
            // saveable, but their identity is protected.
            if (id > 0 && Kind(id) != "Normal")
            {
                // For system parties only address, mobile and email are written. The name, PAN,
                // type and opening values passed in are ignored.
                App.Db.InTransaction(delegate
                {
                    App.Db.Exec("UPDATE parties SET address=?, mobile=?, email=? WHERE id=?", address, mobile, email, id);
                    Accounting.SyncPartyLedger(App.Db, id);   // the party's account shows its address
                });
                return id;
            }
            // the customer/supplier direction of a party can never be changed once it has bills:
            // changing it would make every Sales / Purchase Book lie from then on
            if (id > 0 && type != (string)App.Db.Scalar("SELECT party_type FROM parties WHERE id=?", id))
            {
                // Moving to Customer is blocked by purchase bills and moving to Supplier by sales
                // bills. A move to Both is always allowed.
                if (type == "Customer" && App.Db.ScalarLong("SELECT COUNT(*) FROM invoices WHERE party_id=? AND inv_type='P'", id) > 0)
                    throw new BizException("This party has purchase bills; it must stay Supplier or Both.");
                if (type == "Supplier" && App.Db.ScalarLong("SELECT COUNT(*) FROM invoices WHERE party_id=? AND inv_type='S'", id) > 0)
                    throw new BizException("This party has sales bills; it must stay Customer or Both.");
            }
            // once the opening is final, a changed opening balance is refused
            if (OpeningService.IsFinal)
            {
                // A new party starts from 0 Dr, so any nonzero opening on a new party counts as a
                // change once the opening is final.
                double curOp = 0; string curDrCr = "Dr";
                if (id > 0)
                {
                    DataTable cur = App.Db.Query("SELECT opening_balance, balance_type FROM parties WHERE id=?", id);
                    if (cur.Rows.Count > 0) { curOp = Convert.ToDouble(cur.Rows[0][0]); curDrCr = (string)cur.Rows[0][1]; }
                }
                // A change of 0.005 or more, or a Dr/Cr switch on a nonzero opening, calls
                // EnsureNotFinal. Switching the side of a zero opening passes.
                if (Math.Abs(curOp - opening) >= 0.005 || (opening > 0 && curDrCr != drcr)) OpeningService.EnsureNotFinal();
            }
            long result = id;
            // The party row and its ledger re-posting share one InTransaction call, and result
            // carries the new id out of it.
            App.Db.InTransaction(delegate
            {
                if (id > 0)
                    App.Db.Exec("UPDATE parties SET name=?,address=?,pan=?,mobile=?,email=?,party_type=?,opening_balance=?,balance_type=? WHERE id=?",
                        name.Trim(), address, p, mobile, email, type, opening, drcr, id);
                else
                    result = App.Db.Insert("INSERT INTO parties(name,address,pan,mobile,email,party_type,opening_balance,balance_type) VALUES(?,?,?,?,?,?,?,?)",
                        name.Trim(), address, p, mobile, email, type, opening, drcr);
                // a party's opening balance IS a journal entry, so editing it re-posts that entry
                Accounting.SyncPartyLedger(App.Db, result);
            });
            return result;
        }
        public static void SetActive(long id, bool active)
        {
            License.EnsureWritable();
            Perm.Require("masters", "change parties");
            Perm.CheckMasterEdit("Party", id, "party");
            // Cash Sales and Cancelled keep their state. Only Normal parties can be switched.
            if (Kind(id) != "Normal") throw new BizException("System parties (Cash Sales, Cancelled) cannot be deactivated.");
            // The flag, the ledger sync and the log entry all run in one InTransaction call.
            App.Db.InTransaction(delegate
            {
                App.Db.Exec("UPDATE parties SET active=? WHERE id=?", active ? 1 : 0, id);
                Accounting.SyncPartyLedger(App.Db, id);
                Audit.Log("Change", active ? "ACTIVATE" : "DEACTIVATE", "Party", id, Convert.ToString(App.Db.Scalar("SELECT name FROM parties WHERE id=?", id)),
                    active ? "Made active" : "Made inactive");
            });
        }
    }


}
