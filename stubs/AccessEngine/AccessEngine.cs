// STAND-IN for the Access (Jet 4.0) database engine that OleDb reaches on Windows (Mono's OleDb throws).
// It runs the programs' Access SQL on an SQLite file (Mono.Data.Sqlite) at the path that the connection
// string's "Data Source" names. The OleDb façades in stubs/OleDb call it; it names no OleDb type.
// Translated: #yyyy/MM/dd# dates, TOP n, ? and @name parameters bound by position, double-quoted string
// literals, (date) + n - 1 day arithmetic, isnumeric(). [alias] is SQLite's own syntax too.
using System;
using System.Collections;
using System.Data;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace AccessEngine
{
    public sealed class AccessDatabase
    {
        static AccessDatabase()
        {
            SqliteFunction.RegisterFunction(typeof(IsNumericFunction));
        }

        readonly string path;
        SqliteConnection connection;

        public AccessDatabase(string connectionString)
        {
            path = DataSource(connectionString);
        }

        public bool IsOpen { get { return connection != null; } }

        public void Open()
        {
            if (connection != null) throw new InvalidOperationException("The connection is already open.");
            // A missing file raises FileNotFoundException here, while the Jet provider reports a
            // missing database as an OleDbException.
            if (!File.Exists(path)) throw new FileNotFoundException("Could not find file '" + path + "'.", path);
            var c = new SqliteConnection("Data Source=" + path + ";Version=3");
            c.Open();
            connection = c;
        }

        public void Close()
        {
            if (connection == null) return;
            connection.Close();
            connection = null;
        }

        public int Execute(string sql, IList values)
        {
            if (connection == null) throw new InvalidOperationException("ExecuteNonQuery requires an open and available Connection.");
            using (var cmd = Prepare(sql, values)) return cmd.ExecuteNonQuery();
        }

        /// <summary>Runs a query into the table of that name, appending rows as a data adapter does; opens and closes the connection when it finds it closed.</summary>
        public int Fill(DataSet dataSet, string tableName, string sql, IList values)
        {
            DataTable table = dataSet.Tables.Contains(tableName) ? dataSet.Tables[tableName] : dataSet.Tables.Add(tableName);
            return Fill(table, sql, values);
        }

        public int Fill(DataTable table, string sql, IList values)
        {
            bool opened = false;
            if (connection == null) { Open(); opened = true; }
            try
            {
                using (var cmd = Prepare(sql, values))
                using (var reader = cmd.ExecuteReader())
                {
                    var names = new string[reader.FieldCount];
                    for (int i = 0; i < names.Length; i++)
                    {
                        string name = reader.GetName(i);
                        string unique = name;
                        for (int n = 1; Array.IndexOf(names, unique, 0, i) >= 0; n++) unique = name + n;
                        names[i] = unique;
                    }
                    var rows = new ArrayList();
                    while (reader.Read())
                    {
                        var row = new object[names.Length];
                        for (int i = 0; i < row.Length; i++) row[i] = ReadValue(reader, i);
                        rows.Add(row);
                    }
                    for (int i = 0; i < names.Length; i++)
                    {
                        if (table.Columns.Contains(names[i])) continue;
                        Type type = null;
                        foreach (object[] row in rows)
                        {
                            if (row[i] == DBNull.Value) continue;
                            if (type == null) type = row[i].GetType();
                            else if (type != row[i].GetType()) { type = typeof(object); break; }
                        }
                        // Column types are guessed from the rows read: a column with only nulls,
                        // or no rows, becomes string and one with mixed types object, whereas a
                        // data adapter takes them from the provider's schema.
                        table.Columns.Add(names[i], type ?? typeof(string));
                    }
                    foreach (object[] row in rows)
                    {
                        DataRow r = table.NewRow();
                        for (int i = 0; i < names.Length; i++) r[names[i]] = row[i];
                        table.Rows.Add(r);
                    }
                    return rows.Count;
                }
            }
            finally
            {
                if (opened) Close();
            }
        }

        static readonly Regex IsoDate = new Regex(@"^\d{4}-\d{2}-\d{2}( \d{2}:\d{2}(:\d{2})?)?$");

        static object ReadValue(SqliteDataReader reader, int i)
        {
            if (reader.IsDBNull(i)) return DBNull.Value;
            object value = reader.GetValue(i);
            var text = value as string;
            // Any text that looks like an ISO date comes back as DateTime, even from a text
            // column, where Access would return the string.
            if (text != null && IsoDate.IsMatch(text))
                return DateTime.ParseExact(text, new[] { "yyyy-MM-dd", "yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss" }, CultureInfo.InvariantCulture, DateTimeStyles.None);
            return value;
        }

        SqliteCommand Prepare(string sql, IList values)
        {
            var cmd = connection.CreateCommand();
            cmd.CommandText = Translate(sql);
            if (values != null)
                foreach (object v in values)
                {
                    var p = cmd.CreateParameter();
                    p.Value = ToSqlite(v);
                    cmd.Parameters.Add(p);
                }
            return cmd;
        }

        static object ToSqlite(object v)
        {
            if (v == null || v == DBNull.Value) return DBNull.Value;
            if (v is DateTime) return DateText((DateTime)v);
            if (v is bool) return (bool)v ? -1 : 0;
            return v;
        }

        static string DateText(DateTime d)
        {
            return d.ToString(d.TimeOfDay == TimeSpan.Zero ? "yyyy-MM-dd" : "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
        }

        static readonly Regex Top = new Regex(@"^\s*select\s+(distinct\s+)?top\s+(\d+)\s+", RegexOptions.IgnoreCase);
        static readonly Regex DatePlusDays = new Regex(@"\(\s*([\w.]+)\s*\)\s*\+\s*([\w.]+)\s*-\s*1\b");

        /// <summary>Access SQL to SQLite SQL; string literals are left as they are.</summary>
        public static string Translate(string sql)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < sql.Length; i++)
            {
                char c = sql[i];
                if (c == '\'' || c == '"')
                {
                    int end = i + 1;
                    var literal = new StringBuilder();
                    while (end < sql.Length)
                    {
                        if (sql[end] == c && end + 1 < sql.Length && sql[end + 1] == c) { literal.Append(c); end += 2; continue; }
                        if (sql[end] == c) break;
                        literal.Append(sql[end++]);
                    }
                    sb.Append('\'').Append(literal.ToString().Replace("'", "''")).Append('\'');
                    i = end;
                }
                else if (c == '#')
                {
                    int end = sql.IndexOf('#', i + 1);
                    string text = sql.Substring(i + 1, end - i - 1).Trim();
                    DateTime d = DateTime.ParseExact(text, new[] { "yyyy/M/d", "M/d/yyyy", "yyyy-M-d", "yyyy/M/d H:m:s", "M/d/yyyy H:m:s" }, CultureInfo.InvariantCulture, DateTimeStyles.None);
                    sb.Append('\'').Append(DateText(d)).Append('\'');
                    i = end;
                }
                else if (c == '@' && i + 1 < sql.Length && (char.IsLetter(sql[i + 1]) || sql[i + 1] == '_'))
                {
                    while (i + 1 < sql.Length && (char.IsLetterOrDigit(sql[i + 1]) || sql[i + 1] == '_')) i++;
                    sb.Append('?');
                }
                else sb.Append(c);
            }
            string result = DatePlusDays.Replace(sb.ToString(), "date($1, (($2) - 1) || ' days')");
            Match top = Top.Match(result);
            if (top.Success)
                result = "select " + top.Groups[1].Value + result.Substring(top.Length).TrimEnd().TrimEnd(';') + " limit " + top.Groups[2].Value;
            return result;
        }

        static string DataSource(string connectionString)
        {
            foreach (string part in connectionString.Split(';'))
            {
                int eq = part.IndexOf('=');
                if (eq > 0 && part.Substring(0, eq).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase))
                    return part.Substring(eq + 1).Trim();
            }
            throw new ArgumentException("The connection string names no Data Source.");
        }

        [SqliteFunction(Name = "isnumeric", Arguments = 1, FuncType = FunctionType.Scalar)]
        sealed class IsNumericFunction : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                object v = args[0];
                if (v == null || v == DBNull.Value) return 0;
                if (!(v is string)) return -1;
                double d;
                return double.TryParse((string)v, NumberStyles.Float, CultureInfo.InvariantCulture, out d) ? -1 : 0;
            }
        }
    }
}
