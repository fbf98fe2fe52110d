// Stand-in for System.Data.OracleClient, which needs Oracle's native client and an Oracle server
// that this machine cannot have. It holds only the members that Priradex.Data's Oracle driver
// calls and hands every command on to PostgreSQL through Npgsql, after OracleSql has rewritten the
// Oracle forms that PostgreSQL does not know. The data source is looked up in tnsnames.ora.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using Npgsql;

namespace System.Data.OracleClient
{
    public enum OracleType { Int32 }

    public sealed class OracleConnection : IDisposable
    {
        internal NpgsqlConnection Npgsql;
        private string cConnectionString = "";

        public string ConnectionString
        {
            get { return cConnectionString; }
            set { cConnectionString = value ?? ""; }
        }

        public ConnectionState State
        {
            get { return Npgsql == null ? ConnectionState.Closed : Npgsql.State; }
        }

        /// <summary>
        /// "user=U;password=P;data source=TNS;" becomes a PostgreSQL connection to the HOST, PORT
        /// and SERVICE_NAME (as database) of the TNS entry.
        /// </summary>
        public void Open()
        {
            var keys = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string part in cConnectionString.Split(';'))
            {
                int i = part.IndexOf('=');
                if (i > 0) keys[part.Substring(0, i).Trim()] = part.Substring(i + 1).Trim();
            }
            string user, password, dataSource;
            keys.TryGetValue("user", out user);
            keys.TryGetValue("password", out password);
            keys.TryGetValue("data source", out dataSource);
            string[] address = TnsNames.Resolve(dataSource ?? "");
            // The connect timeout is fixed at 5 seconds, and every key but user, password and data
            // source is ignored, whereas System.Data.OracleClient acts on keys such as Pooling and
            // Max Pool Size.
            var builder = new NpgsqlConnectionStringBuilder
            {
                Host = address[0],
                Port = int.Parse(address[1]),
                Database = address[2],
                Username = user,
                Password = password,
                Timeout = 5
            };
            // Opening again here drops the current connection and opens a new one;
            // System.Data.OracleClient throws InvalidOperationException when the connection is
            // already open.
            if (Npgsql != null) Npgsql.Dispose();
            Npgsql = new NpgsqlConnection(builder.ConnectionString);
            Npgsql.Open();
        }

        public void Close()
        {
            if (Npgsql != null) Npgsql.Close();
        }

        public OracleTransaction BeginTransaction()
        {
            return new OracleTransaction(Npgsql.BeginTransaction());
        }

        public static void ClearPool(OracleConnection connection)
        {
            if (connection.Npgsql != null) NpgsqlConnection.ClearPool(connection.Npgsql);
        }

        public void Dispose()
        {
            if (Npgsql != null) Npgsql.Dispose();
        }
    }

    public sealed class OracleTransaction : IDisposable
    {
        internal readonly NpgsqlTransaction Npgsql;

        internal OracleTransaction(NpgsqlTransaction transaction)
        {
            Npgsql = transaction;
        }

        public void Commit() { Npgsql.Commit(); }

        /// <summary>
        /// A transaction whose commit failed is already over on the server, as on Oracle, so
        /// there is nothing left to roll back.
        /// </summary>
        public void Rollback() { if (Npgsql.Connection != null) Npgsql.Rollback(); }
        public void Dispose() { Npgsql.Dispose(); }
    }

    public sealed class OracleParameter
    {
        public string ParameterName = "";
        public OracleType OracleType;
        public ParameterDirection Direction = ParameterDirection.Input;
        public object Value;

        public OracleParameter() { }

        public OracleParameter(string name, object value)
        {
            ParameterName = name;
            Value = value;
        }
    }

    public sealed class OracleParameterCollection : IEnumerable<OracleParameter>
    {
        private readonly List<OracleParameter> oList = new List<OracleParameter>();

        public OracleParameter Add(OracleParameter parameter)
        {
            oList.Add(parameter);
            return parameter;
        }

        public OracleParameter Add(string name, OracleType type)
        {
            return Add(new OracleParameter(name, null) { OracleType = type });
        }

        /// <summary>The name is matched with or without its leading ':'.</summary>
        public OracleParameter this[string name]
        {
            // A name not in the collection gives null here, unlike System.Data.OracleClient, which
            // throws IndexOutOfRangeException.
            get { return oList.Find(p => p.ParameterName.TrimStart(':').Equals(name.TrimStart(':'), StringComparison.OrdinalIgnoreCase)); }
        }

        public IEnumerator<OracleParameter> GetEnumerator() { return oList.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return oList.GetEnumerator(); }
    }

    public sealed class OracleCommand : IDisposable
    {
        public string CommandText;
        public OracleConnection Connection;
        public OracleTransaction Transaction;
        public readonly OracleParameterCollection Parameters = new OracleParameterCollection();

        public OracleCommand(string commandText, OracleConnection connection) : this(commandText, connection, null) { }

        public OracleCommand(string commandText, OracleConnection connection, OracleTransaction transaction)
        {
            CommandText = commandText;
            Connection = connection;
            Transaction = transaction;
        }

        internal NpgsqlCommand ToNpgsql(string sql)
        {
            var command = new NpgsqlCommand(sql, Connection.Npgsql, Transaction == null ? null : Transaction.Npgsql);
            foreach (OracleParameter p in Parameters)
            {
                if (p.Direction != ParameterDirection.Output)
                {
                    command.Parameters.AddWithValue(p.ParameterName, p.Value ?? DBNull.Value);
                }
            }
            return command;
        }

        /// <summary>
        /// A "returning COL into :NAME" clause fills the output parameter NAME with COL.
        /// </summary>
        public int ExecuteNonQuery()
        {
            string returnInto;
            using (NpgsqlCommand command = ToNpgsql(OracleSql.Translate(CommandText, out returnInto)))
            {
                if (returnInto == null) return command.ExecuteNonQuery();
                int rows = 0;
                using (NpgsqlDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // The returned value is always converted to Int32 here, whatever the
                        // parameter's OracleType; when several rows come back, the last row's
                        // value is kept.
                        Parameters[returnInto].Value = Convert.ToInt32(reader.GetValue(0));
                        rows++;
                    }
                }
                return rows;
            }
        }

        /// <summary>
        /// Reads the whole result first, so the connection is free again for OracleLob.Write. For
        /// "select COL from T where ... for update" each row also carries its ctid, which tells
        /// the lob the row to write back to.
        /// </summary>
        public OracleDataReader ExecuteReader(CommandBehavior behavior)
        {
            // The CommandBehavior argument is ignored in this stub.
            string returnInto;
            string sql = OracleSql.Translate(CommandText, out returnInto);
            Match lob = Regex.Match(sql, @"^\s*select\s+(\w+)\s+from\s+(\S+)\s+(where\s+.*\s+for\s+update)\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            if (lob.Success)
            {
                sql = "select " + lob.Groups[1].Value + ", cast(ctid as text) from " + lob.Groups[2].Value + " " + lob.Groups[3].Value;
            }
            var table = new DataTable();
            using (NpgsqlCommand command = ToNpgsql(sql))
            using (NpgsqlDataReader reader = command.ExecuteReader())
            {
                table.Load(reader);
            }
            return new OracleDataReader(this, table, lob.Success ? lob.Groups[2].Value : null, lob.Success ? lob.Groups[1].Value : null);
        }

        public void Dispose() { }
    }

    public sealed class OracleDataReader
    {
        private readonly OracleCommand oCommand;
        private readonly DataTable oTable;
        private readonly string cTable;
        private readonly string cColumn;
        private int nRow = -1;

        internal OracleDataReader(OracleCommand command, DataTable table, string lobTable, string lobColumn)
        {
            oCommand = command;
            oTable = table;
            cTable = lobTable;
            cColumn = lobColumn;
        }

        public bool Read()
        {
            return ++nRow < oTable.Rows.Count;
        }

        public OracleLob GetOracleLob(int i)
        {
            DataRow row = oTable.Rows[nRow];
            byte[] value = row[i] as byte[] ?? new byte[0];
            return new OracleLob(oCommand, cTable, cColumn, row[oTable.Columns.Count - 1].ToString(), value);
        }
    }

    public sealed class OracleLob
    {
        private readonly OracleCommand oCommand;
        private readonly string cTable;
        private readonly string cColumn;
        private readonly string cRowId;
        private byte[] aValue;

        public long Position;

        internal OracleLob(OracleCommand command, string table, string column, string rowId, byte[] value)
        {
            oCommand = command;
            cTable = table;
            cColumn = column;
            cRowId = rowId;
            aValue = value;
        }

        /// <summary>Writes the bytes at Position and stores the new value in the locked row.</summary>
        public void Write(byte[] buffer, int offset, int count)
        {
            if (Position + count > aValue.Length) Array.Resize(ref aValue, (int)Position + count);
            Array.Copy(buffer, offset, aValue, Position, count);
            Position += count;
            // Each Write sends the whole value back in its own UPDATE, rather than changing the
            // lob in place on the server as System.Data.OracleClient does.
            using (NpgsqlCommand command = oCommand.ToNpgsql("update " + cTable + " set " + cColumn + " = @value where ctid = cast(@rowid as tid)"))
            {
                command.Parameters.AddWithValue("value", aValue);
                command.Parameters.AddWithValue("rowid", cRowId);
                command.ExecuteNonQuery();
            }
        }
    }

    public sealed class OracleDataAdapter
    {
        private readonly OracleCommand oCommand;

        public OracleDataAdapter(OracleCommand command)
        {
            oCommand = command;
        }

        /// <summary>Column names come back upper-case, as Oracle gives unquoted names.</summary>
        public int Fill(DataTable table)
        {
            string returnInto;
            using (NpgsqlCommand command = oCommand.ToNpgsql(OracleSql.Translate(oCommand.CommandText, out returnInto)))
            using (var adapter = new NpgsqlDataAdapter(command))
            {
                int rows = adapter.Fill(table);
                foreach (DataColumn column in table.Columns) column.ColumnName = column.ColumnName.ToUpperInvariant();
                return rows;
            }
        }
    }

    /// <summary>
    /// tnsnames.ora from TNS_ADMIN, else from the working folder: an alias gives its HOST, PORT
    /// and SERVICE_NAME.
    /// </summary>
    internal static class TnsNames
    {
        public static string[] Resolve(string alias)
        {
            string dir = Environment.GetEnvironmentVariable("TNS_ADMIN");
            string file = Path.Combine(string.IsNullOrEmpty(dir) ? Directory.GetCurrentDirectory() : dir, "tnsnames.ora");
            string text = Regex.Replace(File.ReadAllText(file), "#.*", "");
            int depth = 0, start = 0;
            for (int i = 0; i < text.Length; i++)
            {
                if (text[i] == '(') depth++;
                else if (text[i] == ')' && --depth == 0)
                {
                    string entry = text.Substring(start, i + 1 - start);
                    start = i + 1;
                    string name = entry.Substring(0, Math.Max(0, entry.IndexOf('='))).Trim();
                    if (name.Equals(alias.Trim(), StringComparison.OrdinalIgnoreCase))
                    {
                        return new[] { Key(entry, "HOST"), Key(entry, "PORT"), Key(entry, "SERVICE_NAME") };
                    }
                }
            }
            // An unknown alias throws a plain Exception carrying the ORA-12154 text, not the
            // OracleException that System.Data.OracleClient throws.
            throw new Exception("ORA-12154: TNS:could not resolve the connect identifier specified (" + alias + ")");
        }

        private static string Key(string entry, string key)
        {
            return Regex.Match(entry, @"\(\s*" + key + @"\s*=\s*([^)\s]+)\s*\)", RegexOptions.IgnoreCase).Groups[1].Value;
        }
    }
}
