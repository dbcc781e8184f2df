/*
 * Runs the engine operations against SQLite files, keeping one open connection per database name
 * in a dictionary that most methods look up first. ConnectDatabase or CreateDatabase must register
 * a name before tables can be created or read; on an unregistered name each method returns early,
 * returns null or throws. Statements go through a shared SQLiteRecordset, while CreateTable also
 * drives its own transaction to bulk-insert rows. Optional full-text search pairs a table with an
 * fts4 virtual table that triggers keep in step. Connections leave the dictionary through
 * DisconnectDatabase or DeleteDatabase, or are disposed by the finalizer.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using ValvoVex.Engine.Base;
using ValvoVex.Model;

namespace ValvoVex.Engine.SQLite
{
    public class SQLiteDBEngine : DBEngineBase
    {
        /// <summary>
        /// An entry is added only after its connection opens and is removed when the connection is
        /// disposed, so presence means an open connection owned by this engine.
        /// </summary>
        Dictionary<string, SQLiteConnection> _dataSetConnectionPool;
        /// <summary>
        /// Has no fields, so one instance serves every statement; the connection is passed on each
        /// call.
        /// </summary>
        SQLiteRecordset _recordSet;

        public SQLiteDBEngine()
        {
            _dataSetConnectionPool = new Dictionary<string, SQLiteConnection>();
            _recordSet = new SQLiteRecordset();
        }

        /// <summary>
        /// Doubles single quotes so the text can sit inside a '...' SQL literal, e.g. it's becomes
        /// it''s.
        /// </summary>
        static string EscapeSingleQuoted(object value)
        {
            return Convert.ToString(value).Replace("'", "''");
        }

        /// <summary>
        /// Doubles double quotes for text placed between double quotes in the generated SQL, e.g.
        /// say "hi" becomes say ""hi"".
        /// </summary>
        static string EscapeDoubleQuoted(object value)
        {
            return Convert.ToString(value).Replace("\"", "\"\"");
        }

        /// <summary>
        /// Doubles closing brackets for names placed inside [...], e.g. a]b becomes a]]b.
        /// </summary>
        static string EscapeBracketed(object value)
        {
            return Convert.ToString(value).Replace("]", "]]");
        }

        /// <summary>
        /// Either test alone is enough: a registered name or any file at path returns true, and the
        /// two are not checked against each other.
        /// </summary>
        public override bool DoesDatabaseExist(string databaseName, string path)
        {
            if (_dataSetConnectionPool.ContainsKey(databaseName))
            {
                return true;
            }

            if (File.Exists(path))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Disposes and unregisters the connection first, so the file is no longer held open when
        /// File.Delete runs, then deletes the file, then removes this database's row from the
        /// dataset registry table. That last step goes through ExecuteNonQuery, which does nothing
        /// if the registry database is not connected.
        /// </summary>
        public override void DeleteDatabase(string databaseName, string databaseFilePath)
        {
            if (_dataSetConnectionPool.ContainsKey(databaseName))
            {
                _dataSetConnectionPool[databaseName].Dispose();
                _dataSetConnectionPool.Remove(databaseName);
            }

            if (File.Exists(databaseFilePath))
            {
                File.Delete(databaseFilePath);
            }

            string query = $"DELETE FROM {Globals.DATATABLE_NAME_DATASET} WHERE [Name] = '{EscapeSingleQuoted(databaseName)}' and [DatabaseType] = '{Globals.DATABASE_TYPE_SQLITE}'";
            ExecuteNonQuery(Globals.DATABASE_NAME_DATASET, query);
        }

        /// <summary>
        /// Throws when the name is registered or the file exists, so CreateFile never runs over an
        /// existing file; the new empty file is then opened, and the name is registered when this
        /// returns.
        /// </summary>
        public override void CreateDatabase(string databaseName, string path)
        {
            if (DoesDatabaseExist(databaseName, path))
            {
                throw new Exception($"Database {databaseName} already exists!");
            }

            SQLiteConnection.CreateFile(path);

            // ConnectDatabase reads the DataSource key back out of this string to create the
            // folder.
            string connectionString = "DataSource = " + path;

            ConnectDatabase(databaseName, connectionString);
        }

        /// <summary>
        /// Creates dt's table in the named database, optionally with a full-text twin, and copies
        /// every row of dt into it. Does nothing if the name is empty, dt is null or has no
        /// columns, or the database is not connected. colDefs must be non-null, since it is
        /// searched for each column.
        /// </summary>
        public override void CreateTable(string databaseName, DataTable dt, List<DatabaseColumnDefinition> colDefs, bool fullTextSearch)
        {
            if (string.IsNullOrEmpty(databaseName) || dt == null || dt.Columns.Count == 0)
            {
                return;
            }

            if (!_dataSetConnectionPool.ContainsKey(databaseName))
            {
                return;
            }

            SQLiteConnection connection = _dataSetConnectionPool[databaseName];
            string[] colDefinitionStrings = new string[dt.Columns.Count];
            string[] colNameStrings = new string[dt.Columns.Count];
            string[] paramNameStrings = new string[dt.Columns.Count];

            for (int i = 0; i < dt.Columns.Count; i++)
            {
                DataColumn col = dt.Columns[i];

				// colDef is null when no definition has this column's name; the generator receives
				// it as is.
				DatabaseColumnDefinition colDef = colDefs.FirstOrDefault(x => x.Name == col.ColumnName);
				colDefinitionStrings[i] = Globals.GenerateQueryForTableColDefinition(col, colDef);

                // Names and parameters line up by index: columns Id and Title give "[Id], [Title]"
                // and "$0, $1", and row value j later fills parameter j.
                colNameStrings[i] = $"[{col.ColumnName}]";

                paramNameStrings[i] = $"${i}";
            }

            string colDefinitionsString = string.Join(", ", colDefinitionStrings);

            string queryCreateTable = $"CREATE TABLE {dt.TableName} ( {colDefinitionsString} )";
            _recordSet.ExecuteNonQuery(connection, queryCreateTable);

            string colNamesString = string.Join(", ", colNameStrings);
            string paramNameListString = string.Join(", ", paramNameStrings);

            // The triggers exist before any row is inserted, so the insert trigger also fills the
            // virtual table with the rows copied below.
            if (fullTextSearch)
            {
                string pkColName = string.Empty;

                DatabaseColumnDefinition pkColDef = colDefs.FirstOrDefault(x => x.IsPK);
                if (pkColDef != null)
                {
                    pkColName = pkColDef.Name;
                }
                else
                {
                    // The plain table was already created above, so it remains when this throws.
                    throw new Exception($"Can't create full text search on a table without primary key!");
                }

                // For table Notes this gives vNotes with the same bracketed columns, plus
                // Notes_insertTrigger, Notes_deleteTrigger and Notes_updateTrigger.
                string virtualTableName = $"v{dt.TableName}";
                string queryCreateVirtualTable = $"CREATE VIRTUAL TABLE { virtualTableName } USING fts4( { colNamesString } )";
                _recordSet.ExecuteNonQuery(connection, queryCreateVirtualTable);

                // Prefixes each column with new. so the triggers copy the inserted or updated row,
                // e.g. new.[Title].
                string[] newColNameStrings = new string[colNameStrings.Count()];
                for (int i = 0; i < colNameStrings.Count(); i++)
                {
                    newColNameStrings[i] = "new." + colNameStrings[i];
                }
                string newColNamesString = string.Join(", ", newColNameStrings);

                string queryCreateInsertTrigger = $"CREATE TRIGGER { dt.TableName }_insertTrigger AFTER INSERT ON { dt.TableName } BEGIN INSERT INTO { virtualTableName }( { colNamesString } ) VALUES( { newColNamesString } ); END;";
                _recordSet.ExecuteNonQuery(connection, queryCreateInsertTrigger);

                // Rows are matched in the virtual table by the primary key column.
                string queryCreateDeleteTrigger = $"CREATE TRIGGER { dt.TableName }_deleteTrigger AFTER DELETE ON { dt.TableName } BEGIN DELETE FROM { virtualTableName } WHERE [{ pkColName }] = old.[{ pkColName }]; END;";
                _recordSet.ExecuteNonQuery(connection, queryCreateDeleteTrigger);

                // An update is mirrored as delete-old then insert-new, matched on the old key, so
                // a row whose key changed is still found.
                string queryCreateUpdateTrigger = $"CREATE TRIGGER { dt.TableName }_updateTrigger AFTER UPDATE ON { dt.TableName } BEGIN DELETE FROM { virtualTableName } WHERE [{ pkColName }] = old.[{ pkColName }]; INSERT INTO { virtualTableName }( { colNamesString } ) VALUES( { newColNamesString } ); END;";
                _recordSet.ExecuteNonQuery(connection, queryCreateUpdateTrigger);
            }

            string queryInsertRecord = $"INSERT INTO {dt.TableName}( {colNamesString} ) VALUES( {paramNameListString} );";

            // All rows go in under one transaction; if an insert throws, the transaction is
            // disposed without Commit and none of the rows are kept.
            using (SQLiteTransaction trans = connection.BeginTransaction())
            {
                // One command is reused for every row; only the parameter values change.
                using (SQLiteCommand insertCommand = connection.CreateCommand())
                {
                    insertCommand.CommandText = queryInsertRecord;

                    for (int i = 0; i < paramNameStrings.Count(); i++)
                    {
                        SQLiteParameter p = insertCommand.CreateParameter();
                        p.ParameterName = paramNameStrings[i];
                        insertCommand.Parameters.Add(p);
                    }

                    for (int i = 0; i < dt.Rows.Count; i++)
                    {
                        DataRow row = dt.Rows[i];
                        for (int j = 0; j < paramNameStrings.Count(); j++)
                        {
                            // Values are taken by column position, the same order used to build
                            // the parameter names.
                            insertCommand.Parameters[j].Value = row[j] != null ? row[j] : DBNull.Value;
                        }

                        insertCommand.ExecuteNonQuery();
                    }

                    trans.Commit();
                }
            }
        }

        /// <summary>
        /// Opens and registers a connection under databaseName; a name already registered is left
        /// as it is, even if connectionString differs. The connection stays open until
        /// DisconnectDatabase, DeleteDatabase or the finalizer disposes it.
        /// </summary>
        public override void ConnectDatabase(string databaseName, string connectionString)
        {
            if (_dataSetConnectionPool.ContainsKey(databaseName))
            {
                return;
            }

            // The database's folder may not exist yet, as the dataset folder on a new machine.
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath((string)new SQLiteConnectionStringBuilder(connectionString)["DataSource"])));
            SQLiteConnection connection = new SQLiteConnection(connectionString);

            connection.Open();
            // Permits loading SQLite extensions on this connection.
            connection.EnableExtensions(true);
            // Added only after Open succeeds, so a failed open leaves no entry.
            _dataSetConnectionPool.Add(databaseName, connection);
        }

        /// <summary>
        /// Closes, disposes and unregisters the connection; unknown names are ignored, so a second
        /// call does nothing.
        /// </summary>
        public override void DisconnectDatabase(string databaseName)
        {
            if (!_dataSetConnectionPool.ContainsKey(databaseName))
            {
                return;
            }

            SQLiteConnection connection = _dataSetConnectionPool[databaseName];
            connection.Close();
            connection.Dispose();
            _dataSetConnectionPool.Remove(databaseName);
        }

        /// <summary>
        /// Runs queryString on the named connection, appending a WHERE clause built from
        /// queryConditionsList, and returns null if the name is not connected. A null list leaves
        /// the query unchanged.
        /// </summary>
        public override DataTable GetTableData(string databaseName, string tableName, string queryString, List<Tuple<string, List<QueryCondition>>> queryConditionsList, int topRows = int.MinValue)
        {
            if (!_dataSetConnectionPool.ContainsKey(databaseName))
            {
                return null;
            }

            SQLiteConnection connection = _dataSetConnectionPool[databaseName];

            if (queryConditionsList != null)
            {
                List<string> andQueryConditions = new List<string>();
                List<string> orQueryConditions = new List<string>();

                // Each condition becomes prefix.[Field]Operator"Value", e.g. prefix t, field Name,
                // operator = and value abc give t.[Name]="abc". Conditions whose Logic is neither
                // AND nor OR are dropped, and Item2 must not be null.
                foreach (Tuple<string, List<QueryCondition>> queryConditions in queryConditionsList)
                {
                    string tableSource = queryConditions.Item1;

                    List<QueryCondition> conditions = queryConditions.Item2;
                    if (conditions.Count > 0)
                    {
                        foreach (QueryCondition cond in conditions)
                        {
                            if (cond.Logic == Globals.QUERYCONDITION_LOGIC_AND)
                            {
                                andQueryConditions.Add($@"{tableSource}.[{ EscapeBracketed(cond.Field) }]{ cond.Operator }""{ EscapeDoubleQuoted(cond.Value) }""");
                            }

                            if (cond.Logic == Globals.QUERYCONDITION_LOGIC_OR)
                            {
                                orQueryConditions.Add($@"{tableSource}.[{ EscapeBracketed(cond.Field) }]{ cond.Operator }""{ EscapeDoubleQuoted(cond.Value) }""");
                            }
                        }
                    }
                }

                // AND terms come first and OR terms follow them: A1, A2 and O1 give WHERE A1 AND
                // A2 OR O1, and with only OR terms the clause is WHERE O1 OR O2.
                if (andQueryConditions.Any())
                {
                    queryString += " WHERE " + string.Join(" AND ", andQueryConditions);

                    if (orQueryConditions.Any())
                    {
                        queryString += " OR " + string.Join(" OR ", orQueryConditions);
                    }
                }
                else if (orQueryConditions.Any())
                {
                    queryString += " WHERE " + string.Join(" OR ", orQueryConditions);
                }
            }

            // queryString must end where a WHERE clause may follow, since the conditions are
            // appended to its end.
            return _recordSet.ReadDataTable(connection, queryString);
        }

        /// <summary>
        /// Throws when not connected. EXISTS yields a single row holding 1 or 0, so the sum is 0
        /// only for a table with no rows.
        /// </summary>
        public override bool IsTableEmpty(string databaseName, string tableName)
        {
            if (!_dataSetConnectionPool.ContainsKey(databaseName))
            {
                throw new Exception("Database is not connected");
            }

            string query = $"SELECT EXISTS(SELECT 1 FROM {tableName}) AS {Globals.DATATABLE_FIELD_ALIASES_COUNT}";

            RecordReaderBase reader = _recordSet.ExecuteReader(_dataSetConnectionPool[databaseName], query);

            long numResult = 0;

            while (reader.Read())
            {
                numResult += reader.ReadLong(Globals.DATATABLE_FIELD_ALIASES_COUNT);
            }

            if (numResult == 0)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Unknown names return silently, so the caller gets no error when the database is not
        /// connected.
        /// </summary>
        public override void ExecuteNonQuery(string databaseName, string query)
        {
            if (!_dataSetConnectionPool.ContainsKey(databaseName))
            {
                return;
            }

            _recordSet.ExecuteNonQuery(_dataSetConnectionPool[databaseName], query);
        }

        /// <summary>
        /// Throws when not connected; counts sqlite_master entries of type table with this name,
        /// which include the fts4 virtual tables that CreateTable makes.
        /// </summary>
        public override bool TableExists(string databaseName, string tableName)
        {
            if (!_dataSetConnectionPool.ContainsKey(databaseName))
            {
                throw new Exception("Database is not connected");
            }

            string query = $"SELECT COUNT(*) AS {Globals.DATATABLE_FIELD_ALIASES_COUNT} FROM sqlite_master WHERE type='table' and name='{ EscapeSingleQuoted(tableName) }'";

            RecordReaderBase reader = _recordSet.ExecuteReader(_dataSetConnectionPool[databaseName], query);

            long numResult = 0;

            while (reader.Read())
            {
                numResult += reader.ReadLong(Globals.DATATABLE_FIELD_ALIASES_COUNT);
            }

            if (numResult > 0)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Returns null if not connected; an empty or null search returns every row of the virtual
        /// table, while vNotes with cat runs SELECT * FROM vNotes WHERE vNotes MATCH "cat".
        /// </summary>
        public override DataTable ExecuteFullTextSearch(string databaseName, string virtualTableName, string searchString, int topRows = int.MinValue)
        {
            if (!_dataSetConnectionPool.ContainsKey(databaseName))
            {
                return null;
            }

            SQLiteConnection connection = _dataSetConnectionPool[databaseName];

            string query = $"SELECT * FROM {virtualTableName}";
            if (!string.IsNullOrEmpty(searchString))
            {
                query += $" WHERE {virtualTableName} MATCH \"{EscapeDoubleQuoted(searchString)}\"";
            }

            return _recordSet.ReadDataTable(connection, query);
        }

        /// <summary>
        /// Disposes connections still in the dictionary when the engine is collected without having
        /// been disconnected.
        /// </summary>
        ~SQLiteDBEngine()
        {
            foreach (KeyValuePair<string, SQLiteConnection> entry in _dataSetConnectionPool)
            {
                entry.Value.Dispose();
            }
        }
    }
}
