/*
 * Cuts and prunes per-company backups of the accounting database and reads them back for restore.
 * Run walks every company from CompanyService.List and compares the database's last write time
 * with the newest dated backup in that company's sub-folder. For each company that needs a copy it
 * calls Make, which snapshots, validates, zips, optionally encrypts and writes the file, and then
 * Prune trims that folder. Settings are strings in AppConfig that are read fresh on every property
 * access, and the _running flag keeps two runs from overlapping. ExtractToTemp reverses Make: it
 * detects the header, checks the MAC, decrypts and unzips the database entry to a temp file.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace Zenretra.Core
{
    /// <summary>
    /// Scheduled, rolling backup of every company.  One shared folder holds a sub-folder per
    /// company; a new file is cut when the company changed since its newest backup, and a rolling
    /// set of them is kept (the last N plus one per month for a few months).
    ///
    /// The file is an ordinary .zip of the company database ("branolio.db") with an optional
    /// password wrapping.  This code only ever writes into the chosen folder.
    ///
    /// ENCRYPTED FORMAT:
    ///   "SANBAK1\0" | salt 16 | iv 16 | AES-256-CBC ciphertext | HMAC-SHA256 32
    ///   keys = first 64 bytes of PBKDF2-HMAC-SHA256(password, salt, 100000)
    ///   mac  = HMAC-SHA256 over salt..ciphertext ; encrypt-then-MAC.
    /// </summary>
    public static class AutoBackup
    {
        /// <summary>The on-disk folder keeps its old name so every existing backup is still visible.</summary>
        public const string SubFolder = "BRANOLIO Backup";
        /// <summary>
        /// Matches the _yyyyMMdd_HHmm stamp only when it sits directly before the extension. A name
        /// with a _2-style suffix after the time, or a leftover .part file, does not match, so
        /// StampOf returns null for it and Prune and NewestBackup ignore it.
        /// </summary>
        private static readonly Regex NameRx = new Regex(
            @"_(\d{8})_(\d{4})\.(zip|branolio|sanbak)$", RegexOptions.IgnoreCase);
        /// <summary>
        /// Eight-byte header that starts every encrypted file; IsEncrypted compares a file's first
        /// bytes against it, and Encrypt and Decrypt place or skip their data after it.
        /// </summary>
        private static readonly byte[] Magic = Encoding.ASCII.GetBytes("SANBAK1\0");
        /// <summary>
        /// How many months back Prune keeps one file per month, counted from the first of the
        /// current month.
        /// </summary>
        private const int MonthsKept = 6;
        /// <summary>
        /// Extra entropy for DPAPI; Protect and Unprotect must get the same bytes, so changing it
        /// makes the stored password unreadable and Password then returns "".
        /// </summary>
        private static readonly byte[] Entropy = Encoding.UTF8.GetBytes("ZENRETRA-AUTOBACKUP");

        // ===== Config (app-wide; AppConfig strings) =====
        public static string Folder
        {
            // A missing setting reads as ""; Enabled and Run treat "" as not set.
            get { return AppConfig.Get("autobk_folder") ?? ""; }
            set { AppConfig.Set("autobk_folder", value ?? ""); }
        }
        /// <summary>
        /// A missing or non-numeric stored value reads as 0 through Int, which turns scheduling
        /// off.
        /// </summary>
        public static int Days               // auto-backup cut at most once every N days; 0 = OFF
        { get { return Int("autobk_days", 0); } set { AppConfig.Set("autobk_days", value.ToString(CultureInfo.InvariantCulture)); } }
        /// <summary>
        /// Clamped to 3..30 on both read and write, so a stored 1 reads as 3 and 100 as 30; a
        /// missing value reads as 10.
        /// </summary>
        public static int Keep               // rolling copies kept per company (daily)
        { get { return Math.Max(3, Math.Min(30, Int("autobk_keep", 10))); }
          set { AppConfig.Set("autobk_keep", Math.Max(3, Math.Min(30, value)).ToString(CultureInfo.InvariantCulture)); } }
        /// <summary>
        /// Any stored value other than 1 means off; a missing value defaults to on.
        /// </summary>
        public static bool KeepMonthly
        { get { return Int("autobk_monthly", 1) == 1; } set { AppConfig.Set("autobk_monthly", value ? "1" : "0"); } }
        /// <summary>
        /// Stored as invariant local-time text; an empty or unparsable value reads as null, which
        /// Due treats as never run, and setting null writes "".
        /// </summary>
        public static DateTime? LastRun      // finish time of the last run (any company, ok or not)
        {
            get
            {
                DateTime t;
                return DateTime.TryParseExact(AppConfig.Get("autobk_last") ?? "", "yyyy-MM-dd HH:mm:ss",
                    CultureInfo.InvariantCulture, DateTimeStyles.None, out t) ? (DateTime?)t : null;
            }
            set { AppConfig.Set("autobk_last", value.HasValue ? value.Value.ToString("yyyy-MM-dd HH:mm:ss",
                CultureInfo.InvariantCulture) : ""); }
        }
        /// <summary>
        /// Run writes the first failure of the last run here, or "" after a run with no failures.
        /// </summary>
        public static string LastError
        { get { return AppConfig.Get("autobk_error") ?? ""; } set { AppConfig.Set("autobk_error", value ?? ""); } }

        /// <summary>Password - stored DPAPI-encrypted per Windows user.  "" = unencrypted .zip.</summary>
        public static string Password
        {
            get
            {
                string s = AppConfig.Get("autobk_pass") ?? "";
                if (s == "") return "";
                // A value that is not valid base64 or cannot be unprotected for this Windows user
                // also reads as "" through the catch; Run then refuses to back up.
                try { return Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(s), Entropy, DataProtectionScope.CurrentUser)); }
                catch { return ""; }
            }
            set
            {
                // Null or empty clears the setting instead of protecting an empty string.
                if (string.IsNullOrEmpty(value)) { AppConfig.Set("autobk_pass", ""); return; }
                AppConfig.Set("autobk_pass", Convert.ToBase64String(ProtectedData.Protect(
                    Encoding.UTF8.GetBytes(value), Entropy, DataProtectionScope.CurrentUser)));
            }
        }
        /// <summary>
        /// Anything missing or not parsable as an integer yields def.
        /// </summary>
        private static int Int(string k, int def) { int v; return int.TryParse(AppConfig.Get(k) ?? "", out v) ? v : def; }

        // ===== Scheduling =====
        public static bool Enabled { get { return Days > 0 && Folder != ""; } }

        /// <summary>A scheduled run is due when the last run is at least N days old (or none ran yet).</summary>
        public static bool Due { get { return Enabled && (!LastRun.HasValue || (DateTime.Now - LastRun.Value).TotalDays >= Days - 0.01); } }
        /// <summary>
        /// 0 = idle, 1 = run in progress; Run flips it with Interlocked.Exchange so only one caller
        /// enters at a time.
        /// </summary>
        private static int _running;
        public static bool Running { get { return _running != 0; } }

        /// <summary>
        /// With Folder "" Path.Combine yields just SubFolder, a relative path, which is why Run
        /// checks Folder before using it.
        /// </summary>
        public static string Root { get { return Path.Combine(Folder, AutoBackup.SubFolder); } }

        public static string LastRunText
        {
            get
            {
                if (!LastRun.HasValue) return "never";
                // Counts calendar days, not elapsed hours: a run at 23:50 shows as yesterday ten
                // minutes later, and a run three dates back shows "3 days ago".
                int days = (DateTime.Today - LastRun.Value.Date).Days;
                return days == 0 ? "today " + LastRun.Value.ToString("h:mm tt", CultureInfo.InvariantCulture)
                    : days == 1 ? "yesterday" : days + " days ago";
            }
        }

        /// <summary>The company's backup folder key: the company folder's name, with anything but
        /// letters, digits, '_' and '-' replaced by '_'.</summary>
        private static string FolderKey(string companyFolder)
        {
            // TrimEnd drops a trailing separator so GetFileName returns the last folder name
            // instead of "". Example: C:\Data\My Shop.\ gives "My_Shop_".
            string name = Path.GetFileName(companyFolder.TrimEnd('\\', '/'));
            StringBuilder sb = new StringBuilder();
            foreach (char c in name) sb.Append(char.IsLetterOrDigit(c) || c == '_' || c == '-' ? c : '_');
            // An empty name, such as from a drive root, falls back to "Company".
            return sb.Length == 0 ? "Company" : sb.ToString();
        }

        // ===== Engine =====
        public class Result
        {
            /// <summary>
            /// Companies counts every listed company, including missing or damaged ones, which Run
            /// passes over without counting them as skipped or failed.
            /// </summary>
            public int Companies, Done, Skipped, Failed, Deleted;
            public List<string> Errors = new List<string>();
            public string Summary
            {
                // Example: Done 2, Skipped 5, Failed 1, Deleted 3 gives "2 backed up, 5 unchanged,
                // 1 failed, 3 old backup(s) removed."
                get { return Done + " backed up, " + Skipped + " unchanged" + (Failed > 0 ? ", " + Failed + " failed" : "")
                    + (Deleted > 0 ? ", " + Deleted + " old backup(s) removed" : "") + "."; }
            }
        }

        /// <summary>Run the backup.  all=false skips a company unchanged since its newest backup;
        /// all=true = "Back up now": every company.</summary>
        public static Result Run(bool all, Action<string> progress)
        {
            Result r = new Result();
            // Exchange returns the old value, so a concurrent second call sees 1 and returns at
            // once with only an error; because this happens before the try, it neither clears the
            // other run's flag nor touches LastRun or LastError.
            if (Interlocked.Exchange(ref _running, 1) == 1) { r.Errors.Add("A backup is already running."); return r; }
            try
            {
                string root = Root;
                if (Folder == "" || !Directory.Exists(Folder))
                    throw new BizException("Backup folder not found: " + (Folder == "" ? "(not set)" : Folder)
                        + "\nIs Google Drive running / the drive connected?");
                string legacy = Path.Combine(Folder, "ZENRETRA Backup");
                // If root is absent but the folder at legacy exists, that folder is renamed to
                // root; if the rename fails, this run writes into the legacy folder instead.
                if (!Directory.Exists(root) && Directory.Exists(legacy)) { try { Directory.Move(legacy, root); } catch { root = legacy; } }
                Directory.CreateDirectory(root);
                // Read once so every company in this run uses the same password; "" means plain
                // .zip output. A stored password that can't be read stops the run rather than
                // writing unencrypted copies.
                string pass = Password;
                if (pass == "" && (AppConfig.Get("autobk_pass") ?? "") != "")
                    throw new BizException("The backup password can't be read for this Windows user. Set it again on the Backup page.");
                List<CompanyInfo> companies = CompanyService.List();
                r.Companies = companies.Count;
                // n counts every listed company, including skipped ones, so the progress text
                // shows the position in the full list.
                int n = 0;
                foreach (CompanyInfo c in companies)
                {
                    n++;
                    if (c.Missing || c.Damaged) continue;
                    string key = FolderKey(c.Folder);
                    string dir = Path.Combine(root, key);
                    // Errors are caught per company so one failure does not stop the rest; each is
                    // recorded under the company name, or the folder key when the name is empty.
                    try
                    {
                        DateTime changed = LastChange(c.DbFile);
                        DateTime? newest = NewestBackup(dir);
                        // When not forced, a company counts as unchanged if its last DB or journal
                        // write is no later than the newest backup's write time. With no backup
                        // yet, newest is null and the company is always backed up.
                        if (!all && newest.HasValue && changed <= newest.Value) { r.Skipped++; continue; }
                        if (progress != null) progress("Backing up " + n + "/" + companies.Count + ": "
                            + (c.Name == "" ? key : c.Name));
                        // Created only when a backup is actually written, so skipped companies get
                        // no empty folder.
                        Directory.CreateDirectory(dir);
                        Make(c.DbFile, dir, key, pass);
                        r.Done++;
                        // Pruning runs only after a successful Make, so a failed write never
                        // removes old copies.
                        r.Deleted += Prune(dir);
                    }
                    catch (Exception ex) { r.Failed++; r.Errors.Add((c.Name == "" ? key : c.Name) + ": " + ex.Message); }
                }
                // Set even when some companies failed, so Due waits a full period before the next
                // try. It stays unset when the run throws before the loop finishes.
                LastRun = DateTime.Now;
                // Show the FIRST failure as "last issue" until the next clean run.
                LastError = r.Failed > 0 ? r.Errors[0] : "";
            }
            catch (Exception ex) { r.Errors.Add(ex.Message); LastError = ex.Message; }
            finally { Interlocked.Exchange(ref _running, 0); }
            return r;
        }

        /// <summary>Most recent write time of a company's DB + journal = the last real change.</summary>
        private static DateTime LastChange(string dbFile)
        {
            // A newer write time on the -journal file beside the DB counts as the change time. For
            // a missing file GetLastWriteTime returns a fixed early date instead of throwing, so
            // such a company counts as unchanged once any backup exists.
            DateTime t = File.GetLastWriteTime(dbFile);
            string j = dbFile + "-journal";
            if (File.Exists(j) && File.GetLastWriteTime(j) > t) t = File.GetLastWriteTime(j);
            return t;
        }

        /// <summary>The timestamp a backup file carries in its NAME (yyyyMMdd_HHmm). null = a
        /// non-dated name.</summary>
        public static DateTime? StampOf(string file)
        {
            // Groups 1 and 2 are the date and time digits; joined, the twelve digits parse as
            // yyyyMMddHHmm, so an impossible value such as month 13 yields null even when the
            // pattern matched.
            Match m = NameRx.Match(file);
            DateTime d;
            return m.Success && DateTime.TryParseExact(m.Groups[1].Value + m.Groups[2].Value, "yyyyMMddHHmm",
                CultureInfo.InvariantCulture, DateTimeStyles.None, out d) ? (DateTime?)d : null;
        }

        /// <summary>
        /// The name stamp only selects backup files; the comparison itself uses file write times,
        /// so a copied or touched file counts by its disk time, not its name.
        /// </summary>
        private static DateTime? NewestBackup(string dir)
        {
            // No folder yet means no backup, so Run backs the company up.
            if (!Directory.Exists(dir)) return null;
            DateTime? latest = null, t;
            foreach (string f in Directory.GetFiles(dir))
            {
                t = StampOf(f);
                if (!t.HasValue) continue;
                DateTime when = File.GetLastWriteTime(f);
                if (!latest.HasValue || when > latest.Value) latest = when;
            }
            return latest;
        }

        /// <summary>Write one backup under a new, time-stamped name.</summary>
        private static void Make(string dbFile, string dir, string key, string pass)
        {
            // Zipping works from a uniquely named temp copy rather than the live database file.
            string snap = Path.Combine(Path.GetTempPath(), "branolio_ab_" + Guid.NewGuid().ToString("N") + ".db");
            try
            {
                using (Db db = new Db(dbFile, false)) db.BackupTo(snap);
                // A non-null result from Validate explains why the snapshot is bad; throwing here
                // leaves the backup folder untouched, and the finally still removes the snapshot.
                string bad = BackupService.Validate(snap);
                if (bad != null) throw new BizException("verification failed: " + bad);

                // Minute resolution: a second backup in the same minute collides with the first,
                // and the loop below adds _2, _3 and so on; .branolio marks encrypted output.
                string stamp = DateTime.Now.ToString("yyyyMMdd_HHmm", CultureInfo.InvariantCulture);
                string ext = pass == "" ? ".zip" : ".branolio";
                string full = Path.Combine(dir, key + "_" + stamp + ext);
                for (int i = 2; File.Exists(full); i++)
                    full = Path.Combine(dir, key + "_" + stamp + "_" + i + ext);
                byte[] plain = ZipBytes(snap);
                // The whole zip is held in memory, and encryption makes a second full copy before
                // the write.
                byte[] outBytes = pass == "" ? plain : Encrypt(plain, pass);
                // Write-then-rename into place: an interrupted write leaves only a .part file,
                // never a half-written backup.
                string tmp = full + ".part";
                File.WriteAllBytes(tmp, outBytes);
                // If the move throws, the .part file stays behind; its name does not match NameRx,
                // so Prune and NewestBackup ignore it.
                File.Move(tmp, full);
            }
            finally { try { File.Delete(snap); } catch { } }
        }

        /// <summary>
        /// Builds the zip in memory with a single branolio.db entry. leaveOpen true keeps ms usable
        /// after the archive is disposed; disposing the archive is what writes the zip's central
        /// directory, so ToArray must come after the inner using.
        /// </summary>
        private static byte[] ZipBytes(string dbPath)
        {
            using (MemoryStream ms = new MemoryStream())
            {
                using (ZipArchive z = new ZipArchive(ms, ZipArchiveMode.Create, true))
                {
                    ZipArchiveEntry e = z.CreateEntry("branolio.db", CompressionLevel.Optimal);
                    using (Stream es = e.Open()) using (FileStream fs = File.OpenRead(dbPath)) fs.CopyTo(es);
                }
                return ms.ToArray();
            }
        }

        /// <summary>Delete backups beyond the rolling window: the newest Keep files, plus (when
        /// KeepMonthly) the newest file of each month since the start of the month MonthsKept back.</summary>
        public static int Prune(string dir)
        {
            // Only files whose names carry a stamp take part; any other file in the folder is
            // never deleted.
            List<KeyValuePair<string, DateTime>> files = new List<KeyValuePair<string, DateTime>>();
            foreach (string f in Directory.GetFiles(dir))
            {
                DateTime? t = StampOf(f);
                if (t.HasValue) files.Add(new KeyValuePair<string, DateTime>(f, t.Value));
            }
            // Sorted newest first by name stamp, not by write time, so the first Keep entries are
            // the most recent copies.
            files.Sort((a, b) => b.Value.CompareTo(a.Value));
            HashSet<string> keep = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            // Example: Keep 10 with 25 stamped files keeps the 10 newest here.
            for (int i = 0; i < files.Count && i < Keep; i++) keep.Add(files[i].Key);
            if (KeepMonthly)
            {
                // Window start is the first of the current month minus MonthsKept; in July that is
                // the first of January, covering seven months including the current one.
                DateTime from = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1).AddMonths(-MonthsKept);
                HashSet<string> months = new HashSet<string>();
                foreach (var kv in files)
                {
                    if (kv.Value < from) continue;
                    // Because the list is newest first, the first file seen for each yyyy-MM is
                    // that month's newest; HashSet.Add returns false for the later ones.
                    if (months.Add(kv.Value.ToString("yyyy-MM", CultureInfo.InvariantCulture))) keep.Add(kv.Key);
                }
            }
            int deleted = 0;
            foreach (var kv in files)
                if (!keep.Contains(kv.Key))
                    try { File.Delete(kv.Key); deleted++; } catch { }
            return deleted;
        }

        // ===== Encryption =====
        private static byte[] Encrypt(byte[] plain, string pass)
        {
            // A fresh random salt and IV per file make two encryptions of the same zip with the
            // same password differ.
            byte[] salt = new byte[16];
            byte[] iv = new byte[16];
            using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
            {
                rng.GetBytes(salt);
                rng.GetBytes(iv);
            }
            byte[] encKey, macKey;
            // The first 32 derived bytes become the AES-256 key and the next 32 the HMAC key.
            Keys(pass, salt, out encKey, out macKey);
            byte[] cipher;
            using (Aes aes = Aes.Create())
            {
                aes.Key = encKey;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;
                using (ICryptoTransform tr = aes.CreateEncryptor()) cipher = tr.TransformFinalBlock(plain, 0, plain.Length);
            }
            using (MemoryStream ms = new MemoryStream())
            {
                ms.Write(Magic, 0, Magic.Length);
                ms.Write(salt, 0, 16);
                ms.Write(iv, 0, 16);
                ms.Write(cipher, 0, cipher.Length);
                byte[] body = ms.ToArray();
                byte[] mac;
                // The offset and count skip the header bytes; ms is still positioned at its end
                // after ToArray, so the MAC is appended after the ciphertext.
                using (HMACSHA256 h = new HMACSHA256(macKey)) mac = h.ComputeHash(body, Magic.Length, body.Length - Magic.Length);
                ms.Write(mac, 0, mac.Length);
                return ms.ToArray();
            }
        }

        private static byte[] Decrypt(byte[] data, string pass)
        {
            // Smallest accepted size is the header, salt and IV, one 16-byte AES block and the
            // 32-byte MAC; with the 8-byte header that is 88 bytes.
            int min = Magic.Length + 32 + 16 + 32;
            if (data.Length < min) throw new BizException("The backup file is damaged.");
            byte[] salt = new byte[16];
            byte[] iv = new byte[16];
            // The header bytes are not checked here; ExtractToTemp calls this only after
            // IsEncrypted has matched them.
            Buffer.BlockCopy(data, Magic.Length, salt, 0, 16);
            Buffer.BlockCopy(data, Magic.Length + 16, iv, 0, 16);
            byte[] encKey, macKey;
            Keys(pass, salt, out encKey, out macKey);
            byte[] mac;
            // The MAC is recomputed over everything between the header and the trailing 32 bytes,
            // the same span Encrypt covered.
            using (HMACSHA256 h = new HMACSHA256(macKey)) mac = h.ComputeHash(data, Magic.Length, data.Length - Magic.Length - 32);
            int diff = 0;
            // Every byte is compared whatever earlier bytes did, so the loop's time does not
            // depend on where the first difference lies.
            for (int i = 0; i < 32; i++) diff |= mac[i] ^ data[data.Length - 32 + i];
            // A wrong password and a corrupted file both fail here, before any decryption runs.
            if (diff != 0) throw new BizException("Wrong password (or the backup file is damaged).");
            // Ciphertext starts after the header, salt and IV and ends before the 32-byte MAC.
            int start = Magic.Length + 32;
            int len = data.Length - start - 32;
            using (Aes aes = Aes.Create())
            {
                aes.Key = encKey;
                aes.IV = iv;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;
                using (ICryptoTransform tr = aes.CreateDecryptor()) return tr.TransformFinalBlock(data, start, len);
            }
        }

        private static void Keys(string pass, byte[] salt, out byte[] enc, out byte[] mac)
        {
            // The 100000 iterations and the 64-byte length must match between Encrypt and Decrypt,
            // or existing files fail the MAC check.
            byte[] k = Pbkdf2(Encoding.UTF8.GetBytes(pass), salt, 100000, 64);
            enc = new byte[32];
            mac = new byte[32];
            Buffer.BlockCopy(k, 0, enc, 0, 32);
            Buffer.BlockCopy(k, 32, mac, 0, 32);
        }

        /// <summary>PBKDF2 with HMAC-SHA256.</summary>
        public static byte[] Pbkdf2(byte[] pass, byte[] salt, int iterations, int length)
        {
            byte[] result = new byte[length];
            using (HMACSHA256 h = new HMACSHA256(pass))
            {
                // Number of 32-byte HMAC-SHA256 blocks, rounded up: length 64 gives 2, and length
                // 40 also gives 2 with only 8 bytes used from the second.
                int blocks = (length + 31) / 32;
                for (int block = 1; block <= blocks; block++)
                {
                    byte[] input = new byte[salt.Length + 4];
                    Buffer.BlockCopy(salt, 0, input, 0, salt.Length);
                    // The block index is appended after the salt as a 4-byte big-endian integer.
                    input[salt.Length] = (byte)(block >> 24);
                    input[salt.Length + 1] = (byte)(block >> 16);
                    input[salt.Length + 2] = (byte)(block >> 8);
                    input[salt.Length + 3] = (byte)block;
                    byte[] u = h.ComputeHash(input);
                    // t accumulates the XOR of every iteration's output, while u carries the
                    // chained HMAC value into the next round.
                    byte[] t = (byte[])u.Clone();
                    for (int i = 1; i < iterations; i++)
                    {
                        u = h.ComputeHash(u);
                        for (int j = 0; j < 32; j++) t[j] ^= u[j];
                    }
                    // The last block is cut to what remains of length.
                    Buffer.BlockCopy(t, 0, result, (block - 1) * 32, Math.Min(32, length - (block - 1) * 32));
                }
            }
            return result;
        }

        /// <summary>
        /// True only when the file's first bytes equal Magic; a short, missing or unreadable file
        /// gives false and is then treated as a plain zip.
        /// </summary>
        public static bool IsEncrypted(string path)
        {
            try
            {
                using (FileStream fs = File.OpenRead(path))
                {
                    byte[] head = new byte[Magic.Length];
                    return fs.Read(head, 0, head.Length) == head.Length
                        && Encoding.ASCII.GetString(head) == Encoding.ASCII.GetString(Magic);
                }
            }
            catch { return false; }
        }

        /// <summary>Unpack a backup's database into a temp file (decrypting first when needed).</summary>
        public static string ExtractToTemp(string path, string pass)
        {
            // Reads the whole file into memory; IsEncrypted then reopens the same path just to
            // check the header.
            byte[] data = File.ReadAllBytes(path);
            if (IsEncrypted(path))
            {
                // An encrypted file with no password stops here instead of failing later with a
                // wrong-password MAC error.
                if (string.IsNullOrEmpty(pass)) throw new BizException("This backup is protected with a password.");
                data = Decrypt(data, pass);
            }
            // The caller receives this temp path and owns the file; nothing here deletes it.
            string tmp = Path.Combine(Path.GetTempPath(), "branolio_restore_" + Guid.NewGuid().ToString("N") + ".db");
            using (MemoryStream ms = new MemoryStream(data))
            using (ZipArchive z = new ZipArchive(ms, ZipArchiveMode.Read))
            {
                // Either entry name is accepted; a zip with neither is rejected.
                ZipArchiveEntry e = z.GetEntry("branolio.db") ?? z.GetEntry("zenretra.db");
                if (e == null) throw new BizException("This file is not a BRANOLIO backup.");
                using (Stream es = e.Open()) using (FileStream fs = File.Create(tmp)) es.CopyTo(fs);
            }
            return tmp;
        }
    }
}
