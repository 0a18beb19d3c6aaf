/*
 * Keeps the licence state: a 30-day trial from the first Load, then product keys of 365 days
 * each. The record is plain key=value text kept in several copies (the user's config folder,
 * the machine-wide folder where it can be written, and the data folder); Load reads them all
 * and the most restrictive wins, and every write goes to every copy. Expired, trial-over,
 * invalid and clock-back states are read-only, and so is a company stamped by another
 * installation's trial (trial_owner). Before Load has finished the state is None, which is
 * read-only too. Keys are checked for form here; accepting one is the licence server's job.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text.RegularExpressions;

namespace Zenretra.Core
{
    public static class License
    {
        const int TrialDays = 30;
        const int KeyDays = 365;
        const int WarnDays = 30;
        const string DateFmt = "yyyy-MM-dd";
        const string TimeFmt = "yyyy-MM-dd HH:mm:ss";

        /// <summary>What one licence copy holds; also the merged view of all copies.</summary>
        class Record
        {
            public DateTime? TrialStart;
            public string TrialId;
            public DateTime? LastSeen;
            public DateTime? Expires;
            public bool Verified;
            public List<string> Keys = new List<string>();
            public string Revoked;
        }

        static Record _rec = new Record();
        static bool _loaded, _bad, _clockBack;

        /// <summary>
        /// True until a company fails CheckCompany; App.Close sets it back.
        /// </summary>
        public static bool CompanyOk = true;

        static string UserFile { get { return Path.Combine(AppConfig.ConfigDir, "license.dat"); } }

        /// <summary>
        /// %ProgramData%\BRANOLIO\license.dat. Mono has no ProgramData folder of its own
        /// (CommonApplicationData is /usr/share), so a ProgramData variable is used when set.
        /// </summary>
        static string MachineFile
        {
            get
            {
                string pd = Environment.GetEnvironmentVariable("ProgramData");
                if (string.IsNullOrEmpty(pd)) pd = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
                return Path.Combine(pd, "BRANOLIO", "license.dat");
            }
        }

        /// <summary>The data folder's copy, or null when no data folder is set up.</summary>
        static string DataFile
        {
            get
            {
                string data = AppConfig.DataFolder;
                return !string.IsNullOrWhiteSpace(data) && Directory.Exists(data) ? Path.Combine(data, "branolio_license.dat") : null;
            }
        }

        public static void Load()
        {
            // Fail closed: read-only until the whole load, including the write-back, succeeds.
            _loaded = false;
            Record rec = new Record();
            bool any = false, bad = false, verified = true;
            foreach (string f in new[] { UserFile, MachineFile, DataFile })
            {
                if (f == null || !File.Exists(f)) continue;
                any = true;
                Record r = Read(f);
                if (r == null) { bad = true; continue; }
                Merge(rec, r);
                verified &= r.Verified;
            }
            rec.Verified = any && verified;
            if (!any)
            {
                rec.TrialStart = DateTime.Today;
                rec.TrialId = Guid.NewGuid().ToString("N");
            }
            DateTime now = DateTime.Now;
            bool clockBack = rec.LastSeen.HasValue && now < rec.LastSeen.Value.AddDays(-1);
            if (!rec.LastSeen.HasValue || now > rec.LastSeen.Value) rec.LastSeen = now;
            _rec = rec; _bad = bad; _clockBack = clockBack;
            // A bad copy is not overwritten: that would wipe whatever made it restrictive.
            if (!bad) Save();
            _loaded = true;
        }

        /// <summary>
        /// Earliest trial start and expiry, latest time seen, every used key; revoked when any
        /// copy is.
        /// </summary>
        static void Merge(Record into, Record r)
        {
            if (r.TrialStart.HasValue && (!into.TrialStart.HasValue || r.TrialStart < into.TrialStart))
            {
                into.TrialStart = r.TrialStart;
                into.TrialId = r.TrialId;
            }
            if (r.LastSeen.HasValue && (!into.LastSeen.HasValue || r.LastSeen > into.LastSeen)) into.LastSeen = r.LastSeen;
            if (r.Expires.HasValue && (!into.Expires.HasValue || r.Expires < into.Expires)) into.Expires = r.Expires;
            foreach (string k in r.Keys) if (!into.Keys.Contains(k)) into.Keys.Add(k);
            if (into.Revoked == null) into.Revoked = r.Revoked;
        }

        /// <summary>Null when the file cannot be read or is not a licence record of this program.</summary>
        static Record Read(string file)
        {
            try
            {
                Record r = new Record();
                foreach (string raw in File.ReadAllLines(file))
                {
                    string line = raw.Trim();
                    if (line.Length == 0 || line.StartsWith("#")) continue;
                    int i = line.IndexOf('=');
                    if (i <= 0) return null;
                    string k = line.Substring(0, i), v = line.Substring(i + 1);
                    switch (k)
                    {
                        case "trial_start": r.TrialStart = DateTime.ParseExact(v, DateFmt, CultureInfo.InvariantCulture); break;
                        case "trial_id": r.TrialId = v; break;
                        case "last_seen": r.LastSeen = DateTime.ParseExact(v, TimeFmt, CultureInfo.InvariantCulture); break;
                        case "expires": r.Expires = DateTime.ParseExact(v, DateFmt, CultureInfo.InvariantCulture); break;
                        case "verified": r.Verified = v == "1"; break;
                        case "keys": foreach (string key in v.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)) r.Keys.Add(key); break;
                        case "revoked": r.Revoked = v; break;
                        default: return null;
                    }
                }
                if (!r.TrialStart.HasValue || string.IsNullOrEmpty(r.TrialId)) return null;
                return r;
            }
            catch { return null; }
        }

        /// <summary>
        /// Writes the record to every copy; only the machine-wide copy may fail silently.
        /// </summary>
        static void Save()
        {
            List<string> lines = new List<string>();
            lines.Add("# BRANOLIO licence");
            lines.Add("trial_start=" + _rec.TrialStart.Value.ToString(DateFmt, CultureInfo.InvariantCulture));
            lines.Add("trial_id=" + _rec.TrialId);
            lines.Add("last_seen=" + _rec.LastSeen.Value.ToString(TimeFmt, CultureInfo.InvariantCulture));
            if (_rec.Expires.HasValue) lines.Add("expires=" + _rec.Expires.Value.ToString(DateFmt, CultureInfo.InvariantCulture));
            lines.Add("verified=" + (_rec.Verified ? "1" : "0"));
            if (_rec.Keys.Count > 0) lines.Add("keys=" + string.Join(";", _rec.Keys));
            if (_rec.Revoked != null) lines.Add("revoked=" + _rec.Revoked.Replace("\r", " ").Replace("\n", " "));
            string[] text = lines.ToArray();
            Write(UserFile, text);
            try { Write(MachineFile, text); } catch { }
            string data = DataFile;
            if (data != null) Write(data, text);
        }

        static void Write(string file, string[] lines)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            string tmp = file + ".tmp";
            File.WriteAllLines(tmp, lines);
            if (File.Exists(file)) File.Delete(file);
            File.Move(tmp, file);
        }

        public static LicenseState State
        {
            get
            {
                if (!_loaded) return LicenseState.None;
                if (_bad || _rec.Revoked != null) return LicenseState.Invalid;
                if (_clockBack) return LicenseState.ClockBack;
                if (_rec.Expires.HasValue)
                {
                    int left = DaysLeft;
                    return left < 0 ? LicenseState.Expired : left <= WarnDays ? LicenseState.Expiring : LicenseState.Active;
                }
                return TrialDaysLeft > 0 ? LicenseState.Trial : LicenseState.TrialOver;
            }
        }

        public static bool ReadOnly
        {
            get
            {
                LicenseState s = State;
                return !(s == LicenseState.Active || s == LicenseState.Expiring || s == LicenseState.Trial) || !CompanyOk;
            }
        }

        public static bool Warn
        {
            get { LicenseState s = State; return s == LicenseState.Expiring || s == LicenseState.Trial; }
        }

        public static DateTime? Expires { get { return _rec.Expires; } }

        public static int DaysLeft
        {
            get { return _rec.Expires.HasValue ? (_rec.Expires.Value.Date - DateTime.Today).Days : 0; }
        }

        public static bool IsTrial { get { return _loaded && !_rec.Expires.HasValue && _rec.TrialStart.HasValue; } }

        public static int TrialDaysLeft
        {
            get
            {
                if (!_rec.TrialStart.HasValue) return 0;
                int used = (DateTime.Today - _rec.TrialStart.Value.Date).Days;
                return Math.Max(0, Math.Min(TrialDays, TrialDays - used));
            }
        }

        public static ICollection<string> UsedKeys { get { return _rec.Keys.AsReadOnly(); } }

        /// <summary>A clause in lower case that completes "read-only because ..." or "licence ...".</summary>
        public static string StateText()
        {
            string exp = _rec.Expires.HasValue ? _rec.Expires.Value.ToString(DateFmt, CultureInfo.InvariantCulture) : string.Empty;
            switch (State)
            {
                case LicenseState.Active:
                case LicenseState.Expiring:
                    if (!CompanyOk) break;
                    return "expires on " + exp + " (" + DaysLeft + " days left).";
                case LicenseState.Trial:
                    if (!CompanyOk) break;
                    return "free trial, " + TrialDaysLeft + " days left.";
                case LicenseState.TrialOver: return "the free trial has ended.";
                case LicenseState.Expired: return "the licence expired on " + exp + ".";
                case LicenseState.ClockBack:
                    return "the computer clock was set back (BRANOLIO last ran on " + _rec.LastSeen.Value.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture) + "). Please correct the date and time.";
                case LicenseState.Invalid:
                    return _rec.Revoked != null ? "the licence was withdrawn by the licence server: " + _rec.Revoked : "the licence data is not valid.";
                default: return "the licence has not been checked yet.";
            }
            return "this company was created under the free trial of another installation.";
        }

        public static string ShortText()
        {
            LicenseState s = State;
            if (s == LicenseState.ClockBack) return "Read-only - check the clock";
            if (ReadOnly) return "Read-only - add key";
            if (s == LicenseState.Trial) return "Trial - " + TrialDaysLeft + " days left";
            return "Licensed - " + DaysLeft + " days left";
        }

        public static void EnsureWritable()
        {
            if (ReadOnly)
                throw new BizException("BRANOLIO is in read-only mode because " + StateText() +
                    "\nYou can still view, print and export reports and take backups. To make changes, add a product key in System > License & Updates.");
        }

        /// <summary>Upper case without spaces, grouped PPPP-XXXXX-XXXXX-XXXXX when it has that many characters.</summary>
        public static string Pretty(string key)
        {
            string s = Regex.Replace(key ?? string.Empty, @"\s", string.Empty).ToUpperInvariant();
            string plain = s.Replace("-", string.Empty);
            if (plain.Length != 19) return s;
            return plain.Substring(0, 4) + "-" + plain.Substring(4, 5) + "-" + plain.Substring(9, 5) + "-" + plain.Substring(14, 5);
        }

        /// <summary>The key's form only: KSAN- or SNVA- and three groups of five letters or digits.</summary>
        public static bool IsValidKey(string key)
        {
            return Regex.IsMatch(Pretty(key), @"^(KSAN|SNVA)(-[A-Z0-9]{5}){3}$");
        }

        /// <summary>
        /// Installs a key the licence server did not refuse: until expires when the server gave a
        /// date, otherwise 365 days from the later of today and the current expiry.
        /// </summary>
        public static void Activate(string key, DateTime? expires)
        {
            if (!IsValidKey(key)) throw new BizException("This product key is not valid (format KSAN-XXXXX-XXXXX-XXXXX).");
            if (!_loaded) Load();
            string k = Pretty(key);
            if (_rec.Keys.Contains(k)) throw new BizException("This key has already been used on this computer.");
            DateTime from = DateTime.Today;
            if (_rec.Expires.HasValue && _rec.Expires.Value.Date > from) from = _rec.Expires.Value.Date;
            _rec.Expires = expires.HasValue ? expires.Value.Date : from.AddDays(KeyDays);
            _rec.Verified = expires.HasValue;
            _rec.Keys.Add(k);
            _rec.Revoked = null;
            if (!_rec.TrialStart.HasValue) { _rec.TrialStart = DateTime.Today; _rec.TrialId = Guid.NewGuid().ToString("N"); }
            Save();
            _bad = false;
        }

        /// <summary>Records the licence server's verdict on the installed key.</summary>
        public static void ApplyOnline(bool ok, DateTime expires, string message, bool revoke)
        {
            if (revoke) _rec.Revoked = string.IsNullOrEmpty(message) ? "the key was revoked." : message;
            else if (ok) { _rec.Expires = expires.Date; _rec.Verified = true; }
            else return;
            Save();
        }

        /// <summary>
        /// During the trial a company belongs to the trial that first opened it: an unstamped
        /// company is stamped with this installation's trial id, and one stamped by another trial
        /// is read-only. Under a product key the stamp is not checked.
        /// </summary>
        public static void CheckCompany(Db db)
        {
            CompanyOk = true;
            if (db == null || !_loaded || _rec.Expires.HasValue || string.IsNullOrEmpty(_rec.TrialId)) return;
            string owner = Convert.ToString(db.Scalar("SELECT value FROM settings WHERE key='trial_owner'"));
            if (string.IsNullOrEmpty(owner))
                db.Exec("INSERT INTO settings(key,value) VALUES('trial_owner',?) ON CONFLICT(key) DO UPDATE SET value=excluded.value", _rec.TrialId);
            else
                CompanyOk = owner == _rec.TrialId;
        }
    }
}
