/*
 * Keeps imported projects and their cost objects in one SQLite file under the local application
 * data folder. Each public method opens its own connection through Open, which creates the folder
 * if needed and runs the schema before any other statement, so callers need no setup step.
 * Statements are built by Command from name and value pairs, and Execute runs one and disposes it.
 * AddProject writes a project and all its cost objects in one transaction. FTSearchDB joins the
 * full-text table back to CostObject and Project through the shared id.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using TrueViewerDomain;

namespace TrueViewerLib
{
    /// <summary>
    /// The store of imported projects and their cost objects, searched by word.
    /// </summary>
    public interface IDatabase
    {
        void AddProject(TPProject project, PbsElementList elements);
        List<SearchResults> FTSearchDB(List<string> searchStrings);
        List<string> GetDBStats();
        List<DirFileElement> GetPaths(string fileName);
        void ClearDatabase();
        void DumpDatabase(string fileName);
    }

    /// <summary>
    /// IDatabase in one SQLite file. Each cost object's tags and note go into a full-text table
    /// whose row id is the cost object's id.
    /// </summary>
    public class SLDatabase : IDatabase
    {
        /// <summary>
        /// The database file; it is made with its tables on first use.
        /// </summary>
        public static string DatabaseFile = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TrueViewer", "TrueViewer.sqlite");

        /// <summary>
        /// Every statement uses IF NOT EXISTS, so running the schema on each open leaves existing
        /// tables and rows as they are. CostObject.ProjectId points at Project.Id. The full-text
        /// table has only a Tags column; its rowid is set to CostObject.Id, and that link is the
        /// only one between them.
        /// </summary>
        const string Schema =
            "CREATE TABLE IF NOT EXISTS Project (Id INTEGER PRIMARY KEY, Name TEXT, Path TEXT, Extension TEXT, Version TEXT, LastMod INTEGER);" +
            "CREATE TABLE IF NOT EXISTS CostObject (Id INTEGER PRIMARY KEY, ProjectId INTEGER, Name TEXT, OrderNum INTEGER, Indent INTEGER, " +
            "DefinitionName TEXT, InternalName TEXT, Note TEXT);" +
            "CREATE VIRTUAL TABLE IF NOT EXISTS CostObjectTags USING fts4(Tags);";

        /// <summary>
        /// Stores a project and its cost objects, replacing an earlier import of the same file.
        /// </summary>
        public void AddProject(TPProject project, PbsElementList elements)
        {
            // The deletes and inserts commit together below. If anything throws first, disposing
            // the uncommitted transaction rolls it back, and the earlier import stays as it was.
            using (SQLiteConnection con = Open())
            using (SQLiteTransaction tr = con.BeginTransaction())
            {
                // The order is needed: tag rows are found through CostObject, so they must go
                // before CostObject, and CostObject rows are found through Project, so they must
                // go before Project. A file is matched on path, name and extension together; the
                // version is not part of the match.
                Execute(con, "DELETE FROM CostObjectTags WHERE rowid IN (SELECT c.Id FROM CostObject c JOIN Project p ON c.ProjectId = p.Id " +
                    "WHERE p.Path = @path AND p.Name = @name AND p.Extension = @ext);" +
                    "DELETE FROM CostObject WHERE ProjectId IN (SELECT Id FROM Project WHERE Path = @path AND Name = @name AND Extension = @ext);" +
                    "DELETE FROM Project WHERE Path = @path AND Name = @name AND Extension = @ext;",
                    "@path", project.Path, "@name", project.Name, "@ext", project.Extension);
                Execute(con, "INSERT INTO Project (Name, Path, Extension, Version, LastMod) VALUES (@name, @path, @ext, @version, @lastMod)",
                    "@name", project.Name, "@path", project.Path, "@ext", project.Extension, "@version", project.Version, "@lastMod", project.lastMod);
                // Id is an INTEGER PRIMARY KEY and so the rowid, so the last inserted rowid is the
                // new project's Id.
                long projectId = con.LastInsertRowId;
                foreach (PbsElement ele in elements.eleList)
                {
                    Execute(con, "INSERT INTO CostObject (ProjectId, Name, OrderNum, Indent, DefinitionName, InternalName, Note) " +
                        "VALUES (@project, @name, @order, @indent, @def, @internal, @note)",
                        "@project", projectId, "@name", ele.Name, "@order", ele.Order, "@indent", ele.Indent,
                        "@def", ele.DefinitionName, "@internal", ele.InternalName, "@note", ele.Note);
                    // LastInsertRowId now holds the cost object just inserted, so the tag row
                    // shares its id. The indexed text is the tags joined by spaces, then the note:
                    // tags ["engine", "mk2"] with note "rev A" give "engine mk2 rev A", so note
                    // words are found too.
                    Execute(con, "INSERT INTO CostObjectTags (rowid, Tags) VALUES (@id, @tags)",
                        "@id", con.LastInsertRowId, "@tags", string.Join(" ", ele.tags) + " " + ele.Note);
                }
                tr.Commit();
            }
        }

        /// <summary>
        /// The cost objects whose tags hold every word of the search strings (words split at white
        /// space, in any case), in project and row order.
        /// </summary>
        public List<SearchResults> FTSearchDB(List<string> searchStrings)
        {
            // A null separator array splits at white space, and a null string counts as empty:
            // ["wing  spar", null] gives ["wing", "spar"].
            string[] words = searchStrings.SelectMany(s => (s ?? string.Empty).Split((char[])null, StringSplitOptions.RemoveEmptyEntries)).ToArray();
            List<SearchResults> ret = new List<SearchResults>();
            // With no words the database is never opened.
            if (words.Length == 0)
            {
                return ret;
            }
            // Each word becomes a quoted phrase with inner quotes doubled, so words such as OR or
            // NEAR are not read as query operators. The word a"b becomes "a""b". Space-separated
            // terms in an fts4 MATCH must all be present.
            string match = string.Join(" ", words.Select(w => "\"" + w.Replace("\"", "\"\"") + "\""));
            using (SQLiteConnection con = Open())
            using (SQLiteCommand cmd = Command(con,
                "SELECT c.Id, c.Name, c.OrderNum, p.Id, p.Name, p.Path, p.Version, p.Extension FROM CostObjectTags t " +
                "JOIN CostObject c ON c.Id = t.rowid JOIN Project p ON p.Id = c.ProjectId WHERE t.Tags MATCH @match ORDER BY p.Id, c.OrderNum",
                "@match", match))
            using (SQLiteDataReader r = cmd.ExecuteReader())
            {
                while (r.Read())
                {
                    // ProjectPath joins the stored folder and the project name with a backslash.
                    // The extension is not added to it and is returned only in ProjectExtension.
                    ret.Add(new SearchResults
                    {
                        COId = r.GetInt32(0),
                        COName = Text(r, 1),
                        Order = r.GetInt32(2),
                        ProjectId = r.GetInt32(3),
                        ProjectName = Text(r, 4),
                        ProjectPath = Text(r, 5) + "\\" + Text(r, 4),
                        ProjectVersion = Text(r, 6),
                        ProjectExtension = Text(r, 7)
                    });
                }
            }
            return ret;
        }

        /// <summary>
        /// One "version;extension;count" entry for each version and extension of stored projects.
        /// </summary>
        public List<string> GetDBStats()
        {
            List<string> ret = new List<string>();
            using (SQLiteConnection con = Open())
            using (SQLiteCommand cmd = Command(con, "SELECT Version, Extension, COUNT(*) FROM Project GROUP BY Version, Extension ORDER BY Version, Extension"))
            using (SQLiteDataReader r = cmd.ExecuteReader())
            {
                while (r.Read())
                {
                    // COUNT returns a 64-bit integer, hence GetInt64. A NULL version or extension
                    // prints as an empty field.
                    ret.Add(string.Format("{0};{1};{2}", Text(r, 0), Text(r, 1), r.GetInt64(2)));
                }
            }
            return ret;
        }

        /// <summary>
        /// Every stored file of the project of that name.
        /// </summary>
        public List<DirFileElement> GetPaths(string fileName)
        {
            List<DirFileElement> ret = new List<DirFileElement>();
            using (SQLiteConnection con = Open())
            using (SQLiteCommand cmd = Command(con, "SELECT Path, Name, Extension FROM Project WHERE Name = @name ORDER BY Id", "@name", fileName))
            using (SQLiteDataReader r = cmd.ExecuteReader())
            {
                while (r.Read())
                {
                    ret.Add(new DirFileElement { Path = Text(r, 0), FileName = Text(r, 1), Extension = Text(r, 2) });
                }
            }
            return ret;
        }

        public void ClearDatabase()
        {
            using (SQLiteConnection con = Open())
            {
                // The tables themselves stay. No transaction is used, so the three deletes run one
                // after another.
                Execute(con, "DELETE FROM CostObjectTags; DELETE FROM CostObject; DELETE FROM Project;");
            }
        }

        /// <summary>
        /// Writes every project as a line "Name;Path;Extension;Version", followed by its cost
        /// objects, one a line: "Order;Indent;Name;DefinitionName;Note".
        /// </summary>
        public void DumpDatabase(string fileName)
        {
            // The LEFT JOIN keeps projects without cost objects; their rows carry NULL in every
            // cost object column.
            using (SQLiteConnection con = Open())
            using (SQLiteCommand cmd = Command(con,
                "SELECT p.Id, p.Name, p.Path, p.Extension, p.Version, c.OrderNum, c.Indent, c.Name, c.DefinitionName, c.Note " +
                "FROM Project p LEFT JOIN CostObject c ON c.ProjectId = p.Id ORDER BY p.Id, c.OrderNum"))
            using (SQLiteDataReader r = cmd.ExecuteReader())
            using (StreamWriter w = new StreamWriter(fileName, false))
            {
                // Holds the Id of the last project whose line was written. It starts at -1, which
                // no inserted Id takes, so the first row always writes a project line.
                long project = -1;
                while (r.Read())
                {
                    // Rows come sorted by project Id, so a project line is written only when the
                    // Id changes.
                    if (r.GetInt64(0) != project)
                    {
                        project = r.GetInt64(0);
                        w.WriteLine(string.Join(";", Text(r, 1), Text(r, 2), Text(r, 3), Text(r, 4)));
                    }
                    // A NULL order means the LEFT JOIN found no cost object, and the project gets
                    // only its own line.
                    if (!r.IsDBNull(5))
                    {
                        w.WriteLine("\t" + string.Join(";", r.GetInt32(5), r.GetInt32(6), Text(r, 7), Text(r, 8), Text(r, 9)));
                    }
                }
            }
        }

        private static SQLiteConnection Open()
        {
            // The folder must exist before SQLite can create the file; creating a folder that
            // already exists does nothing.
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(DatabaseFile)));
            SQLiteConnection con = new SQLiteConnection("Data Source=" + DatabaseFile);
            con.Open();
            Execute(con, Schema);
            return con;
        }

        /// <summary>
        /// A command with its parameters given as name, value, name, value...
        /// </summary>
        private static SQLiteCommand Command(SQLiteConnection con, string sql, params object[] parameters)
        {
            SQLiteCommand cmd = new SQLiteCommand(sql, con);
            // The array must hold an even count of entries, a name followed by its value.
            for (int i = 0; i < parameters.Length; i += 2)
            {
                // A null value is bound as DBNull, so the column stores NULL.
                cmd.Parameters.AddWithValue((string)parameters[i], parameters[i + 1] ?? DBNull.Value);
            }
            return cmd;
        }

        private static void Execute(SQLiteConnection con, string sql, params object[] parameters)
        {
            using (SQLiteCommand cmd = Command(con, sql, parameters))
            {
                cmd.ExecuteNonQuery();
            }
        }

        private static string Text(SQLiteDataReader r, int col)
        {
            // NULL reads as an empty string, and any other value is turned into text by
            // Convert.ToString.
            return r.IsDBNull(col) ? string.Empty : Convert.ToString(r.GetValue(col));
        }
    }
}
