/*
 * Declares the operations a database engine must provide: checking for, creating, deleting,
 * connecting and disconnecting a named database, creating and filling tables, reading rows and
 * running full-text searches. Callers name each database by a string, and the path or connection
 * string is needed only to find, create or open it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using ValvoVex.Model;

namespace ValvoVex.Engine.Base
{
    public abstract class DBEngineBase
    {
        public abstract bool DoesDatabaseExist(string databaseName, string path);
        public abstract void DeleteDatabase(string databaseName, string databaseFilePath);
        public abstract void CreateDatabase(string databaseName, string path);

        public abstract void CreateTable(string databaseName, DataTable dt, List<DatabaseColumnDefinition> colDefs, bool fullTextSearch);
        public abstract void ConnectDatabase(string databaseName, string connectionString);
        public abstract void DisconnectDatabase(string databaseName);

        /// <summary>
        /// queryConditionsList pairs a table prefix with its conditions; the SQLite engine appends
        /// them to queryString as a WHERE clause.
        /// </summary>
        public abstract DataTable GetTableData(string databaseName, string tableName, string queryString, List<Tuple<string, List<QueryCondition>>> queryConditionsList, int topRows = int.MinValue);
        public abstract DataTable ExecuteFullTextSearch(string databaseName, string virtualTableName, string searchString, int topRows = int.MinValue);
        public abstract bool IsTableEmpty(string databaseName, string tableName);
        public abstract bool TableExists(string databaseName, string tableName);
        public abstract void ExecuteNonQuery(string databaseName, string query);
    }
}
