/*
 * Holds a database's name, type and connection string; the constructor and Reset set all three to
 * empty strings.
 */
using System;

namespace ValvoVex.Model
{
    public class DatabaseInfo
    {
        public string Name { get; set; }
        public string Type { get; set; }
        public string ConnectionString { get; set; }
        public DatabaseInfo()
        {
            Reset();
        }
        public void Reset()
        {
            Name = string.Empty;
            Type = string.Empty;
            ConnectionString = string.Empty;
        }
    }
}
