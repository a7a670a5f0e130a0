// Stand-in for OLE DB commands and parameters (System.Data.OleDb), run on SQLite through
// Mono.Data.Sqlite. The SQL is run as given; only what SQLite lacks is translated: ISNULL calls,
// SELECT TOP n, Jet's #date# literals and, on Jet files, True as -1. '?' markers take the
// parameters in order, @name markers by name.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace OleDb
{
    public class OleDbCommand : DbCommand
    {
        private readonly OleDbParameterCollection parameters = new OleDbParameterCollection();

        public OleDbCommand() { }

        public OleDbCommand(string cmdText, OleDbConnection connection)
        {
            CommandText = cmdText;
            Connection = connection;
        }

        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; } = 30;
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        public new OleDbConnection Connection { get; set; }
        public new OleDbTransaction Transaction { get; set; }
        public new OleDbParameterCollection Parameters => parameters;

        protected override DbConnection DbConnection { get => Connection; set => Connection = (OleDbConnection)value; }
        protected override DbParameterCollection DbParameterCollection => parameters;
        protected override DbTransaction DbTransaction { get => Transaction; set => Transaction = (OleDbTransaction)value; }

        public new OleDbDataReader ExecuteReader() => (OleDbDataReader)ExecuteDbDataReader(CommandBehavior.Default);

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) =>
            new global::OleDbDataReader(ToSqlite().ExecuteReader(behavior), behavior);

        public override int ExecuteNonQuery()
        {
            using (var command = ToSqlite()) return command.ExecuteNonQuery();
        }

        public override object ExecuteScalar()
        {
            using (var command = ToSqlite()) return command.ExecuteScalar();
        }

        /// <summary>
        /// Cancel and Prepare do nothing in this stub. In System.Data.OleDb, Cancel tries to stop a
        /// running command, and Prepare prepares the command on the provider and throws when the
        /// connection is not set or not open.
        /// </summary>
        public override void Cancel() { }
        public override void Prepare() { }
        protected override DbParameter CreateDbParameter() => new OleDbParameter();

        private SqliteCommand ToSqlite()
        {
            var command = Connection.Sqlite.CreateCommand();
            command.CommandText = Translate(CommandText, Connection.IsJet);
            command.Transaction = Transaction?.Sqlite;
            bool positional = CommandText.Contains("?");
            foreach (OleDbParameter p in parameters)
                command.Parameters.Add(new SqliteParameter(positional ? null : "@" + p.ParameterName.TrimStart('@'), p.Value ?? DBNull.Value));
            return command;
        }

        /// <summary>Rewrites what SQLite lacks, outside quoted literals only.</summary>
        internal static string Translate(string sql, bool jet)
        {
            var parts = Regex.Split(sql, "('(?:[^']|'')*')");
            for (int i = 0; i < parts.Length; i += 2)
            {
                parts[i] = Regex.Replace(parts[i], @"\bISNULL\s*\(", "oledb_isnull(", RegexOptions.IgnoreCase);
                parts[i] = Regex.Replace(parts[i], @"#(\d{1,4}[-/]\d{1,2}[-/]\d{1,4}(?: \d{1,2}:\d{2}(?::\d{2})?(?: [AP]M)?)?)#", JetDate);
                if (jet) parts[i] = Regex.Replace(parts[i], @"\bTrue\b", "-1", RegexOptions.IgnoreCase);
            }
            return MoveTopToLimit(string.Concat(parts));
        }

        /// <summary>A Jet date literal (#yyyy-MM-dd#, or #M/d/yyyy# as Jet reads it, with or without a time) as SQLite's text.</summary>
        private static string JetDate(Match m) =>
            DateTime.Parse(m.Groups[1].Value, System.Globalization.CultureInfo.InvariantCulture).ToString("\\'yyyy-MM-dd HH:mm:ss\\'");

        /// <summary>SELECT TOP n ... becomes SELECT ... LIMIT n at the end of that SELECT.</summary>
        private static string MoveTopToLimit(string sql)
        {
            Match top;
            // Each pass rewrites the first TOP left. For example, SELECT TOP 5 a FROM t; has no
            // bracket, so LIMIT 5 goes at the trimmed end before the ';', giving SELECT a FROM t
            // LIMIT 5;. Inside (SELECT TOP 1 id FROM t), the closing bracket drives depth to -1,
            // so LIMIT lands just before it.
            while ((top = Regex.Match(sql, @"\bSELECT\s+TOP\s+(\d+)\s+", RegexOptions.IgnoreCase)).Success)
            {
                var text = new StringBuilder(sql);
                int end = top.Index + top.Length, depth = 0;
                for (; end < sql.Length && depth >= 0; end++)
                    depth += sql[end] == '(' ? 1 : sql[end] == ')' ? -1 : 0;
                end = depth < 0 ? end - 1 : sql.TrimEnd().TrimEnd(';').Length;
                text.Insert(end, " LIMIT " + top.Groups[1].Value);
                text.Remove(top.Index, top.Length).Insert(top.Index, "SELECT ");
                sql = text.ToString();
            }
            return sql;
        }
    }

    public class OleDbParameter : DbParameter
    {
        public OleDbParameter() { }

        public OleDbParameter(string name)
        {
            ParameterName = name;
        }

        /// <summary>
        /// This stub ignores the type, both here and in the long constructor below, which also
        /// drops precision and scale. System.Data.OleDb keeps these on the parameter.
        /// </summary>
        public OleDbParameter(string name, OleDbType dataType) : this(name) { }

        public OleDbParameter(string name, OleDbType dataType, int size, ParameterDirection direction, bool isNullable,
            byte precision, byte scale, string sourceColumn, DataRowVersion sourceVersion, object value) : this(name)
        {
            Size = size;
            Direction = direction;
            IsNullable = isNullable;
            SourceColumn = sourceColumn;
            SourceVersion = sourceVersion;
            Value = value;
        }

        public override DbType DbType { get; set; } = DbType.Object;
        public override ParameterDirection Direction { get; set; } = ParameterDirection.Input;
        public override bool IsNullable { get; set; }
        public override string ParameterName { get; set; } = "";
        public override int Size { get; set; }
        public override string SourceColumn { get; set; } = "";
        public override bool SourceColumnNullMapping { get; set; }
        public override DataRowVersion SourceVersion { get; set; } = DataRowVersion.Current;
        public override object Value { get; set; }
        public override void ResetDbType() => DbType = DbType.Object;
    }

    /// <summary>The OLE DB types the project names (values as OLE DB has them); SQLite types by value.</summary>
    public enum OleDbType
    {
        SmallInt = 2, Integer = 3, Single = 4, Double = 5, Date = 7, IDispatch = 9, Boolean = 11, Variant = 12,
        Decimal = 14, TinyInt = 16, UnsignedSmallInt = 18, UnsignedInt = 19, BigInt = 20, UnsignedBigInt = 21,
        Guid = 72, Binary = 128, Char = 129, VarChar = 200
    }

    /// <summary>Fill and Update as ADO.NET's DbDataAdapter does them, with the commands above.</summary>
    public class OleDbDataAdapter : DbDataAdapter { }

    public class OleDbParameterCollection : DbParameterCollection
    {
        private readonly List<OleDbParameter> items = new List<OleDbParameter>();

        public OleDbParameter Add(OleDbParameter value)
        {
            items.Add(value);
            return value;
        }

        public new OleDbParameter this[string parameterName] => (OleDbParameter)GetParameter(parameterName);
        public new OleDbParameter this[int index] => items[index];

        public override int Count => items.Count;
        public override object SyncRoot => items;
        public override int Add(object value) { items.Add((OleDbParameter)value); return items.Count - 1; }
        public override void AddRange(Array values) => items.AddRange(values.Cast<OleDbParameter>());
        public override void Clear() => items.Clear();
        public override bool Contains(object value) => items.Contains(value);
        public override bool Contains(string value) => IndexOf(value) >= 0;
        public override void CopyTo(Array array, int index) => ((ICollection)items).CopyTo(array, index);
        public override IEnumerator GetEnumerator() => items.GetEnumerator();
        public override int IndexOf(object value) => items.IndexOf((OleDbParameter)value);
        public override int IndexOf(string parameterName) =>
            items.FindIndex(p => string.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase));
        public override void Insert(int index, object value) => items.Insert(index, (OleDbParameter)value);
        public override void Remove(object value) => items.Remove((OleDbParameter)value);
        public override void RemoveAt(int index) => items.RemoveAt(index);
        public override void RemoveAt(string parameterName) => items.RemoveAt(IndexOf(parameterName));
        protected override DbParameter GetParameter(int index) => items[index];
        protected override DbParameter GetParameter(string parameterName) => items[IndexOf(parameterName)];
        protected override void SetParameter(int index, DbParameter value) => items[index] = (OleDbParameter)value;
        protected override void SetParameter(string parameterName, DbParameter value) => items[IndexOf(parameterName)] = (OleDbParameter)value;
    }
}
