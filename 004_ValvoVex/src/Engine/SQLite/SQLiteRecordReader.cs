/*
 * Adapts a SQLiteDataReader to RecordReaderBase: Read advances the wrapped reader, and each typed
 * getter looks up a column of the current row by name and converts it. The numeric and date
 * getters throw on values they cannot convert, such as a database NULL, while ReadByteArray
 * returns null for one.
 */
using System;
using System.Data.SQLite;
using System.Text;
using ValvoVex.Engine.Base;

namespace ValvoVex.Engine.SQLite
{
    public class SQLiteRecordReader : RecordReaderBase
    {
        SQLiteDataReader _reader;

        public SQLiteRecordReader(SQLiteDataReader reader)
        {
            _reader = reader;
        }

        public override bool Read()
        {
            return _reader.Read();
        }

        /// <summary>
        /// Calls GetBytes with a null buffer to get the value's total length, sizes the array to
        /// it, then copies the bytes with a second call.
        /// </summary>
        public override byte[] ReadByteArray(string columnName)
        {
            int ordinal = _reader.GetOrdinal(columnName);

            if (_reader.IsDBNull(ordinal))
            {
                return null;
            }

            byte[] bytes = new byte[_reader.GetBytes(ordinal, 0, null, 0, int.MaxValue)];
            _reader.GetBytes(ordinal, 0, bytes, 0, bytes.Length);

            return bytes;
        }

        public override DateTime ReadDate(string columnName)
        {
            return Convert.ToDateTime(_reader[columnName]);
        }

        public override double ReadDouble(string columnName)
        {
            return Convert.ToDouble(_reader[columnName]);
        }

        public override Guid ReadGuid(string columnName)
        {
            // A direct cast, so it throws unless the provider returns the column as a Guid.
            return (Guid)_reader[columnName];
        }

        public override long ReadLong(string columnName)
        {
            return Convert.ToInt64(_reader[columnName]);
        }

        public override string ReadString(string columnName)
        {
            return Convert.ToString(_reader[columnName]);
        }
    }
}
