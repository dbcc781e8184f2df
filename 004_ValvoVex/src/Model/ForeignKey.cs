/*
 * Names the table and column that a foreign key column points to;
 * GenerateQueryForTableColDefinition renders it as REFERENCES table (column).
 */
namespace ValvoVex.Model
{
    public class ForeignKey
    {
        public string TableName { get; set; }
        public string ColumnName { get; set; }

        public ForeignKey(string tableName, string colName)
        {
            TableName = tableName;
            ColumnName = colName;
        }

    }
}
