/*
 * What a non-Admin (Accountant) user may do. The permissions are stored per user in users.perms
 * as key=value pairs joined with ';' and read into Session.Perms at login. The Admin (Owner) and
 * code running with no session are never refused here. Items lists the on/off permissions in the
 * dialog's order; "edit" (saved bills, returns, vouchers) and "medit" (existing masters) take
 * "today", "none" or "always".
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Text;

namespace Zenretra.Core
{
    public static class Perm
    {
        /// <summary>{key, caption} of every on/off permission, in dialog order.</summary>
        public static readonly string[][] Items =
        {
            new[] { "sales", "Sales bills and sales returns" },
            new[] { "purchase", "Purchase bills and purchase returns" },
            new[] { "cancel", "Cancel bills" },
            new[] { "vouchers", "Vouchers and cheques" },
            new[] { "masters", "Add / edit parties, products, ledgers" },
            new[] { "reports", "Reports and dashboard figures" },
            new[] { "backup", "Backup" },
            new[] { "audit", "View the Audit Trail" },
        };

        /// <summary>A new map with every key at its default value.</summary>
        public static Dictionary<string, string> Defaults()
        {
            Dictionary<string, string> d = new Dictionary<string, string>();
            d["sales"] = "1"; d["purchase"] = "1"; d["cancel"] = "0"; d["vouchers"] = "1";
            d["masters"] = "1"; d["reports"] = "1"; d["backup"] = "1"; d["audit"] = "0";
            d["edit"] = "today"; d["medit"] = "today";
            return d;
        }

        /// <summary>The defaults overlaid with the stored pairs; unknown keys are ignored.</summary>
        public static Dictionary<string, string> Parse(string perms)
        {
            Dictionary<string, string> d = Defaults();
            foreach (string part in (perms ?? string.Empty).Split(';'))
            {
                int i = part.IndexOf('=');
                if (i <= 0) continue;
                string k = part.Substring(0, i).Trim();
                if (d.ContainsKey(k)) d[k] = part.Substring(i + 1).Trim();
            }
            return d;
        }

        public static bool Has(string key)
        {
            Session s = App.Session;
            if (s == null || s.IsAdmin) return true;
            string v;
            return Of(s).TryGetValue(key, out v) && v == "1";
        }

        public static void Require(string key, string what)
        {
            if (!Has(key)) throw new BizException("You are not allowed to " + what + ". Ask the Admin (Owner).");
        }

        /// <summary>May the user change or delete a saved bill, return or voucher?</summary>
        public static void CheckEdit(string what, object createdAt, long printCount, string verb)
        {
            Session s = App.Session;
            if (s == null || s.IsAdmin) return;
            string mode = Of(s)["edit"];
            if (mode == "always") return;
            if (mode == "none")
                throw new BizException("You are not allowed to " + verb + " a saved " + what + ". Ask the Admin (Owner).");
            if (printCount > 0)
                throw new BizException("This " + what + " is already printed. A printed " + what + " can only be changed by the Admin (Owner).");
            string at = Convert.ToString(createdAt, CultureInfo.InvariantCulture) ?? string.Empty;
            if (at.Length < 10 || at.Substring(0, 10) != App.D(DateTime.Today))
                throw new BizException("You may only " + verb + " a " + what + " entered today. Ask the Admin (Owner).");
        }

        /// <summary>May the user change an existing party, product, ledger or account group?
        /// entity is the audit entity name; the time it was added comes from its ADD audit row.</summary>
        public static void CheckMasterEdit(string entity, long id, string noun)
        {
            Session s = App.Session;
            if (s == null || s.IsAdmin) return;
            string mode = Of(s)["medit"];
            if (mode == "always") return;
            DataTable add = App.Db.Query("SELECT at, user_id FROM audit_log WHERE entity=? AND entity_id=? AND action='ADD' ORDER BY id DESC LIMIT 1", entity, id);
            string at = add.Rows.Count == 0 ? string.Empty : Convert.ToString(add.Rows[0]["at"]);
            // added by this user since this login (quick-add, then its extra details): always editable
            if (add.Rows.Count > 0 && add.Rows[0]["user_id"] is long && (long)add.Rows[0]["user_id"] == s.UserId
                && string.CompareOrdinal(at, s.LoginAt.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)) >= 0)
                return;
            if (mode == "none")
                throw new BizException("You are not allowed to change an existing " + noun + ". Ask the Admin (Owner).");
            if (at.Length < 10 || at.Substring(0, 10) != App.D(DateTime.Today))
                throw new BizException("You may only change a " + noun + " added today. Ask the Admin (Owner).");
        }

        /// <summary>Stores a user's permissions and logs what changed.</summary>
        public static void Save(long userId, Dictionary<string, string> map)
        {
            License.EnsureWritable();
            UserService.RequireMain();
            DataTable u = App.Db.Query("SELECT username, role, perms FROM users WHERE id=? AND deleted=0", userId);
            if (u.Rows.Count == 0) throw new BizException("User not found.");
            if ((string)u.Rows[0]["role"] == "Admin") throw new BizException("The Admin (Owner) can always do everything; permissions are set for Accountant users.");
            Dictionary<string, string> old = Parse(Convert.ToString(u.Rows[0]["perms"]));
            StringBuilder stored = new StringBuilder();
            List<string> diff = new List<string>();
            foreach (KeyValuePair<string, string> kv in Defaults())
            {
                string v;
                if (!map.TryGetValue(kv.Key, out v) || v == null) v = old[kv.Key];
                if (stored.Length > 0) stored.Append(';');
                stored.Append(kv.Key).Append('=').Append(v);
                if (v != old[kv.Key]) diff.Add(Caption(kv.Key) + ": " + Label(kv.Key, old[kv.Key]) + " -> " + Label(kv.Key, v));
            }
            if (diff.Count == 0) return;
            App.Db.Exec("UPDATE users SET perms=? WHERE id=?", stored.ToString(), userId);
            Audit.Log("Change", "EDIT", "User", userId, (string)u.Rows[0]["username"], "Permissions: " + string.Join("; ", diff.ToArray()));
        }

        public static string EditLabel(string v)
        {
            switch (v)
            {
                case "today": return "Only entries made today (not printed)";
                case "none": return "Never";
                case "always": return "Any entry (also older and printed ones)";
                default: return v;
            }
        }

        public static string MasterLabel(string v)
        {
            switch (v)
            {
                case "today": return "Only those added today";
                case "none": return "Never";
                case "always": return "Any time";
                default: return v;
            }
        }

        /// <summary>The session's permissions, read from the database when the login left them unset.</summary>
        static Dictionary<string, string> Of(Session s)
        {
            if (s.Perms == null) s.Perms = Parse(Convert.ToString(App.Db.Scalar("SELECT perms FROM users WHERE id=?", s.UserId)));
            return s.Perms;
        }

        static string Caption(string key)
        {
            foreach (string[] item in Items) if (item[0] == key) return item[1];
            return key == "edit" ? "Edit / delete saved entries" : "Change existing parties, products, ledgers";
        }

        static string Label(string key, string v)
        {
            if (key == "edit") return EditLabel(v);
            if (key == "medit") return MasterLabel(v);
            return v == "1" ? "yes" : "no";
        }
    }
}
