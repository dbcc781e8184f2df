/*
 * Covers two parts of ValvoVex: SQLiteDBEngine against a real database file in the temp folder,
 * and Globals.ParseHeader on column headers. The engine test creates a database under the name
 * parts and addresses it by that name in every later call. It builds a table with a full-text
 * index, searches it, filters it with conditions and checks the cases the engine rejects. The
 * finally block disconnects that name before deleting the file.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using ValvoVex.Engine.SQLite;
using ValvoVex.Model;
using Xunit;

namespace Program.Tests.ValvoVex
{
    public class SQLiteDBEngineTests
    {
        /// <summary>
        /// Two of the three names contain "bracket", which the full-text search relies on.
        /// </summary>
        static DataTable Parts()
        {
            var dt = new DataTable("Parts");
            dt.Columns.Add("Id", typeof(long));
            dt.Columns.Add("Name", typeof(string));
            dt.Columns.Add("Cost", typeof(double));
            dt.Rows.Add(1L, "titanium bracket", 12.5);
            dt.Rows.Add(2L, "steel bracket", 4.0);
            dt.Rows.Add(3L, "copper wire", 7.25);
            return dt;
        }

        [Fact]
        public void CreatesTableWithFullTextIndexAndFindsRows()
        {
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".db");
            var engine = new SQLiteDBEngine();
            try
            {
                engine.CreateDatabase("parts", path);
                var colDefs = new List<DatabaseColumnDefinition>
                {
                    new DatabaseColumnDefinition("Id", "INTEGER", isPK: true),
                    new DatabaseColumnDefinition("Name", "TEXT"),
                    new DatabaseColumnDefinition("Cost", "REAL"),
                };
                // The last argument asks for a full-text index, which needs the primary key set on
                // Id.
                engine.CreateTable("parts", Parts(), colDefs, true);

                Assert.True(engine.TableExists("parts", "Parts"));
                Assert.False(engine.IsTableEmpty("parts", "Parts"));

                // The search goes to vParts, not Parts, and matches both bracket rows.
                DataTable found = engine.ExecuteFullTextSearch("parts", "vParts", "bracket");
                Assert.Equal(2, found.Rows.Count);

                // Conditions are grouped by table. The second condition carries OR logic, so a row
                // matching either name is kept, giving 2 rows.
                var conditions = new List<Tuple<string, List<QueryCondition>>>
                {
                    Tuple.Create("Parts", new List<QueryCondition>
                    {
                        new QueryCondition { Field = "Name", Operator = "=", Value = "copper wire" },
                        new QueryCondition { Field = "Name", Operator = "=", Value = "steel bracket", Logic = Globals.QUERYCONDITION_LOGIC_OR },
                    })
                };
                DataTable rows = engine.GetTableData("parts", "Parts", "SELECT * FROM Parts", conditions);
                Assert.Equal(2, rows.Rows.Count);

                // A table without a primary key can't carry a full-text index.
                var noKey = new List<DatabaseColumnDefinition> { new DatabaseColumnDefinition("Name", "TEXT") };
                var plain = new DataTable("Plain");
                plain.Columns.Add("Name", typeof(string));
                // The failure surfaces as a plain Exception.
                Assert.Throws<Exception>(() => engine.CreateTable("parts", plain, noKey, true));

                // The same database can't be created twice.
                Assert.Throws<Exception>(() => engine.CreateDatabase("parts", path));
            }
            finally
            {
                // Releases the named connection before the file is deleted.
                engine.DisconnectDatabase("parts");
                File.Delete(path);
            }
        }
    }

    public class GlobalsTests
    {
        [Fact]
        public void ParseHeaderSplitsSectionsAndRejectsMalformedOnes()
        {
            // ParseHeader writes its results into these ref variables, so each call is checked by
            // reading them afterwards.
            string name = null, type = null, unit = null, attribute = null;
            Globals.Kind kind = Globals.Kind.Undefined;

            // A header is a name followed by type, unit, kind and attribute, separated by
            // semicolons inside parentheses.
            Globals.ParseHeader("Speed (double; m/s; Metric; Mean)", ref name, ref type, ref unit, ref kind, ref attribute);
            Assert.Equal(new[] { "Speed", "double", "m/s", "Mean" }, new[] { name, type, unit, attribute });
            Assert.Equal(Globals.Kind.Metric, kind);

            // With three sections and a lowercase "metric", the kind is reset from Metric to
            // Undefined.
            Globals.ParseHeader("Mass (double; kg; metric)", ref name, ref type, ref unit, ref kind, ref attribute);
            Assert.Equal(Globals.Kind.Undefined, kind); // kinds are case-sensitive

            // Without parentheses, the whole text is the name and the kind is Attribute.
            Globals.ParseHeader("Plain name", ref name, ref type, ref unit, ref kind, ref attribute);
            Assert.Equal("Plain name", name);
            Assert.Equal(Globals.Kind.Attribute, kind);

            Globals.ParseHeader("Bad (a; b))", ref name, ref type, ref unit, ref kind, ref attribute);
            Assert.Equal(string.Empty, name); // unmatched parentheses leave every output empty

            // Five sections are more than the parser accepts, so the call throws.
            Assert.Throws<Exception>(() => Globals.ParseHeader("X (a; b; Input; Mean; extra)", ref name, ref type, ref unit, ref kind, ref attribute));
        }
    }
}
