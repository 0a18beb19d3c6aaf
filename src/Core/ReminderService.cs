/*
 * Keeps the reminders to receive, to pay and plain notes that the Calendar page adds, edits, marks
 * done and deletes. Rows live in the reminders table with ISO yyyy-MM-dd dates; NotificationService
 * reads them for the calendar and the bell.
 */
using System;
using System.Data;

namespace Zenretra.Core
{
    public static class ReminderService
    {
        public static readonly string[] Kinds = { "To Receive", "To Pay", "Note" };
        /// <summary>
        /// Days before its date that an open reminder shows in the notifications.
        /// </summary>
        public const int LeadDays = 3;

        /// <summary>
        /// The stored row, or null when the id is unknown.
        /// </summary>
        public static DataRow Get(long id)
        {
            DataTable t = App.Db.Query("SELECT * FROM reminders WHERE id=?", id);
            return t.Rows.Count == 0 ? null : t.Rows[0];
        }

        /// <summary>
        /// Id 0 adds a reminder; any other id updates that one. Returns the reminder's id.
        /// </summary>
        public static long Save(long id, DateTime date, string kind, long? partyId, double amount, string note)
        {
            License.EnsureWritable();
            if (Array.IndexOf(Kinds, kind) < 0) throw new BizException("Please choose the type of reminder.");
            if (amount < 0) throw new BizException("Amount cannot be negative.");
            note = (note ?? string.Empty).Trim();
            if (id > 0)
            {
                if (Get(id) == null) throw new BizException("Reminder not found.");
                App.Db.Exec("UPDATE reminders SET rem_date=?, kind=?, party_id=?, amount=?, note=? WHERE id=?",
                    App.D(date), kind, partyId, App.R2(amount), note, id);
                return id;
            }
            return App.Db.Insert("INSERT INTO reminders(rem_date,kind,party_id,amount,note) VALUES(?,?,?,?,?)",
                App.D(date), kind, partyId, App.R2(amount), note);
        }

        public static void SetDone(long id, bool done)
        {
            License.EnsureWritable();
            App.Db.Exec("UPDATE reminders SET done=? WHERE id=?", done ? 1 : 0, id);
        }

        public static void Delete(long id)
        {
            License.EnsureWritable();
            App.Db.Exec("DELETE FROM reminders WHERE id=?", id);
        }
    }
}
