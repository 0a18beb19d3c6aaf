/*
 * One SQLite connection over the P/Invoke class Native. Statements take '?' parameters bound in
 * order; every statement is prepared, run and finalized in one call. Query returns a mutable
 * DataTable whose column types follow the data read. InTransaction opens BEGIN IMMEDIATE at the
 * outermost level and savepoints inside it, so nested calls commit only with the outermost one.
 * Revision counts writes, rollbacks and restores so the stock and ledger caches know to rebuild.
 * BackupTo and CopyDatabase go through SQLite's online-backup API.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Threading;

namespace Zenretra.Core
{
    public sealed class Db : IDisposable
    {
        const int BUSY = 5, LOCKED = 6;

        IntPtr _h;
        /// <summary>0 outside a transaction; 1 inside the outermost one; each nested level adds one
        /// and runs as savepoint s(depth-1).</summary>
        int _depth;
        long _rev;

        /// <summary>Goes up on every Exec/Insert, on a rollback and on CopyDatabase into this
        /// connection. Starts at 0.</summary>
        public long Revision { get { return _rev; } }

        public Db(string path, bool create)
        {
            IntPtr h;
            int rc = Native.sqlite3_open_v2(Native.Utf8(path), out h,
                Native.OPEN_READWRITE | (create ? Native.OPEN_CREATE : 0) | Native.OPEN_FULLMUTEX, IntPtr.Zero);
            if (rc != Native.OK)
            {
                string msg = h == IntPtr.Zero ? "SQLite error " + rc : Native.FromUtf8(Native.sqlite3_errmsg(h), -1);
                if (h != IntPtr.Zero) Native.sqlite3_close_v2(h);
                throw new DbException(msg + " (" + path + ")");
            }
            _h = h;
            try
            {
                Native.sqlite3_busy_timeout(_h, 10000);
                Run("PRAGMA foreign_keys = ON");
            }
            catch { Dispose(); throw; }
        }

        public DataTable Query(string sql, params object[] args)
        {
            IntPtr st = Prepare(sql, args);
            try
            {
                int n = Native.sqlite3_column_count(st);
                string[] names = new string[n];
                for (int i = 0; i < n; i++) names[i] = Native.FromUtf8(Native.sqlite3_column_name(st, i), -1);
                // seen[i] collects 1 for INTEGER, 2 for REAL and 4 for TEXT values of column i
                int[] seen = new int[n];
                List<object[]> rows = new List<object[]>();
                int rc;
                while ((rc = Native.sqlite3_step(st)) == Native.ROW)
                {
                    object[] r = new object[n];
                    for (int i = 0; i < n; i++) r[i] = Read(st, i, ref seen[i]);
                    rows.Add(r);
                }
                if (rc != Native.DONE) throw Error();

                DataTable t = new DataTable();
                Type[] types = new Type[n];
                for (int i = 0; i < n; i++)
                {
                    int s = seen[i];
                    types[i] = s == 1 ? typeof(long) : (s == 2 || s == 3) ? typeof(double) : s == 4 ? typeof(string) : typeof(object);
                    // DataTable names are unique without regard to case: a repeated name gets a number
                    string name = names[i] ?? string.Empty, unique = name;
                    for (int k = 1; name != string.Empty && t.Columns.Contains(unique); k++) unique = name + k;
                    t.Columns.Add(unique, types[i]);
                }
                t.BeginLoadData();
                foreach (object[] r in rows)
                {
                    for (int i = 0; i < n; i++)
                    {
                        if (r[i] == null) r[i] = DBNull.Value;
                        else if (types[i] == typeof(double) && r[i] is long) r[i] = (double)(long)r[i];
                    }
                    t.Rows.Add(r);
                }
                t.EndLoadData();
                t.AcceptChanges();
                return t;
            }
            finally { Native.sqlite3_finalize(st); }
        }

        /// <summary>First column of the first row; null when there is no row or the value is NULL.</summary>
        public object Scalar(string sql, params object[] args)
        {
            IntPtr st = Prepare(sql, args);
            try
            {
                int rc = Native.sqlite3_step(st);
                if (rc == Native.DONE) return null;
                if (rc != Native.ROW) throw Error();
                int seen = 0;
                return Read(st, 0, ref seen);
            }
            finally { Native.sqlite3_finalize(st); }
        }

        public long ScalarLong(string sql, params object[] args)
        {
            object v = Scalar(sql, args);
            return v == null ? 0 : Convert.ToInt64(v, CultureInfo.InvariantCulture);
        }

        public double ScalarDouble(string sql, params object[] args)
        {
            object v = Scalar(sql, args);
            return v == null ? 0 : Convert.ToDouble(v, CultureInfo.InvariantCulture);
        }

        public void Exec(string sql, params object[] args)
        {
            try { Run(sql, args); }
            finally { _rev++; }
        }

        public long Insert(string sql, params object[] args)
        {
            Exec(sql, args);
            return Native.sqlite3_last_insert_rowid(_h);
        }

        /// <summary>Runs body as one unit. Only the outermost level commits; an exception rolls
        /// back its own level and is rethrown unchanged, so uncaught it rolls back everything.</summary>
        public void InTransaction(Action body)
        {
            if (_depth == 0)
            {
                Run("BEGIN IMMEDIATE");
                _depth = 1;
                try
                {
                    body();
                    Run("COMMIT");
                }
                catch
                {
                    Quiet("ROLLBACK");
                    throw;
                }
                finally { _depth = 0; }
            }
            else
            {
                string sp = "s" + _depth;
                Run("SAVEPOINT " + sp);
                _depth++;
                try
                {
                    body();
                    Run("RELEASE " + sp);
                }
                catch
                {
                    Quiet("ROLLBACK TO " + sp);
                    Quiet("RELEASE " + sp);
                    throw;
                }
                finally { _depth--; }
            }
        }

        /// <summary>A consistent copy of this database into a new file at path.</summary>
        public void BackupTo(string path)
        {
            using (Db dst = new Db(path, true)) Copy(this, dst);
        }

        /// <summary>Replaces the contents of the open connection dst with those of src.</summary>
        public static void CopyDatabase(Db src, Db dst)
        {
            try { Copy(src, dst); }
            finally { dst._rev++; }
        }

        /// <summary>"ok", or the problems found, one per line.</summary>
        public string IntegrityCheck()
        {
            List<string> lines = new List<string>();
            foreach (DataRow r in Query("PRAGMA integrity_check").Rows) lines.Add(Convert.ToString(r[0]));
            return string.Join("\n", lines.ToArray());
        }

        public void Dispose()
        {
            if (_h == IntPtr.Zero) return;
            Native.sqlite3_close_v2(_h);
            _h = IntPtr.Zero;
        }

        // ---- internals ----

        static void Copy(Db src, Db dst)
        {
            IntPtr b = Native.sqlite3_backup_init(dst._h, Native.Utf8("main"), src._h, Native.Utf8("main"));
            if (b == IntPtr.Zero) throw dst.Error();
            int rc;
            int tries = 0;
            try
            {
                // all pages in one step; a writer elsewhere holding the file makes it retry for about 10 s
                while ((rc = Native.sqlite3_backup_step(b, -1)) == BUSY || rc == LOCKED)
                {
                    if (++tries > 100) break;
                    Thread.Sleep(100);
                }
            }
            finally { Native.sqlite3_backup_finish(b); }
            if (rc != Native.DONE)
            {
                string msg = Native.FromUtf8(Native.sqlite3_errmsg(dst._h), -1);
                throw new DbException(rc == BUSY || rc == LOCKED ? "The database is busy; the copy could not be made. Try again." : msg);
            }
        }

        /// <summary>Runs one statement to the end without counting it as a write.</summary>
        void Run(string sql, params object[] args)
        {
            IntPtr st = Prepare(sql, args);
            try
            {
                int rc;
                while ((rc = Native.sqlite3_step(st)) == Native.ROW) { }
                if (rc != Native.DONE) throw Error();
            }
            finally { Native.sqlite3_finalize(st); }
        }

        /// <summary>Ends a failed transaction level; its own failure must not hide the original error.</summary>
        void Quiet(string sql)
        {
            try { Run(sql); } catch { }
            _rev++;
        }

        IntPtr Prepare(string sql, object[] args)
        {
            byte[] s = Native.Utf8(sql);
            IntPtr st;
            if (Native.sqlite3_prepare_v2(_h, s, s.Length, out st, IntPtr.Zero) != Native.OK) throw Error();
            if (st == IntPtr.Zero) throw new DbException("Empty SQL statement.");
            try
            {
                if (args != null)
                    for (int i = 0; i < args.Length; i++)
                        if (Bind(st, i + 1, args[i]) != Native.OK) throw Error();
            }
            catch { Native.sqlite3_finalize(st); throw; }
            return st;
        }

        static int Bind(IntPtr st, int i, object v)
        {
            if (v == null || v is DBNull) return Native.sqlite3_bind_null(st, i);
            if (v is string) return BindText(st, i, (string)v);
            if (v is long || v is int || v is short || v is byte || v is uint) return Native.sqlite3_bind_int64(st, i, Convert.ToInt64(v));
            if (v is double || v is float) return Native.sqlite3_bind_double(st, i, Convert.ToDouble(v));
            // dates are stored and compared as ISO text, exactly as App.D writes them
            if (v is DateTime) return BindText(st, i, App.D((DateTime)v));
            throw new DbException("A value of type " + v.GetType().Name + " cannot be stored.");
        }

        static int BindText(IntPtr st, int i, string s)
        {
            // Utf8 appends a zero byte; the length passed leaves it out
            byte[] b = Native.Utf8(s);
            return Native.sqlite3_bind_text(st, i, b, b.Length - 1, Native.TRANSIENT);
        }

        static object Read(IntPtr st, int i, ref int seen)
        {
            switch (Native.sqlite3_column_type(st, i))
            {
                case Native.INTEGER: seen |= 1; return Native.sqlite3_column_int64(st, i);
                case Native.FLOAT: seen |= 2; return Native.sqlite3_column_double(st, i);
                case Native.NULL: return null;
                default:
                    // text first, then its length in bytes
                    IntPtr p = Native.sqlite3_column_text(st, i);
                    int len = Native.sqlite3_column_bytes(st, i);
                    seen |= 4;
                    return Native.FromUtf8(p, len) ?? string.Empty;
            }
        }

        DbException Error()
        {
            return new DbException(Native.FromUtf8(Native.sqlite3_errmsg(_h), -1));
        }
    }
}
