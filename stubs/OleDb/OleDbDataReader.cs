// Stand-in for OLE DB's data reader (System.Data.OleDb.OleDbDataReader): hands on each call to the
// reader of Mono.Data.Sqlite underneath.
using System;
using System.Collections;
using System.Data;
using System.Data.Common;

namespace OleDb
{
    public class OleDbDataReader : DbDataReader
    {
        private readonly DbDataReader r;
        private readonly bool keyInfo;

        internal OleDbDataReader(DbDataReader reader, CommandBehavior behavior)
        {
            r = reader;
            // Of the command behavior, this wrapper keeps only the KeyInfo flag, which
            // GetSchemaTable reads; the SQLite reader underneath was made before this and gets
            // none of it from here.
            keyInfo = (behavior & CommandBehavior.KeyInfo) != 0;
        }

        public override int Depth => r.Depth;
        public override int FieldCount => r.FieldCount;
        public override bool HasRows => r.HasRows;
        public override bool IsClosed => r.IsClosed;
        public override int RecordsAffected => r.RecordsAffected;
        public override object this[int ordinal] => r[ordinal];
        public override object this[string name] => r[name];
        public override void Close() => r.Close();

        /// <summary>
        /// As OLE DB does, keys are reported only for CommandBehavior.KeyInfo (SQLite's reader always
        /// reports them, and DataTable.Load would make them a primary key that merges joined rows).
        /// </summary>
        public override DataTable GetSchemaTable()
        {
            DataTable schema = r.GetSchemaTable();
            if (!keyInfo)
                foreach (DataRow row in schema.Rows) row["IsKey"] = row["IsUnique"] = false;
            return schema;
        }
        public override bool NextResult() => r.NextResult();
        public override bool Read() => r.Read();
        public override IEnumerator GetEnumerator() => new DbEnumerator(this);
        public override string GetName(int ordinal) => r.GetName(ordinal);
        public override int GetOrdinal(string name) => r.GetOrdinal(name);
        public override string GetDataTypeName(int ordinal) => r.GetDataTypeName(ordinal);
        public override Type GetFieldType(int ordinal) => r.GetFieldType(ordinal);
        public override object GetValue(int ordinal) => r.GetValue(ordinal);
        public override int GetValues(object[] values) => r.GetValues(values);
        public override bool IsDBNull(int ordinal) => r.IsDBNull(ordinal);
        public override bool GetBoolean(int ordinal) => r.GetBoolean(ordinal);
        public override byte GetByte(int ordinal) => r.GetByte(ordinal);
        public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length) => r.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length);
        public override char GetChar(int ordinal) => r.GetChar(ordinal);
        public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length) => r.GetChars(ordinal, dataOffset, buffer, bufferOffset, length);
        public override DateTime GetDateTime(int ordinal) => r.GetDateTime(ordinal);
        public override decimal GetDecimal(int ordinal) => r.GetDecimal(ordinal);
        public override double GetDouble(int ordinal) => r.GetDouble(ordinal);
        public override float GetFloat(int ordinal) => r.GetFloat(ordinal);
        public override Guid GetGuid(int ordinal) => r.GetGuid(ordinal);
        public override short GetInt16(int ordinal) => r.GetInt16(ordinal);
        public override int GetInt32(int ordinal) => r.GetInt32(ordinal);
        public override long GetInt64(int ordinal) => r.GetInt64(ordinal);
        public override string GetString(int ordinal) => r.GetString(ordinal);
    }
}
