/*
 * Executes SQL text on a connection passed in as object and cast to SQLiteConnection, so any other
 * type throws InvalidCastException. Each call builds and disposes its own command: the read
 * methods fill a new DataTable or DataSet through a data adapter, ExecuteNonQuery runs the
 * statement inside its own committed transaction, and ExecuteReader returns the provider's reader
 * wrapped as a SQLiteRecordReader.
 */
using System.Data;
using System.Data.SQLite;
using ValvoVex.Engine.Base;

namespace ValvoVex.Engine.SQLite
{
    public class SQLiteRecordset : RecordsetBase
    {
        public override DataTable ReadDataTable(object connection, string sqlQuery)
        {
            DataTable dt = new DataTable();
            using (SQLiteCommand cmd = new SQLiteCommand(sqlQuery, (SQLiteConnection)connection))
            {
                using (SQLiteDataAdapter da = new SQLiteDataAdapter(cmd))
                {
                    // Fill adds the result's columns and rows to the empty table.
                    da.Fill(dt);
                }
            }

            return dt;
        }

        public override DataSet ReadDataSet(object connection, string sqlQuery)
        {
            DataSet ds = new DataSet();
            using (SQLiteCommand cmd = new SQLiteCommand(sqlQuery, (SQLiteConnection)connection))
            {
                using (SQLiteDataAdapter da = new SQLiteDataAdapter(cmd))
                {
                    da.Fill(ds);
                }
            }

            return ds;
        }

        public override void ExecuteNonQuery(object connection, string sqlQuery)
        {
            using (SQLiteCommand command = new SQLiteCommand(sqlQuery, (SQLiteConnection)connection))
            {
                // Commit runs only after the statement succeeds; if it throws, the transaction is
                // disposed uncommitted and its changes are not kept.
                using (SQLiteTransaction transaction = ((SQLiteConnection)connection).BeginTransaction())
                {
                    command.ExecuteNonQuery();
                    transaction.Commit();
                }
            }
        }

        public override RecordReaderBase ExecuteReader(object connection, string sqlQuery)
        {
            using (SQLiteCommand command = new SQLiteCommand(sqlQuery, (SQLiteConnection)connection))
            {
                return new SQLiteRecordReader(command.ExecuteReader());
            }
        }
    }
}
