/*
 * Declares query execution over an untyped connection object, returning a table, a data set,
 * nothing, or a row reader.
 */
using System.Data;

namespace ValvoVex.Engine.Base
{
    public abstract class RecordsetBase
    {
        public abstract DataTable ReadDataTable(object connection, string sqlQuery);
        public abstract DataSet ReadDataSet(object connection, string sqlQuery);
        public abstract void ExecuteNonQuery(object connection, string sqlQuery);
        public abstract RecordReaderBase ExecuteReader(object connection, string sqlQuery);
    }
}
