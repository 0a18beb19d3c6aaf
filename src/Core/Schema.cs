/*
 * Builds and migrates the SQLite schema in a pass that is meant to run on every start. Create
 * issues CREATE ... IF NOT EXISTS statements and guarded ADD COLUMNs inside one InTransaction
 * delegate, then seeds settings, the admin user, the chart of accounts, system ledgers and system
 * parties. After that delegate, WidenCheck rebuilds invoices and vouchers whose CHECK lists are
 * too narrow, and the schema_version setting decides whether a one-time backfill of party ledgers
 * and invoice postings runs. The helpers EnsureGroup and EnsureLedger find groups and ledgers by system_key, or by name
 * when there is no key, so a rerun adds nothing twice. Validate is a separate read-only test of a
 * database file.
 */
using System;
using System.Data;

namespace Zenretra.Core
{
    /// <summary>
    /// Creates (idempotently) the full database schema.
    /// </summary>
    public static class Schema
    {
        /// <summary>
        /// Compared as text with the schema_version setting after the main transaction; any stored
        /// value other than "7" causes the version row to be rewritten, and the value "1" also
        /// triggers the ledger and invoice backfill.
        /// </summary>
        public const int Version = 7;

        /// <summary>
        /// Validate only requires these core tables, so a file that has them but lacks later tables
        /// such as ledgers or vouchers still passes and is brought up to date by Create.
        /// </summary>
        public static readonly string[] RequiredTables = {
            "settings", "users", "fiscal_years", "parties", "products", "invoices", "invoice_items"
        };

        /// <summary>
        /// Order matters: tables and columns must exist before the seeding at the end of the
        /// delegate uses them. For example, SeedSystemParties filters on parties.party_kind, which
        /// is added by AddColumn earlier in the same delegate. WidenCheck runs only after the
        /// delegate returns, because it switches foreign keys off.
        /// </summary>
        public static void Create(Db db)
        {
            // Every statement here is either IF NOT EXISTS, column-guarded or count-guarded, so
            // calling Create on an existing database adds only what is missing.
            db.InTransaction(delegate
            {
                db.Exec(@"CREATE TABLE IF NOT EXISTS settings(key TEXT PRIMARY KEY, value TEXT)");

                // COLLATE NOCASE on username makes the UNIQUE constraint case-insensitive, so
                // inserting "Admin" fails when "admin" already exists. The role CHECK allows only
                // 'Admin' and 'User', which Session.IsAdmin matches exactly.
                db.Exec(@"CREATE TABLE IF NOT EXISTS users(
                    id INTEGER PRIMARY KEY AUTOINCREMENT,
                    username TEXT NOT NULL UNIQUE COLLATE NOCASE,
                    full_name TEXT,
                    password_hash TEXT NOT NULL,
                    salt TEXT NOT NULL,
                    role TEXT NOT NULL DEFAULT 'User' CHECK(role IN ('Admin','User')),
                    must_change INTEGER NOT NULL DEFAULT 0,
                    active INTEGER NOT NULL DEFAULT 1,
                    last_login TEXT,
                    created_at TEXT NOT NULL DEFAULT (datetime('now','localtime')))");

                // The dates are TEXT, so the end_date > start_date check compares strings and
                // follows calendar order only when dates are stored in a fixed-width, year-first
                // form.
                db.Exec(@"CREATE TABLE IF NOT EXISTS fiscal_years(
                    id INTEGER PRIMARY KEY AUTOINCREMENT,
                    name TEXT NOT NULL UNIQUE,
                    start_date TEXT NOT NULL,
                    end_date TEXT NOT NULL,
                    is_closed INTEGER NOT NULL DEFAULT 0,
                    created_at TEXT NOT NULL DEFAULT (datetime('now','localtime')),
                    CHECK(end_date > start_date))");

                db.Exec(@"CREATE TABLE IF NOT EXISTS parties(
                    id INTEGER PRIMARY KEY AUTOINCREMENT,
                    name TEXT NOT NULL,
                    address TEXT,
                    pan TEXT,
                    mobile TEXT,
                    email TEXT,
                    party_type TEXT NOT NULL CHECK(party_type IN ('Customer','Supplier','Both')),
                    opening_balance REAL NOT NULL DEFAULT 0,
                    balance_type TEXT NOT NULL DEFAULT 'Dr' CHECK(balance_type IN ('Dr','Cr')),
                    active INTEGER NOT NULL DEFAULT 1,
                    created_at TEXT NOT NULL DEFAULT (datetime('now','localtime')))");

                db.Exec(@"CREATE TABLE IF NOT EXISTS products(
                    id INTEGER PRIMARY KEY AUTOINCREMENT,
                    code TEXT NOT NULL UNIQUE COLLATE NOCASE,
                    name TEXT NOT NULL,
                    category TEXT,
                    unit TEXT NOT NULL DEFAULT 'Pcs',
                    purchase_price REAL NOT NULL DEFAULT 0,
                    sales_price REAL NOT NULL DEFAULT 0,
                    vat_rate REAL NOT NULL DEFAULT 13,
                    opening_stock REAL NOT NULL DEFAULT 0,
                    min_stock REAL NOT NULL DEFAULT 0,
                    active INTEGER NOT NULL DEFAULT 1,
                    created_at TEXT NOT NULL DEFAULT (datetime('now','localtime')))");

                // ON DELETE RESTRICT on fy_id and party_id means a fiscal year or party cannot be
                // deleted while invoices refer to it, provided foreign keys are enabled on the
                // connection.
                db.Exec(@"CREATE TABLE IF NOT EXISTS invoices(
                    id INTEGER PRIMARY KEY AUTOINCREMENT,
                    inv_type TEXT NOT NULL CHECK(inv_type IN ('S','P')),
                    fy_id INTEGER NOT NULL REFERENCES fiscal_years(id) ON DELETE RESTRICT,
                    inv_no TEXT NOT NULL,
                    inv_date TEXT NOT NULL,
                    party_id INTEGER NOT NULL REFERENCES parties(id) ON DELETE RESTRICT,
                    gross_amount REAL NOT NULL DEFAULT 0,
                    discount REAL NOT NULL DEFAULT 0,
                    taxable_amount REAL NOT NULL DEFAULT 0,
                    vat_amount REAL NOT NULL DEFAULT 0,
                    grand_total REAL NOT NULL DEFAULT 0,
                    remarks TEXT,
                    created_by INTEGER REFERENCES users(id),
                    created_at TEXT NOT NULL DEFAULT (datetime('now','localtime')),
                    updated_at TEXT)");

                // The uniqueness key includes party_id, so the same inv_no may appear twice in one
                // type and fiscal year as long as the parties differ.
                db.Exec("CREATE UNIQUE INDEX IF NOT EXISTS ux_inv_no ON invoices(inv_type, fy_id, party_id, inv_no)");
                db.Exec(@"CREATE INDEX IF NOT EXISTS ix_inv_date ON invoices(inv_type, inv_date)");

                // Items are removed along with their invoice through ON DELETE CASCADE. A product
                // that any item refers to cannot be deleted. The qty > 0 and rate >= 0 checks
                // reject zero-quantity lines and negative rates at insert time.
                db.Exec(@"CREATE TABLE IF NOT EXISTS invoice_items(
                    id INTEGER PRIMARY KEY AUTOINCREMENT,
                    invoice_id INTEGER NOT NULL REFERENCES invoices(id) ON DELETE CASCADE,
                    product_id INTEGER NOT NULL REFERENCES products(id) ON DELETE RESTRICT,
                    qty REAL NOT NULL CHECK(qty > 0),
                    rate REAL NOT NULL CHECK(rate >= 0),
                    amount REAL NOT NULL,
                    discount REAL NOT NULL DEFAULT 0,
                    taxable REAL NOT NULL,
                    vat_rate REAL NOT NULL DEFAULT 0,
                    vat_amount REAL NOT NULL DEFAULT 0,
                    line_total REAL NOT NULL)");

                db.Exec("CREATE INDEX IF NOT EXISTS ix_items_inv ON invoice_items(invoice_id)");
                db.Exec("CREATE INDEX IF NOT EXISTS ix_items_prod ON invoice_items(product_id)");

                // forward-compatible additions guarded by column existence, so an
                // older DB still migrates cleanly
                AddColumn(db, "parties", "party_kind", "TEXT NOT NULL DEFAULT 'Normal'");
                AddColumn(db, "invoices", "payment_mode", "TEXT NOT NULL DEFAULT 'Credit'");
                AddColumn(db, "invoices", "bank_ledger_id", "INTEGER");

                // ---------------- V3 additions ----------------
                db.Exec(@"CREATE TABLE IF NOT EXISTS account_groups(
                    id INTEGER PRIMARY KEY AUTOINCREMENT,
                    name TEXT NOT NULL UNIQUE COLLATE NOCASE,
                    parent_id INTEGER REFERENCES account_groups(id) ON DELETE RESTRICT,
                    nature TEXT NOT NULL CHECK(nature IN ('Asset','Liability','Capital','Income','Expense')),
                    report TEXT NOT NULL CHECK(report IN ('BS','Trading','PL')),
                    system_key TEXT UNIQUE,
                    sort INTEGER NOT NULL DEFAULT 0)");

                // party_id is UNIQUE, so a party has at most one ledger. Many rows may have a NULL
                // party_id, because SQLite does not treat NULLs as equal under UNIQUE.
                db.Exec(@"CREATE TABLE IF NOT EXISTS ledgers(
                    id INTEGER PRIMARY KEY AUTOINCREMENT,
                    name TEXT NOT NULL UNIQUE COLLATE NOCASE,
                    group_id INTEGER NOT NULL REFERENCES account_groups(id) ON DELETE RESTRICT,
                    party_id INTEGER UNIQUE REFERENCES parties(id) ON DELETE RESTRICT,
                    opening_balance REAL NOT NULL DEFAULT 0,
                    opening_type TEXT NOT NULL DEFAULT 'Dr' CHECK(opening_type IN ('Dr','Cr')),
                    system_key TEXT UNIQUE,
                    active INTEGER NOT NULL DEFAULT 1,
                    created_at TEXT NOT NULL DEFAULT (datetime('now','localtime')))");

                // invoice_id is UNIQUE with ON DELETE CASCADE, so an invoice has at most one
                // voucher and deleting the invoice deletes it. The table-level UNIQUE keeps v_no
                // distinct within each fiscal year and voucher type.
                db.Exec(@"CREATE TABLE IF NOT EXISTS vouchers(
                    id INTEGER PRIMARY KEY AUTOINCREMENT,
                    fy_id INTEGER NOT NULL REFERENCES fiscal_years(id) ON DELETE RESTRICT,
                    v_type TEXT NOT NULL CHECK(v_type IN ('JV','RV','PV','CV','SV','PU')),
                    v_no TEXT NOT NULL,
                    v_date TEXT NOT NULL,
                    narration TEXT,
                    invoice_id INTEGER UNIQUE REFERENCES invoices(id) ON DELETE CASCADE,
                    created_by INTEGER REFERENCES users(id),
                    created_at TEXT NOT NULL DEFAULT (datetime('now','localtime')),
                    UNIQUE(fy_id, v_type, v_no))");

                db.Exec(@"CREATE INDEX IF NOT EXISTS ix_v_date ON vouchers(v_date)");

                // Each line carries an amount on only one side: dr and cr are both non-negative
                // and at least one must be zero. A line with both at zero is still accepted.
                db.Exec(@"CREATE TABLE IF NOT EXISTS voucher_lines(
                    id INTEGER PRIMARY KEY AUTOINCREMENT,
                    voucher_id INTEGER NOT NULL REFERENCES vouchers(id) ON DELETE CASCADE,
                    ledger_id INTEGER NOT NULL REFERENCES ledgers(id) ON DELETE RESTRICT,
                    dr REAL NOT NULL DEFAULT 0 CHECK(dr >= 0),
                    cr REAL NOT NULL DEFAULT 0 CHECK(cr >= 0),
                    narration TEXT,
                    CHECK(dr = 0 OR cr = 0))");

                db.Exec(@"CREATE INDEX IF NOT EXISTS ix_vl_ledger ON voucher_lines(ledger_id)");
                db.Exec(@"CREATE INDEX IF NOT EXISTS ix_vl_voucher ON voucher_lines(voucher_id)");

                // ---------------- V6: IMPORT ----------------
                AddColumn(db, "invoice_items", "batch_no", "TEXT NOT NULL DEFAULT ''");
                AddColumn(db, "invoice_items", "sp", "REAL NOT NULL DEFAULT 0");
                AddColumn(db, "invoice_items", "customs", "REAL NOT NULL DEFAULT 0");
                AddColumn(db, "invoice_items", "alloc_exp", "REAL NOT NULL DEFAULT 0");
                AddColumn(db, "invoice_items", "vat_manual", "INTEGER NOT NULL DEFAULT 0");

                AddColumn(db, "invoices", "is_import", "INTEGER NOT NULL DEFAULT 0");
                AddColumn(db, "invoices", "customs_ledger_id", "INTEGER");
                AddColumn(db, "invoices", "customs_total", "REAL NOT NULL DEFAULT 0");
                AddColumn(db, "invoices", "other_exp_total", "REAL NOT NULL DEFAULT 0");

                // a newly added opening_rate starts from the product's purchase price
                if (AddColumn(db, "products", "opening_rate", "REAL NOT NULL DEFAULT 0"))
                {
                    // Runs only when AddColumn has just created opening_rate. On later starts
                    // AddColumn returns false, so rates edited afterwards are never overwritten by
                    // purchase_price again.
                    db.Exec("UPDATE products SET opening_rate=purchase_price");
                }

                AddColumn(db, "vouchers", "is_opening", "INTEGER NOT NULL DEFAULT 0");

                db.Exec("CREATE INDEX IF NOT EXISTS ix_items_batch ON invoice_items(product_id, batch_no)");
                db.Exec("CREATE INDEX IF NOT EXISTS ix_items_batchno ON invoice_items(batch_no)");

                db.Exec(@"CREATE TABLE IF NOT EXISTS invoice_expenses(
                    id INTEGER PRIMARY KEY AUTOINCREMENT,
                    invoice_id INTEGER NOT NULL REFERENCES invoices(id) ON DELETE CASCADE,
                    ledger_id INTEGER NOT NULL REFERENCES ledgers(id) ON DELETE RESTRICT,
                    paid_from_id INTEGER NOT NULL REFERENCES ledgers(id) ON DELETE RESTRICT,
                    amount REAL NOT NULL CHECK(amount > 0))");

                // ---------------- V7: L&R, cheques, compliance ----------------
                // (settings(key TEXT PRIMARY KEY) already satisfies the "unique setting key" rule)
                AddColumn(db, "users", "deleted", "INTEGER NOT NULL DEFAULT 0");
                AddColumn(db, "products", "hs_code", "TEXT NOT NULL DEFAULT ''");
                AddColumn(db, "products", "has_expiry", "INTEGER NOT NULL DEFAULT 0");
                // per-batch expiry
                AddColumn(db, "invoice_items", "expiry_date", "TEXT");
                AddColumn(db, "parties", "credit_days", "INTEGER NOT NULL DEFAULT 0");
                AddColumn(db, "parties", "credit_limit", "REAL NOT NULL DEFAULT 0");
                AddColumn(db, "invoices", "cheque_id", "INTEGER");
                AddColumn(db, "vouchers", "cheque_id", "INTEGER");

                // invoice chaining
                AddColumn(db, "invoices", "ref_invoice_id", "INTEGER");
                AddColumn(db, "invoice_items", "ref_item_id", "INTEGER");
                db.Exec("CREATE INDEX IF NOT EXISTS ix_inv_ref ON invoices(ref_invoice_id)");

                AddColumn(db, "invoices", "bill_type", "TEXT NOT NULL DEFAULT 'V'");
                AddColumn(db, "invoices", "margin", "REAL NOT NULL DEFAULT 0");
                AddColumn(db, "invoices", "supplier_total", "REAL");
                AddColumn(db, "invoices", "vat_in_cost", "INTEGER NOT NULL DEFAULT 0");

                AddColumn(db, "invoices", "cancelled", "INTEGER NOT NULL DEFAULT 0");
                AddColumn(db, "invoices", "cancel_reason", "TEXT");
                AddColumn(db, "invoices", "cancelled_by", "INTEGER");
                AddColumn(db, "invoices", "cancelled_at", "TEXT");
                AddColumn(db, "invoices", "print_count", "INTEGER NOT NULL DEFAULT 0");
                AddColumn(db, "invoices", "last_print_at", "TEXT");
                // submission state of the invoice
                AddColumn(db, "invoices", "sync_status", "TEXT NOT NULL DEFAULT ''");
                AddColumn(db, "invoices", "synced_at", "TEXT");
                AddColumn(db, "vouchers", "cancel_of", "INTEGER");
                // A partial unique index: no two vouchers may share a non-null cancel_of, while
                // any number may leave it NULL.
                db.Exec("CREATE UNIQUE INDEX IF NOT EXISTS ux_v_cancel ON vouchers(cancel_of) WHERE cancel_of IS NOT NULL");

                // per-user permission overrides
                AddColumn(db, "users", "perms", "TEXT NOT NULL DEFAULT ''");

                // party details stored on the invoice itself; existing invoices are
                // backfilled from the live party record
                AddColumn(db, "invoices", "party_name", "TEXT");
                AddColumn(db, "invoices", "party_pan", "TEXT");
                AddColumn(db, "invoices", "party_address", "TEXT");
                // Fills only rows whose party_name is still NULL, so invoices that already carry
                // their own copy are untouched. Because the statement runs on every start, any
                // invoice saved without party_name picks up the party's current values the next
                // time Create runs.
                db.Exec("UPDATE invoices SET party_name=(SELECT name FROM parties p WHERE p.id=invoices.party_id), party_pan=(SELECT pan FROM parties p WHERE p.id=invoices.party_id), party_address=(SELECT address FROM parties p WHERE p.id=invoices.party_id) WHERE party_name IS NULL");

                // Audit.CreateTable is called inside the same delegate, so its table is created
                // together with the rest of the schema; Audit.Baseline is called only at the very
                // end of Create.
                Audit.CreateTable(db);
                // amount must be greater than zero and direction is limited to the two listed
                // letters. Both ledger columns refer to ledgers with RESTRICT, so a ledger used by
                // a cheque cannot be deleted.
                db.Exec("CREATE TABLE IF NOT EXISTS cheques(\n                    id INTEGER PRIMARY KEY AUTOINCREMENT,\n                    direction TEXT NOT NULL CHECK(direction IN ('R','I')),\n                    party_ledger_id INTEGER NOT NULL REFERENCES ledgers(id) ON DELETE RESTRICT,\n                    bank_ledger_id INTEGER REFERENCES ledgers(id) ON DELETE RESTRICT,\n                    cheque_no TEXT NOT NULL DEFAULT '',\n                    bank_name TEXT NOT NULL DEFAULT '',\n                    cheque_date TEXT NOT NULL,\n                    amount REAL NOT NULL CHECK(amount > 0),\n                    status TEXT NOT NULL DEFAULT 'Pending',\n                    clear_voucher_id INTEGER,\n                    status_date TEXT,\n                    remarks TEXT NOT NULL DEFAULT '',\n                    created_at TEXT NOT NULL DEFAULT (datetime('now','localtime')))");
                // ON DELETE SET NULL keeps a reminder when its party is deleted and only clears
                // the party link.
                db.Exec("CREATE TABLE IF NOT EXISTS reminders(\n                    id INTEGER PRIMARY KEY AUTOINCREMENT,\n                    rem_date TEXT NOT NULL,\n                    kind TEXT NOT NULL DEFAULT 'Note',\n                    party_id INTEGER REFERENCES parties(id) ON DELETE SET NULL,\n                    amount REAL NOT NULL DEFAULT 0,\n                    note TEXT NOT NULL DEFAULT '',\n                    done INTEGER NOT NULL DEFAULT 0,\n                    created_at TEXT NOT NULL DEFAULT (datetime('now','localtime')))");
                // unposted opening amounts, quantities and rates
                db.Exec("CREATE TABLE IF NOT EXISTS opening_drafts(\n                    kind TEXT NOT NULL CHECK(kind IN ('L','P')),\n                    ref_id INTEGER NOT NULL,\n                    amount REAL NOT NULL DEFAULT 0,\n                    qty REAL NOT NULL DEFAULT 0,\n                    rate REAL NOT NULL DEFAULT 0,\n                    PRIMARY KEY(kind, ref_id))");

                // default settings
                if (db.ScalarLong("SELECT COUNT(*) FROM settings WHERE key='schema_version'") == 0)
                {
                    // Seeding starts at schema_version '1', not at Version. After the delegate,
                    // that value sends a new database through the backfill branch before the value
                    // is raised to Version.
                    db.Exec("INSERT INTO settings(key,value) VALUES('schema_version','1')");
                    db.Exec("INSERT INTO settings(key,value) VALUES('company_name','My Company Pvt. Ltd.')");
                    db.Exec("INSERT INTO settings(key,value) VALUES('company_address','Kathmandu, Nepal')");
                    db.Exec("INSERT INTO settings(key,value) VALUES('company_pan','')");
                    db.Exec("INSERT INTO settings(key,value) VALUES('allow_negative_stock','0')");
                    db.Exec("INSERT INTO settings(key,value) VALUES('sales_prefix','SI-')");
                }

                // default admin user: admin / admin  (forced password change on first login)
                if (db.ScalarLong("SELECT COUNT(*) FROM users") == 0)
                {
                    // A fresh salt is produced for the seeded admin. The hash and salt are bound
                    // to the two ? placeholders in order, and must_change=1 marks the account.
                    string salt = Security.NewSalt();
                    db.Exec("INSERT INTO users(username,full_name,password_hash,salt,role,must_change) " +
                            "VALUES('admin','Administrator',?,?,'Admin',1)",
                            Security.Hash("admin", salt), salt);
                }

                // The chart is seeded before SeedV3Ledgers so that, on a new database, the unkeyed
                // "Sales Return", "Purchase Return" and "Custom Duty & Clearing" ledgers already
                // exist and are adopted rather than duplicated.
                SeedChartOfAccounts(db);
                SeedV3Ledgers(db);
                SeedSystemParties(db);
            });

            // ---- V5 widened CHECKs: rebuild the tables that still lock in
            // ('S','P') / ('SV','PU'). Executed outside the main transaction with
            // foreign_keys OFF.
            WidenCheck(db, "invoices", "IN ('S','P')", "IN ('S','P','SR','PR')");
            // Trace for vouchers: the definition's "'SV','PU')" becomes "'SV','PU','SR','PR')",
            // which turns IN ('JV','RV','PV','CV','SV','PU') into a list that also accepts SR and
            // PR. For invoices, IN ('S','P') becomes IN ('S','P','SR','PR').
            WidenCheck(db, "vouchers", "'SV','PU')", "'SV','PU','SR','PR')");

            // ---- V5 data seeding / one-time backfills
            string ver = db.Scalar("SELECT value FROM settings WHERE key='schema_version'")
                .ToString();
            // A database already at Version skips this block entirely, so the backfill and the
            // version update each happen once.
            if (ver != Version.ToString())
            {
                db.InTransaction(delegate
                {
                    // Party ledgers are synced before any invoice is posted, so postings can find
                    // each party's ledger. Invoices are posted in inv_date order, with id breaking
                    // ties between invoices on the same date.
                    if (ver == "1")
                    {
                        foreach (DataRow p in db.Query("SELECT id FROM parties").Rows)
                            Accounting.SyncPartyLedger(db, (long)p["id"]);

                        foreach (DataRow inv in db.Query(
                            "SELECT id FROM invoices ORDER BY inv_date, id").Rows)
                            Accounting.PostInvoice(db, (long)inv["id"]);
                    }

                    // Written inside the same delegate as the backfill, so the version is raised
                    // in the same transaction as the backfill.
                    db.Exec("UPDATE settings SET value=? WHERE key='schema_version'",
                        Version.ToString());
                });
            }

            // Runs on every call, after both the main transaction and the table rebuilds.
            Audit.Baseline(db);
        }

        #region V5 helpers

        /// <summary>
        /// Rewrites a table definition replacing a CHECK literal (e.g. ('S','P') to
        /// ('S','P','SR','PR')) by rebuilding the table through a temporary copy.
        /// A no-op if the table does not contain the old literal or already
        /// carries the wider constraint.
        /// </summary>
        private static void WidenCheck(Db db, string table, string oldText, string newText)
        {
            // Reads the stored CREATE TABLE text. SQLite updates this text after ALTER TABLE ADD
            // COLUMN, so the rebuilt copy keeps every column added earlier in Create.
            string sql = Convert.ToString(db.Scalar(
                "SELECT sql FROM sqlite_master WHERE type='table' AND name=?", table));
            // Returns when the definition already holds newText or lacks oldText. This makes a
            // second call a no-op, because the rebuilt table already carries the wider list.
            if (sql == string.Empty || sql.Contains(newText) || !sql.Contains(oldText))
                return;

            // capture the indexes the rebuild would otherwise lose
            var idx = new System.Collections.Generic.List<string>();
            // Dropping the table drops its indexes, so their CREATE statements are saved first.
            // Indexes SQLite creates for UNIQUE or PRIMARY KEY constraints have NULL sql and are
            // skipped; the copied definition recreates them.
            foreach (DataRow r in db.Query(
                "SELECT sql FROM sqlite_master WHERE type='index' AND tbl_name=? " +
                "AND sql IS NOT NULL", table).Rows)
                idx.Add((string)r[0]);

            // Example: for "invoices" the copy is named "invoices_v5"; the DROP IF EXISTS below
            // clears a copy left behind by an earlier attempt.
            string tmp = table + "_v5";
            int paren = sql.IndexOf('(');
            // Everything from the first "(" onward is kept. For example, "CREATE TABLE
            // invoices(...)" becomes "CREATE TABLE invoices_v5(...)" with the CHECK text replaced.
            string create = "CREATE TABLE " + tmp + sql.Substring(paren)
                .Replace(oldText, newText);

            db.Exec("PRAGMA foreign_keys = OFF");
            try
            {
                db.InTransaction(delegate
                {
                    db.Exec("DROP TABLE IF EXISTS " + tmp);
                    db.Exec(create);
                    // SELECT * matches columns by position; this works because the copy was
                    // created from the same definition text, so its columns are in the same order.
                    db.Exec("INSERT INTO " + tmp + " SELECT * FROM " + table);
                    db.Exec("DROP TABLE " + table);
                    // The saved index statements name the original table, so they can only be
                    // replayed after the rename restores that name.
                    db.Exec("ALTER TABLE " + tmp + " RENAME TO " + table);
                    foreach (string i in idx)
                        db.Exec(i);
                });
            }
            finally
            {
                // Restored in finally, so later statements run with foreign keys on even when the
                // rebuild throws.
                db.Exec("PRAGMA foreign_keys = ON");
            }
        }

        /// <summary>Adds a column unless it already exists; returns true when it was added.</summary>
        private static bool AddColumn(Db db, string table, string col, string def)
        {
            foreach (DataRow r in db.Query("PRAGMA table_info(" + table + ")").Rows)
                if (string.Equals((string)r["name"], col, StringComparison.OrdinalIgnoreCase))
                    return false;
            // SQLite rejects ADD COLUMN with NOT NULL unless a non-null default is given; every
            // NOT NULL definition passed to this method includes a DEFAULT.
            db.Exec("ALTER TABLE " + table + " ADD COLUMN " + col + " " + def);
            return true;
        }

        /// <summary>
        /// The system ledgers later versions need on databases that were already built.
        /// </summary>
        private static void SeedV3Ledgers(Db db)
        {
            // Unlike SeedChartOfAccounts, this runs on every start, so each step checks first. An
            // unkeyed "Custom Duty & Clearing" ledger from the chart is given the CUSTOMS key;
            // only when no such ledger exists is a new "Custom Duty" ledger created.
            if (db.ScalarLong("SELECT COUNT(*) FROM ledgers WHERE system_key='CUSTOMS'") == 0)
            {
                object orphan = db.Scalar("SELECT id FROM ledgers WHERE name='Custom Duty & Clearing' AND system_key IS NULL");
                if (orphan != null)
                    db.Exec("UPDATE ledgers SET system_key='CUSTOMS' WHERE id=?", orphan);
                else
                    EnsureLedger(db, "CUSTOMS", "Custom Duty", "DIREXP");
            }
            if (db.ScalarLong("SELECT COUNT(*) FROM ledgers WHERE system_key='RETAINED'") == 0)
                EnsureLedger(db, "RETAINED", "Retained Earnings (P&L A/c)", "RESERVES");
            if (db.ScalarLong("SELECT COUNT(*) FROM ledgers WHERE system_key='STOCK_OB'") == 0)
                EnsureLedger(db, "STOCK_OB", "Opening Stock (carried forward)", "STOCK");
            // These two have no system_key, so presence is tested by name, just as EnsureLedger would do. A
            // deleted one is therefore created again on the next start.
            if (db.ScalarLong("SELECT COUNT(*) FROM ledgers WHERE name='Clearing & Forwarding'") == 0)
                EnsureLedger(db, null, "Clearing & Forwarding", "DIREXP");
            if (db.ScalarLong("SELECT COUNT(*) FROM ledgers WHERE name='Loading & Unloading (Labour)'") == 0)
                EnsureLedger(db, null, "Loading & Unloading (Labour)", "DIREXP");
            // No check is made here because EnsureLedger itself returns when a ledger with this system_key
            // already exists.
            EnsureLedger(db, "CHQ_HAND", "Cheques in Hand (not yet cleared)", "CURASSET");
            EnsureLedger(db, "CHQ_ISSUED", "Cheques Issued (not yet presented)", "CURLIAB");
            // sales/purchase return ledgers; an existing unkeyed ledger of the same
            // name is adopted rather than duplicated
            SystemLedger(db, "SALES_RET", "Sales Return", "SALESG");
            SystemLedger(db, "PURCH_RET", "Purchase Return", "PURCHG");
        }

        /// <summary>
        /// Returns at once if the key is already taken. Otherwise an unkeyed ledger with the same
        /// name is adopted: it gets the key, is moved into groupKey's group and reactivated. Only
        /// when no such ledger exists is a new one inserted through EnsureLedger. Because ledgers.name is
        /// UNIQUE COLLATE NOCASE, the name lookup is case-insensitive, and adopting avoids a
        /// constraint failure from a second insert.
        /// </summary>
        private static void SystemLedger(Db db, string key, string name, string groupKey)
        {
            if (db.ScalarLong("SELECT COUNT(*) FROM ledgers WHERE system_key=?", key) > 0) return;
            object orphan = db.Scalar(
                "SELECT id FROM ledgers WHERE name=? AND system_key IS NULL", name);
            if (orphan != null)
            {
                long gid = db.ScalarLong(
                    "SELECT id FROM account_groups WHERE system_key=?", groupKey);
                db.Exec("UPDATE ledgers SET system_key=?, group_id=?, active=1 WHERE id=?",
                    key, gid, orphan);
            }
            else EnsureLedger(db, key, name, groupKey);
        }

        /// <summary>
        /// Returns the id of the group with this system_key, inserting it only when absent. The
        /// parent is looked up by key, so a parent must be created before its children. For
        /// example, CAPITAL must come before RESERVES; if parentKey is not found, pid stays null
        /// and the group is created at the top level.
        /// </summary>
        private static long EnsureGroup(Db db, string key, string name, string parentKey,
            string nature, string report, int sort)
        {
            object has = db.Scalar("SELECT id FROM account_groups WHERE system_key=?", key);
            if (has != null) return (long)has;
            object pid = parentKey == null ? null :
                db.Scalar("SELECT id FROM account_groups WHERE system_key=?", parentKey);
            return db.Insert("INSERT INTO account_groups(name,parent_id,nature,report,system_key,sort) " +
                "VALUES(?,?,?,?,?,?)", name, pid, nature, report, key, sort);
        }

        /// <summary>
        /// Keyed ledgers are deduplicated by system_key, unkeyed ones by name. The group is
        /// resolved from groupKey on each call, and the key is stored as given, which may be null.
        /// </summary>
        private static void EnsureLedger(Db db, string key, string name, string groupKey)
        {
            if (key != null && db.ScalarLong(
                "SELECT COUNT(*) FROM ledgers WHERE system_key=?", key) > 0) return;
            if (key == null && db.ScalarLong(
                "SELECT COUNT(*) FROM ledgers WHERE name=?", name) > 0) return;
            long gid = db.ScalarLong("SELECT id FROM account_groups WHERE system_key=?", groupKey);
            db.Exec("INSERT INTO ledgers(name,group_id,system_key) VALUES(?,?,?)",
                name, gid, key);
        }

        /// <summary>
        /// Default, editable Chart of Accounts. Runs exactly once, guarded by a
        /// settings marker, so an admin who later deletes a group/ledger is never
        /// "healed" back on the next start.
        /// </summary>
        private static void SeedChartOfAccounts(Db db)
        {
            // The coa_seeded marker is written at the end of this method inside the same delegate,
            // so a run that fails before then seeds the whole chart again next time instead of
            // leaving it half done.
            if (db.ScalarLong("SELECT COUNT(*) FROM settings WHERE key='coa_seeded'") > 0) return;

            // The sort values set the order of groups, and children are numbered just after their
            // parent: CAPITAL 10 → RESERVES 11, CURLIAB 30 → CREDITORS 31 to PROVISIONS 33,
            // CURASSET 50 → STOCK 51 to ADVANCES 55.
            EnsureGroup(db, "CAPITAL", "Capital Account", null, "Capital", "BS", 10);
            EnsureGroup(db, "RESERVES", "Reserves & Surplus", "CAPITAL", "Capital", "BS", 11);
            EnsureGroup(db, "LOANS", "Loans (Liability)", null, "Liability", "BS", 20);
            EnsureGroup(db, "CURLIAB", "Current Liabilities", null, "Liability", "BS", 30);
            EnsureGroup(db, "CREDITORS", "Sundry Creditors", "CURLIAB", "Liability", "BS", 31);
            EnsureGroup(db, "TAXES", "Duties & Taxes", "CURLIAB", "Liability", "BS", 32);
            EnsureGroup(db, "PROVISIONS", "Provisions", "CURLIAB", "Liability", "BS", 33);
            EnsureGroup(db, "FIXED", "Fixed Assets", null, "Asset", "BS", 40);
            EnsureGroup(db, "INVEST", "Investments", null, "Asset", "BS", 45);
            EnsureGroup(db, "CURASSET", "Current Assets", null, "Asset", "BS", 50);
            EnsureGroup(db, "STOCK", "Stock-in-Hand", "CURASSET", "Asset", "BS", 51);
            EnsureGroup(db, "DEBTORS", "Sundry Debtors", "CURASSET", "Asset", "BS", 52);
            EnsureGroup(db, "CASHG", "Cash-in-Hand", "CURASSET", "Asset", "BS", 53);
            EnsureGroup(db, "BANKG", "Bank Accounts", "CURASSET", "Asset", "BS", 54);
            EnsureGroup(db, "ADVANCES", "Loans & Advances (Asset)", "CURASSET", "Asset", "BS", 55);
            EnsureGroup(db, "SALESG", "Sales Accounts", null, "Income", "Trading", 60);
            EnsureGroup(db, "DIRINC", "Direct Incomes", null, "Income", "Trading", 61);
            EnsureGroup(db, "PURCHG", "Purchase Accounts", null, "Expense", "Trading", 70);
            EnsureGroup(db, "DIREXP", "Direct Expenses", null, "Expense", "Trading", 71);
            EnsureGroup(db, "INDINC", "Indirect Incomes", null, "Income", "PL", 80);
            EnsureGroup(db, "INDEXP", "Indirect Expenses", null, "Expense", "PL", 90);

            // ---- default, editable leaf ledgers ----
            EnsureLedger(db, "CAPITAL_AC", "Capital Account", "CAPITAL");
            // Ledgers with a key here (CAPITAL_AC, DRAWINGS, VAT, CASH, BANK, SALES, PURCHASE) can
            // be found by system_key later; the rest are found only by name.
            EnsureLedger(db, "DRAWINGS", "Drawings", "CAPITAL");
            EnsureLedger(db, null, "Bank Loan", "LOANS");
            EnsureLedger(db, "VAT", "VAT", "TAXES");
            EnsureLedger(db, null, "TDS Payable", "TAXES");
            EnsureLedger(db, null, "Audit Fee Payable", "PROVISIONS");
            EnsureLedger(db, null, "Salary Payable", "PROVISIONS");
            EnsureLedger(db, null, "Furniture & Fixtures", "FIXED");
            EnsureLedger(db, null, "Office Equipment", "FIXED");
            EnsureLedger(db, null, "Computer & Accessories", "FIXED");
            EnsureLedger(db, null, "Vehicles", "FIXED");
            EnsureLedger(db, "CASH", "Cash in Hand", "CASHG");
            EnsureLedger(db, "BANK", "Bank Account", "BANKG");
            EnsureLedger(db, null, "Advance to Staff", "ADVANCES");
            EnsureLedger(db, null, "Advance Income Tax", "ADVANCES");
            EnsureLedger(db, "SALES", "Sales Account", "SALESG");
            EnsureLedger(db, null, "Sales Return", "SALESG");
            EnsureLedger(db, "PURCHASE", "Purchase Account", "PURCHG");
            EnsureLedger(db, null, "Purchase Return", "PURCHG");
            EnsureLedger(db, null, "Carriage Inward / Freight", "DIREXP");
            EnsureLedger(db, null, "Custom Duty & Clearing", "DIREXP");
            EnsureLedger(db, null, "Discount Received", "INDINC");
            EnsureLedger(db, null, "Other Income", "INDINC");
            EnsureLedger(db, null, "Interest Income", "INDINC");
            EnsureLedger(db, null, "Discount Allowed", "INDEXP");
            EnsureLedger(db, null, "Salary & Wages", "INDEXP");
            EnsureLedger(db, null, "Office Rent", "INDEXP");
            EnsureLedger(db, null, "Electricity Expenses", "INDEXP");
            EnsureLedger(db, null, "Telephone & Internet", "INDEXP");
            EnsureLedger(db, null, "Printing & Stationery", "INDEXP");
            EnsureLedger(db, null, "Transportation Expenses", "INDEXP");
            EnsureLedger(db, null, "Repair & Maintenance", "INDEXP");
            EnsureLedger(db, null, "Bank Charges", "INDEXP");
            EnsureLedger(db, null, "Interest Expenses", "INDEXP");
            EnsureLedger(db, null, "Audit Fee", "INDEXP");
            EnsureLedger(db, null, "Depreciation", "INDEXP");
            EnsureLedger(db, null, "Office Expenses", "INDEXP");

            // Written last, so the marker exists only after every group and ledger above has been
            // inserted.
            db.Exec("INSERT INTO settings(key,value) VALUES('coa_seeded','1')");
        }

        /// <summary>
        /// Ensures the system "Cash Sales" and "Cancelled" parties exist, each with
        /// its backing ledger.
        /// </summary>
        private static void SeedSystemParties(Db db)
        {
            // Each system party is found by party_kind rather than by name, so renaming "Cash
            // Sales" does not create a second one. A ledger is synced right after each insert.
            if (db.ScalarLong("SELECT COUNT(*) FROM parties WHERE party_kind='CashSales'") == 0)
            {
                long cs = db.Insert("INSERT INTO parties(name,address,party_type,party_kind) "
                    + "VALUES('Cash Sales','','Customer','CashSales')");
                Accounting.SyncPartyLedger(db, cs);
            }

            if (db.ScalarLong("SELECT COUNT(*) FROM parties WHERE party_kind='Cancelled'") == 0)
            {
                long cc = db.Insert("INSERT INTO parties(name,address,party_type,party_kind) "
                    + "VALUES('Cancelled','','Customer','Cancelled')");
                Accounting.SyncPartyLedger(db, cc);
            }
        }

        #endregion

        /// <summary>
        /// Returns null when the file is usable, otherwise a message. The integrity result must
        /// equal "ok" in any letter case. The table test runs only after the integrity check
        /// passes, and stops at the first missing table.
        /// </summary>
        public static string Validate(Db db)
        {
            string ic = db.IntegrityCheck();
            if (!string.Equals(ic, "ok", StringComparison.OrdinalIgnoreCase))
                return "Integrity check failed: " + ic;

            foreach (string t in RequiredTables)
            {
                if (db.ScalarLong("SELECT COUNT(*) FROM sqlite_master WHERE type='table' AND name=?", t) == 0)
                    return "Missing table '" + t + "' - this is not a BRANOLIO database.";
            }
            return null;
        }
    }

    /// <summary>
    /// Carries only a message; it adds no members beyond the base constructor.
    /// </summary>
    public class BizException : Exception
    {
        public BizException(string m) : base(m) { }
    }

    /// <summary>
    /// Plain data holder for one fiscal_years row; nothing here loads or saves it.
    /// </summary>
    public class FiscalYear
    {
        public long Id;
        public string Name;
        public DateTime Start;
        public DateTime End;
        public bool Closed;

        /// <summary>
        /// Example: a closed year named "X" displays as "X (Closed)", and an open one as just its
        /// Name.
        /// </summary>
        public override string ToString()
        {
            return Name + (Closed ? " (Closed)" : string.Empty);
        }

        /// <summary>
        /// Drops the time part of d before comparing, and both bounds are inclusive. Start and End
        /// are not truncated, so this gives whole-day ranges only when they are stored at midnight.
        /// </summary>
        public bool Contains(DateTime d)
        {
            return d.Date >= Start && d.Date <= End;
        }
    }

    /// <summary>
    /// Plain data holder for the signed-in user; nothing here fills it.
    /// </summary>
    public class Session
    {
        public long UserId;
        public string Username;
        public string FullName;
        public string Role;
        public FiscalYear Fy;
        public DateTime LoginAt;

        /// <summary>
        /// Not initialised here, so it may be null until whoever builds the Session assigns it.
        /// </summary>
        public System.Collections.Generic.Dictionary<string, string> Perms;

        /// <summary>
        /// Exact, case-sensitive match against "Admin", the only admin value the users.role CHECK
        /// allows.
        /// </summary>
        public bool IsAdmin
        {
            get { return Role == "Admin"; }
        }
    }
}
