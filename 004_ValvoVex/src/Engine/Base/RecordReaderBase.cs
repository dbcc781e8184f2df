/*
 * Declares a row reader: the SQLite engine calls Read until it returns false and fetches typed
 * column values of each row by name.
 */
using System;

namespace ValvoVex.Engine.Base
{
    public abstract class RecordReaderBase
    {
        public abstract bool Read();
        public abstract Guid ReadGuid(string columnName);
        public abstract string ReadString(string columnName);
        public abstract long ReadLong(string columnName);
        public abstract double ReadDouble(string columnName);
        public abstract DateTime ReadDate(string columnName);
        public abstract byte[] ReadByteArray(string columnName);
    }
}
