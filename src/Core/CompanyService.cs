/*
 * Keeps the per-PC index of company database folders and creates new companies. The index is a
 * text file of folder|last-opened lines under AppConfig.DataFolder. ReadList parses it and
 * WriteList rewrites it whole, while a second file lists folders the user removed so that List's
 * folder scan does not add them back. List merges the index with a scan of the root and its
 * Companies directory, then opens each database to read its name, address, PAN and fiscal year.
 * Register, Unregister, Touch, ReplaceFolder and Create all read the index, edit the dictionary
 * and write it back.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Text;

namespace Zenretra.Core
{
    /// <summary>
    /// One entry of the company list as List builds it. Folder is the full path and the key. The
    /// other fields come from the company's own database, or stay at their defaults when the entry
    /// is Missing or Damaged.
    /// </summary>
    public class CompanyInfo
    {
        public string Folder;
        public string Name;
        public string Address;
        public string Pan;
        public string CurrentFy;
        public DateTime? LastOpened;
        public bool Missing;     // registered but the database file is not there
        public bool Damaged;     // present but the database will not open

        public string DbFile { get { return DataPaths.DbFileFor(Folder); } }

        /// <summary>
        /// Builds up to two upper-case first characters from the words of Name, splitting on space,
        /// dot and hyphen and skipping words that start with a symbol. For example, Ram &amp; Sons
        /// gives RS. A null name, or one with no usable word, gives ?.
        /// </summary>
        public string Initials
        {
            get
            {
                string[] parts = (Name ?? "?").Split(new[] { ' ', '.', '-' }, StringSplitOptions.RemoveEmptyEntries);
                string s = string.Empty;
                foreach (string p in parts)
                {
                    if (char.IsLetterOrDigit(p[0])) s += char.ToUpperInvariant(p[0]);
                    if (s.Length == 2) break;
                }
                return s == string.Empty ? "?" : s;
            }
        }
    }

    /// <summary>
    /// The list of companies this PC works with.
    ///
    /// One install of BRANOLIO can hold any number of companies; each one is
    /// simply its own folder holding its database. The list is an index of
    /// those folders:
    ///
    ///   <root>\
    ///       companies.txt                  this index   (created on first use)
    ///       companies_hidden.txt           folders the user removed from the list
    ///       Companies\
    ///           Company A\
    ///           Company B\
    ///
    /// The root is AppConfig.DataFolder. Paths inside the root are stored
    /// relative to it.
    ///
    /// companies.txt is only a convenience - companies under the root are
    /// rediscovered by scanning, and removing an entry deletes no data.
    /// </summary>
    public static class CompanyService
    {
        static string Root { get { return AppConfig.DataFolder; } }
        static string ListFile { get { return Path.Combine(Root, "companies.txt"); } }
        public static string CompaniesDir { get { return Path.Combine(Root, "Companies"); } }

        // ------------------------------------------------------ the index

        static Dictionary<string, DateTime?> ReadList()
        {
            // Keys compare without regard to case, so the same folder written in different case is
            // a single entry.
            var d = new Dictionary<string, DateTime?>(StringComparer.OrdinalIgnoreCase);
            try
            {
                if (File.Exists(ListFile))
                {
                    foreach (string raw in File.ReadAllLines(ListFile))
                    {
                        if (raw.Trim() == string.Empty) continue;
                        string[] p = raw.Split('|');
                        DateTime dt;

                        string folder = p[0].Trim();
                        if (!Path.IsPathRooted(folder)) folder = Path.GetFullPath(Path.Combine(Root, folder));
                        // Each line is folder|last-opened. A relative folder is resolved against
                        // Root, so entries that WriteList stored as relative come back as full
                        // paths. A missing or unparsable time gives null, and when a folder is
                        // repeated its last line wins.
                        d[folder] = p.Length > 1 && DateTime.TryParse(p[1], CultureInfo.InvariantCulture, DateTimeStyles.None, out dt) ? (DateTime?)dt : null;
                    }
                }
            }
            catch { }
            // Any read error is swallowed and the lines parsed so far are returned, so a broken
            // file gives a short or empty list instead of an error.
            return d;
        }

        static void WriteList(Dictionary<string, DateTime?> d)
        {
            Directory.CreateDirectory(Root);
            StringBuilder sb = new StringBuilder();
            // Folders under the root are written relative to it; with root D:\Acc, for example,
            // the key D:\Acc\Companies\Ram_Sons is written as Companies\Ram_Sons. Times use an
            // invariant format, and a null time leaves the part after | empty.
            string rootPrefix = Path.GetFullPath(Root).TrimEnd('\\', '/') + Path.DirectorySeparatorChar;
            foreach (var kv in d)
                sb.AppendLine((kv.Key.StartsWith(rootPrefix, StringComparison.OrdinalIgnoreCase) ? kv.Key.Substring(rootPrefix.Length) : kv.Key) + "|" + (kv.Value.HasValue ? kv.Value.Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) : string.Empty));

            // The text goes to a .tmp file first and is then moved over the old index, so a
            // failure while writing the text leaves the existing index untouched.
            string tmp = ListFile + ".tmp";
            File.WriteAllText(tmp, sb.ToString());
            if (File.Exists(ListFile)) File.Delete(ListFile);
            File.Move(tmp, ListFile);
        }

        // ------------------------------------------------------ discovery

        /// <summary>
        /// Folders the user removed from the list, so that scanning does not offer
        /// them straight back.
        /// </summary>
        static string HiddenFile { get { return Path.Combine(Root, "companies_hidden.txt"); } }

        /// <summary>
        /// Reads one trimmed full path per line. Read errors are swallowed.
        /// </summary>
        static List<string> Hidden()
        {
            List<string> l = new List<string>();
            try { if (File.Exists(HiddenFile)) foreach (string s in File.ReadAllLines(HiddenFile)) if (s.Trim() != string.Empty) l.Add(s.Trim()); }
            catch { }
            return l;
        }

        static void SaveHidden(List<string> l)
        {
            // Write errors are ignored, so a hide or unhide may not persist.
            try { File.WriteAllLines(HiddenFile, l.ToArray()); } catch { }
        }

        static void Unhide(string full)
        {
            List<string> l = Hidden();
            // Matching ignores case, and the file is rewritten only when something was actually
            // removed.
            if (l.RemoveAll(x => string.Equals(x, full, StringComparison.OrdinalIgnoreCase)) > 0) SaveHidden(l);
        }

        /// <summary>
        /// Every company the software knows about: the registered folders, plus any
        /// database found in the root or directly under Companies\ that is not hidden.
        /// Most recently used first.
        /// </summary>
        public static List<CompanyInfo> List()
        {
            Dictionary<string, DateTime?> reg = ReadList();
            bool changed = false;
            List<string> hidden = Hidden();

            // A scanned folder is added only when it is neither registered nor hidden. It gets no
            // last-opened time, and the index is marked for rewriting.
            Action<string> add = delegate(string f)
            {
                if (reg.ContainsKey(f) || hidden.Exists(delegate(string x) { return string.Equals(x, f, StringComparison.OrdinalIgnoreCase); })) return;
                reg[f] = null;
                changed = true;
            };

            // the default folder, and the Companies directory under it
            if (!string.IsNullOrEmpty(Root))
            {
                // The root itself counts as a company when it holds a database, as does each
                // immediate subfolder of Companies. Deeper folders are not scanned.
                if (File.Exists(DataPaths.DbFileFor(Root))) add(Path.GetFullPath(Root));
                if (Directory.Exists(CompaniesDir))
                    foreach (string d in Directory.GetDirectories(CompaniesDir))
                        if (File.Exists(DataPaths.DbFileFor(d))) add(Path.GetFullPath(d));
            }

            // The index is rewritten only when the scan added something. A failed write is
            // ignored, and the same folders are found again on the next call.
            if (changed) { try { WriteList(reg); } catch { } }

            var actual = new List<CompanyInfo>();
            foreach (var kv in reg)
            {
                // Name starts as the folder name. Missing entries keep that name, because their
                // database is never opened.
                CompanyInfo c = new CompanyInfo { Folder = kv.Key, LastOpened = kv.Value, Name = Path.GetFileName(kv.Key.TrimEnd('\\', '/')) };

                if (!File.Exists(c.DbFile)) { c.Missing = true; actual.Add(c); continue; }

                try
                {
                    using (Db db = new Db(c.DbFile, false))
                    {
                        // A settings key that is absent reads as empty text, so a database without
                        // company_name shows a blank name.
                        Func<string, string> get = delegate(string k)
                        {
                            object v = db.Scalar("SELECT value FROM settings WHERE key=?", k);
                            return v == null ? string.Empty : v.ToString();
                        };
                        c.Name = get("company_name");
                        c.Address = get("company_address");
                        c.Pan = get("company_pan");
                        // The current fiscal year is the one named by current_fy_id. Failing that
                        // it is the one with the latest start date, and failing that it is empty.
                        object fy = db.Scalar("SELECT name FROM fiscal_years WHERE id=(SELECT value FROM settings WHERE key='current_fy_id')");
                        if (fy == null) fy = db.Scalar("SELECT name FROM fiscal_years ORDER BY start_date DESC LIMIT 1");
                        c.CurrentFy = fy == null ? string.Empty : fy.ToString();
                    }
                }
                catch { c.Damaged = true; }

                actual.Add(c);
            }

            // most recently used first
            actual.Sort(delegate(CompanyInfo a, CompanyInfo b)
            {
                // The arguments are swapped so the newest comes first. Nullable.Compare ranks null
                // below any time, so companies never opened come last, and ties are sorted by
                // name.
                int c = Nullable.Compare(b.LastOpened, a.LastOpened);
                return c != 0 ? c : string.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase);
            });
            return actual;
        }

        /// <summary>Marks a company as just used.</summary>
        public static void Touch(string folder)
        {
            // With no data folder configured, nothing is recorded.
            if (string.IsNullOrEmpty(Root)) return;
            Dictionary<string, DateTime?> reg = ReadList();
            // The folder is stored as a full path so it matches the keys that ReadList produces.
            reg[Path.GetFullPath(folder)] = DateTime.Now;
            try { WriteList(reg); } catch { }
        }

        /// <summary>Adds an existing database folder to the list (e.g. a backup imported on this PC).</summary>
        public static void Register(string folder)
        {
            // The folder is refused unless it holds a database file and BackupService.Validate
            // returns null for that file. A non-null result is the reason shown to the user.
            if (!File.Exists(DataPaths.DbFileFor(folder)))
                throw new BizException("No BRANOLIO database found in this folder.\n(Expected " + DataPaths.DbFileFor(folder) + ")");

            string chk = BackupService.Validate(DataPaths.DbFileFor(folder));
            if (chk != null)
                throw new BizException("The database in this folder cannot be used:\n" + chk);

            Dictionary<string, DateTime?> reg = ReadList();
            // A folder that is already registered keeps its last-opened time.
            if (!reg.ContainsKey(Path.GetFullPath(folder))) reg[Path.GetFullPath(folder)] = null;
            WriteList(reg);
            // The folder is unhidden so that one the user removed earlier appears in the list
            // again.
            Unhide(Path.GetFullPath(folder));
        }

        /// <summary>
        /// Removes a company from the list. The database file is NEVER deleted.
        /// </summary>
        public static void Unregister(string folder)
        {
            Dictionary<string, DateTime?> reg = ReadList();
            string full = Path.GetFullPath(folder);
            // The index is rewritten only when the folder was listed. The folder is added to the
            // hidden list either way, so the next scan of the root does not bring it back.
            if (reg.Remove(full)) WriteList(reg);

            List<string> h = Hidden();
            if (!h.Contains(full)) { h.Add(full); SaveHidden(h); }
        }

        /// <summary>
        /// Swaps one registered company folder for another, keeping its last-opened
        /// time (or now, if it had none).
        /// </summary>
        public static void ReplaceFolder(string oldFolder, string newFolder)
        {
            if (string.IsNullOrEmpty(Root)) return;
            Dictionary<string, DateTime?> reg = ReadList();
            DateTime? last = null;
            string o = Path.GetFullPath(oldFolder);
            if (reg.ContainsKey(o)) { last = reg[o]; reg.Remove(o); }
            // The old entry's time moves to the new path. When there was no old time, the new
            // entry gets the current time and so sorts to the top of List.
            reg[Path.GetFullPath(newFolder)] = last ?? DateTime.Now;
            WriteList(reg);
        }

        // ------------------------------------------------------ company admin

        /// <summary>
        /// Verifies an active Admin's username/password against a company's own
        /// database, without logging into it.
        /// </summary>
        public static bool VerifyAdmin(string folder, string username, string password)
        {
            // Opens the company's database directly. Only an active Admin row with the trimmed
            // username can match, and its salt and hash go to Security.Verify. When no row
            // matches, the result is false.
            using (Db db = new Db(DataPaths.DbFileFor(folder), false))
            {
                DataTable t = db.Query("SELECT salt, password_hash FROM users WHERE username=? AND role='Admin' AND active=1",
                    (username ?? string.Empty).Trim());
                if (t.Rows.Count == 0) return false;
                return Security.Verify(password ?? string.Empty, (string)t.Rows[0]["salt"], (string)t.Rows[0]["password_hash"]);
            }
        }

        // ------------------------------------------------------ create

        static string Slug(string name)
        {
            // Letters and digits are kept, while space, hyphen and underscore become _. Any other
            // character is marked with \0 and later dropped. For example, Ram & Sons Pvt. Ltd.
            // becomes Ram__Sons_Pvt_Ltd, and then Ram_Sons_Pvt_Ltd after runs of _ collapse. A
            // name made only of symbols gives Company.
            StringBuilder sb = new StringBuilder();
            foreach (char ch in name.Trim())
            {
                sb.Append(char.IsLetterOrDigit(ch) ? ch : (ch == ' ' || ch == '-' || ch == '_') ? '_' : '\0');
            }
            string s = sb.ToString().Replace("\0", string.Empty);
            while (s.Contains("__")) s = s.Replace("__", "_");
            s = s.Trim('_');
            // The result is cut to 40 characters after the ends are trimmed of _.
            if (s.Length > 40) s = s.Substring(0, 40);
            return s == string.Empty ? "Company" : s;
        }

        public static string Create(string name, string address, string pan, int bsYear, string phone = "", string mobile = "", string taxRegime = "VAT")
        {
            // Licence is checked before any validation or any file is created.
            License.EnsureWritable();
            if (string.IsNullOrWhiteSpace(name)) throw new BizException("Company name is required.");
            // An empty PAN is allowed. A PAN that is given must be exactly nine digits, and
            // non-digits are reported before the length.
            if (!string.IsNullOrWhiteSpace(pan))
            {
                foreach (char ch in pan.Trim()) { if (!char.IsDigit(ch)) throw new BizException("PAN/VAT must contain digits only."); }
                if (pan.Trim().Length != 9) throw new BizException("PAN/VAT must be exactly 9 digits.");
            }

            // Names are compared trimmed and without regard to case against every listed company,
            // including Missing ones that carry only their folder name.
            foreach (CompanyInfo c in List())
                if (string.Equals((c.Name ?? string.Empty).Trim(), name.Trim(), StringComparison.OrdinalIgnoreCase))
                    throw new BizException("A company named '" + name.Trim() + "' already exists.");

            string folder = Path.Combine(CompaniesDir, Slug(name));
            int n = 2;
            while (Directory.Exists(folder)) folder = Path.Combine(CompaniesDir, Slug(name) + "_" + (n++));

            // ValidateFolder returns an error message, or null when the folder can be used.
            string err = DataPaths.ValidateFolder(folder);
            if (err != null) throw new BizException(err);

            DataPaths.EnsureFolders(folder);
            using (Db db = new Db(DataPaths.DbFileFor(folder), true))
            {
                // The three UPDATE statements only change keys that already exist after
                // Schema.Create. The later keys use INSERT ... ON CONFLICT, so they are written
                // either way.
                Schema.Create(db);
                db.Exec("UPDATE settings SET value=? WHERE key='company_name'", name.Trim());
                db.Exec("UPDATE settings SET value=? WHERE key='company_address'", (address ?? string.Empty).Trim());
                db.Exec("UPDATE settings SET value=? WHERE key='company_pan'", (pan ?? string.Empty).Trim());
                db.Exec("INSERT INTO settings(key,value) VALUES('company_phone',?) ON CONFLICT(key) DO UPDATE SET value=excluded.value", (phone ?? string.Empty).Trim());
                db.Exec("INSERT INTO settings(key,value) VALUES('company_mobile',?) ON CONFLICT(key) DO UPDATE SET value=excluded.value", (mobile ?? string.Empty).Trim());
                db.Exec("INSERT INTO settings(key,value) VALUES('app_version',?) ON CONFLICT(key) DO UPDATE SET value=excluded.value", AppConfig.AppVersion);
                // Any tax regime other than PAN is stored as VAT. A PAN company also has every
                // product's VAT rate set to 0.
                db.Exec("INSERT INTO settings(key,value) VALUES('tax_regime',?) ON CONFLICT(key) DO UPDATE SET value=excluded.value", taxRegime == "PAN" ? "PAN" : "VAT");
                if (taxRegime == "PAN") db.Exec("UPDATE products SET vat_rate=0");
                // The first fiscal year is built from the given BS year and made current by
                // storing its id as text.
                var fy = FiscalYearService.SuggestNepali(bsYear);
                long fyid = db.Insert("INSERT INTO fiscal_years(name,start_date,end_date) VALUES(?,?,?)", fy.Name, App.D(fy.Start), App.D(fy.End));
                
                db.Exec("INSERT INTO settings(key,value) VALUES('current_fy_id',?) ON CONFLICT(key) DO UPDATE SET value=excluded.value", fyid.ToString());
            }

            // The company is registered with the current time, so it heads the list, and the new
            // folder path is returned.
            Dictionary<string, DateTime?> reg = ReadList();
            reg[Path.GetFullPath(folder)] = DateTime.Now;
            WriteList(reg);
            return folder;
        }
    }
}
