/*
 * Keeps a small key=value settings file under the user's roaming application data folder, chiefly
 * the data folder path, and derives the standard folder layout beneath that path. Every Get
 * re-reads the whole file and every Set rewrites it through a temporary file, so nothing is cached
 * between calls. MigrateFromZenretra copies settings and licence files from the older edition's
 * locations only where the new file is missing. It must therefore run before the first Set for the
 * old values to carry over. DataPaths needs Root assigned before its folder properties are read.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace Zenretra.Core
{
    /// <summary>Tiny key=value file in AppData that points the program to the data folder.</summary>
    public static class AppConfig
    {
        public static string ConfigDir
        {
            get { return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "BRANOLIO"); }
        }
        private static string ConfigFile { get { return Path.Combine(ConfigDir, "branolio.config"); } }

        /// <summary>One-time migration for users upgrading from ZENRETRA ERP: if no BRANOLIO config
        /// exists yet, copy the old one (and the old licence, user-level and machine-level) so
        /// the customer's existing data folder and activation carry over untouched.</summary>
        public static void MigrateFromZenretra()
        {
            // Each step is independent: CopyOnce swallows its own errors, and the outer catch
            // covers failures in resolving folders or reading the config.
            try
            {
                string oldRoam = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ZENRETRA");
                CopyOnce(Path.Combine(oldRoam, "zenretra.config"), ConfigFile);
                CopyOnce(Path.Combine(oldRoam, "license.dat"), Path.Combine(ConfigDir, "license.dat"));
                string oldMachine = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
                CopyOnce(Path.Combine(oldMachine, "ZENRETRA", "license.dat"),
                         Path.Combine(oldMachine, "BRANOLIO", "license.dat"));
                // Licence file kept in the data folder.
                string data = DataFolder;
                if (!string.IsNullOrWhiteSpace(data) && Directory.Exists(data))
                    CopyOnce(Path.Combine(data, "zenretra_license.dat"), Path.Combine(data, "branolio_license.dat"));
            }
            catch { /* migration must never block startup */ }
        }

        private static void CopyOnce(string from, string to)
        {
            try
            {
                // Copies only when the source exists and the target does not, so an existing new
                // file is never overwritten and repeat runs do nothing.
                if (!File.Exists(from) || File.Exists(to)) return;
                Directory.CreateDirectory(Path.GetDirectoryName(to));
                File.Copy(from, to);
            }
            catch { }
        }

        /// <summary>
        /// Keys compare case-insensitively. Only the first '=' splits a line, so values may contain
        /// '='. Lines with no '=' or starting with '=' are skipped, a repeated key keeps its last
        /// value, and a read error yields an empty dictionary.
        /// </summary>
        private static Dictionary<string, string> Load()
        {
            Dictionary<string, string> d = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            try
            {
                if (File.Exists(ConfigFile))
                    foreach (string line in File.ReadAllLines(ConfigFile))
                    {
                        int i = line.IndexOf('=');
                        if (i > 0) d[line.Substring(0, i).Trim()] = line.Substring(i + 1).Trim();
                    }
            }
            catch { }
            return d;
        }

        public static string Get(string key)
        {
            Dictionary<string, string> d = Load();
            // Returns null for a missing key or an unreadable file.
            string v; return d.TryGetValue(key, out v) ? v : null;
        }

        public static void Set(string key, string value)
        {
            Dictionary<string, string> d = Load();
            // A null value is stored as an empty string, so Get then returns empty rather than
            // null.
            d[key] = value ?? string.Empty;
            Directory.CreateDirectory(ConfigDir);
            List<string> lines = new List<string>();
            foreach (KeyValuePair<string, string> kv in d) lines.Add(kv.Key + "=" + kv.Value);
            // Writing the whole file to the .tmp path first means a failed write leaves the
            // previous config untouched.
            string tmp = ConfigFile + ".tmp";
            File.WriteAllLines(tmp, lines.ToArray());
            if (File.Exists(ConfigFile)) File.Delete(ConfigFile);
            File.Move(tmp, ConfigFile);
        }

        public static string DataFolder
        {
            get { return Get("DataFolder"); }
            set { Set("DataFolder", value); }
        }

        public static string AppVersion
        {
            // Three parts, major.minor.build; the revision number is dropped.
            get { return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(3); }
        }
    }

    /// <summary>Paths of the folders under the data root (database, backups, reports and
    /// attachments), kept in one place so every caller agrees on where data goes.</summary>
    public static class DataPaths
    {
        /// <summary>Directory the application initialises against.</summary>
        public static string Root;

        /// <summary>
        /// Paths are combined from Root as it stands, so these throw if Root was never set.
        /// </summary>
        public static string DatabaseDir { get { return Path.Combine(Root, "Database"); } }
        public static string DatabaseFile { get { return DbFileFor(Root); } }
        public static string BackupDir { get { return Path.Combine(Root, "Backup"); } }
        public static string ReportsDir { get { return Path.Combine(Root, "Reports"); } }
        public static string AttachmentsDir { get { return Path.Combine(Root, "Attachments"); } }

        /// <summary>The database file of a data root: branolio.db, or the older zenretra.db
        /// when only that one exists.</summary>
        public static string DbFileFor(string root)
        {
            // Prefers the newer file name and falls back to the older one only when that file
            // exists. Otherwise it returns the newer path even if it does not exist yet, so a
            // fresh root gets the new name.
            string branolio = Path.Combine(root, "Database", "branolio.db");
            if (File.Exists(branolio)) return branolio;
            string zenretra = Path.Combine(root, "Database", "zenretra.db");
            return File.Exists(zenretra) ? zenretra : branolio;
        }

        /// <summary>Creates the standard folder layout inside <paramref name="root"/>.</summary>
        public static void EnsureFolders(string root)
        {
            string[] folders = { "Database", "Backup", "Reports", "Attachments" };
            foreach (string f in folders) Directory.CreateDirectory(Path.Combine(root, f));
        }

        /// <summary>Returns an error message when a folder cannot be used to store business
        /// data — inside the programme installation folder, inside Program Files, unwritable
        /// or unreachable — and null when the selection is fine.</summary>
        public static string ValidateFolder(string root)
        {
            if (string.IsNullOrWhiteSpace(root)) return "Please select a folder.";
            try
            {
                string full = Path.GetFullPath(root);
                string appDir = Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory);
                // Full paths are compared as a case-insensitive prefix after trimming trailing
                // separators, so the install folder itself and anything under it is refused.
                if (full.TrimEnd('\\', '/').StartsWith(appDir.TrimEnd('\\', '/'), StringComparison.OrdinalIgnoreCase))
                    return "Business data must not be stored inside the program installation folder.\n" +
                           "Please choose another folder, e.g. D:\\BRANOLIO_Data";
                string pf = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);
                if (!String.IsNullOrEmpty(pf) && full.StartsWith(pf, StringComparison.OrdinalIgnoreCase))
                    return "Program Files is protected by Windows. Please choose another folder, e.g. D:\\BRANOLIO_Data";
                // Validation creates the folder if needed and writes then deletes a probe file.
                // Any exception from these steps or from resolving the path becomes the returned
                // message.
                Directory.CreateDirectory(full);
                string test = Path.Combine(full, ".myerp_write_test");
                File.WriteAllText(test, "ok"); File.Delete(test);
                return null;
            }
            catch (Exception ex) { return "The selected folder cannot be used:\n" + ex.Message; }
        }
    }
}
