/*
 * Describes one SQLite column: its name, its type text and its PRIMARY KEY, NOT NULL, UNIQUE and
 * foreign key constraints, which Globals.GenerateQueryForTableColDefinition turns into a column
 * clause.
 */
using System;

namespace ValvoVex.Model
{
    public class DatabaseColumnDefinition
    {
        public string Name { get; set; }
        /// <summary>
        /// SQLite type text such as TEXT or REAL, not a CLR type.
        /// </summary>
        public string Type { get; set; }
        public bool IsPK { get; set; }
        public ForeignKey FK { get; set; }
        public bool IsUnique { get; set; }
        public bool IsNotNull { get; set; }

        public DatabaseColumnDefinition(string name, string type, bool isPK = false, ForeignKey fk = null, bool isUnique = false, bool isNotNull = false)
        {
            Name = name;
            Type = type;
            IsPK = isPK;
            FK = fk;
            // For a primary key column, IsUnique and IsNotNull keep their default false, so only
            // PRIMARY KEY is emitted for it; other columns store the flags passed in.
            if ( this.IsPK ){
                isUnique = false;
                isNotNull = false;
            }else{
                IsUnique = isUnique;
                IsNotNull = isNotNull;
            }
        }
    }
}
