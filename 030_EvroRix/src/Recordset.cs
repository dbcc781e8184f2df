using System.Data;
using System.Data.SQLite;
using ValvoVex.Engine.SQLite;

namespace EvroRix
{
    /// <summary>
    /// Reads query results from the cache database through ValvoVex's SQLite record set.
    /// </summary>
    public static class Recordset
    {
        private static readonly SQLiteRecordset m_recordset = new SQLiteRecordset();

        public static DataTable ReadDataTable(SQLiteConnection connection, string sqlQuery)
        {
            return m_recordset.ReadDataTable(connection, sqlQuery);
        }

        public static DataSet ReadDataSet(SQLiteConnection connection, string sqlQuery)
        {
            return m_recordset.ReadDataSet(connection, sqlQuery);
        }
    }
}
