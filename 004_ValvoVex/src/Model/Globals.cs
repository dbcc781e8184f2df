/*
 * Defines shared table, field and condition names and the schemas built from them: each table gets
 * an in-memory DataTable builder and, for SQLite, a list of DatabaseColumnDefinition entries whose
 * types come from ConvertDotNetTypeToSQLiteTYPE. GenerateQueryForTableColDefinition combines a
 * DataColumn with its definition into one column clause made of the bracketed name, the type and
 * the constraints. ParseHeader splits a header such as "name (type; unit; kind; attribute)" into
 * its parts, relying on FindMatchingOpenParenPos to pair the last closing parenthesis with its
 * opening one. All members are static, and the name fields are writable statics that every caller
 * shares.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Linq;

namespace ValvoVex.Model
{
    public class Globals
    {
        /***********************************************************
         * DATETABLE Names
         * *********************************************************/
        public static string DATABASE_NAME_DATASET = "DataSet";
        /// <summary>
        /// Both start empty; as non-readonly public statics they hold whatever value other code
        /// last assigned.
        /// </summary>
        public static string DATABASE_CONNECTIONSTRING_DATASET = string.Empty;
        public static string SQLITEDATABASE_DEFAULT_PATH = string.Empty;

        public static string DATABASE_TYPE_SQLITE = "SQLite";
        public static string DATABASE_TYPE_MONGODB = "MongoDB";


        /// <summary>
        /// Table names are used as DataTable.TableName; the Findings name is also the target of the
        /// ForeignKey built in CreateFindingContentsDBTableColDefs.
        /// </summary>
        public static string DATATABLE_NAME_DATASET = "DataSet";
        public static string DATATABLE_NAME_DATASOURCE = "DataSource";
        public static string DATATABLE_NAME_FINDINGS = "Findings";
        public static string DATATABLE_NAME_FINDINGCONTENTS = "FindingContents";
        public static string DATATABLE_NAME_TAGS = "Tags";
        public static string VIRTUAL_DATATABLE_NAME_VFINDINGS = "vFindings";
        public static string VIRTUAL_DATATABLE_NAME_VDATASET = "vDataSet";

        /// <summary>
        /// Column names shared by the DataTable builders and the SQLite definition lists below, so
        /// both schemas use identical spellings.
        /// </summary>
        public static string DATATABLE_FIELD_NAME = "Name";
        public static string DATATABLE_FIELD_DATABASETYPE = "DatabaseType";
        public static string DATATABLE_FIELD_DESCRIPTION = "Description";
        public static string DATATABLE_FIELD_TAGS = "Tags";
        public static string DATATABLE_FIELD_CONNECTIONSTRING = "ConnectionString";
        public static string DATATABLE_FIELD_DATASET = "DataSet";
        public static string DATATABLE_FIELD_FINDING = "Finding";
        public static string DATATABLE_FIELD_DATASETID = "DataSetId";
        public static string DATATABLE_FIELD_FINDINGID = "FindingId";
        public static string DATATABLE_FIELD_FILTERCONDITIONS = "FilterConditions";
        public static string DATATABLE_FIELD_FINDINGCONTENTID = "FindingContentId";

        public static string DATATABLE_FIELD_DATASOURCEID = "DataSourceId";
        public static string DATATABLE_FIELD_DISPLAYORDER = "DisplayOrder";




        /***********************************************************
         * DATETABLE FIELD Aliases
         * *********************************************************/
        public static string DATATABLE_FIELD_ALIASES_FINDING = "Finding";
        public static string DATATABLE_FIELD_ALIASES_COUNT = "Count";

        /***********************************************************
         * SearchTable Field Names
         * *********************************************************/
        public static string SEARCHTABLE_FIELD_NAME = "Name";
        public static string SEARCHTABLE_FIELD_OPERATOR = "Operator";
        public static string SEARCHTABLE_FIELD_VALUE = "Value";

        /***********************************************************
         * QueryCondition Field Names
         * *********************************************************/
        public static string QUERYCONDITION_FIELD_FIELD = "Field";
        /// <summary>
        /// Column names that match the QueryCondition properties; QueryCondition.Logic takes one of
        /// the two logic strings and starts at AND after Reset.
        /// </summary>
        public static string QUERYCONDITION_FIELD_OPERATOR = "Operator";
        public static string QUERYCONDITION_FIELD_VALUE = "Value";
        public static string QUERYCONDITION_FIELD_LOGIC = "Logic";
        public static string QUERYCONDITION_FIELD_TYPE = "Type";
        public static string QUERYCONDITION_LOGIC_AND = "AND";
        public static string QUERYCONDITION_LOGIC_OR = "OR";



        /// <summary>
        /// Builds an empty DataSet table with six string columns, DataSetId first, in the same
        /// order as CreateDataSetDBTableColDefs; each call returns a new table.
        /// </summary>
        public static DataTable CreateDataSetTableStructure()
        {
            DataTable table = new DataTable()
            {
                TableName = Globals.DATATABLE_NAME_DATASET,
                Columns =
                {
                    { Globals.DATATABLE_FIELD_DATASETID, typeof(string)},
                    { Globals.DATATABLE_FIELD_NAME, typeof(string)},
                    { Globals.DATATABLE_FIELD_DESCRIPTION, typeof(string) },
                    { Globals.DATATABLE_FIELD_TAGS, typeof(string) },
                    { Globals.DATATABLE_FIELD_DATABASETYPE, typeof(string) },
                    { Globals.DATATABLE_FIELD_CONNECTIONSTRING, typeof(string) }
                }
            };
            return table;
        }

        /// <summary>
        /// Builds an empty Findings table; Observations is a long column written as a literal
        /// rather than a constant, so renaming it also means editing CreateFindingsDBTableColDefs.
        /// </summary>
        public static DataTable CreateFindingTableStructure()
        {
            DataTable findingDT = new DataTable()
            {
                TableName =Globals.DATATABLE_NAME_FINDINGS,
                Columns =
                {
                    { Globals.DATATABLE_FIELD_FINDINGID, typeof(string) },
                    { Globals.DATATABLE_FIELD_DATASOURCEID , typeof(string) },
                    { Globals.DATATABLE_FIELD_NAME, typeof(string) },
                    { "Observations", typeof(long) },
                    { Globals.DATATABLE_FIELD_DESCRIPTION, typeof(string) },
                    { Globals.DATATABLE_FIELD_FILTERCONDITIONS, typeof(string) }
                }
            };
            return findingDT;
        }

        /// <summary>
        /// Builds an empty FindingContents table. Its double columns are the eleven names from
        /// GetValidFindingContentAttributes plus Value, Pessimistic and Optimistic, so every
        /// attribute accepted by IsValidFindingContentAttribute names a column here; the literal
        /// names must stay in step with CreateFindingContentsDBTableColDefs.
        /// </summary>
        public static DataTable CreateFindingContentsTableStructure()
        {
            DataTable findingContentTable = new DataTable()
            {
                TableName = Globals.DATATABLE_NAME_FINDINGCONTENTS,
                Columns =
                {
                    { Globals.DATATABLE_FIELD_FINDINGCONTENTID, typeof(string) },
                    { Globals.DATATABLE_FIELD_FINDINGID , typeof(string) },
                    { Globals.DATATABLE_FIELD_NAME, typeof(string)},

                    { Globals.DATATABLE_FIELD_DISPLAYORDER, typeof(long) },

                    { "Method", typeof(string) },
                    { "Type", typeof(string) },
                    { "ColumnName", typeof(string) },
                    { "Kind", typeof(string) },

                    { "Value", typeof(double) },
                    { "Min", typeof(double) },
                    { "Max", typeof(double) },
                    { "25Percent", typeof(double) },
                    { "75Percent", typeof(double) },
                    { "Mean", typeof(double) },
                    { "Median", typeof(double) },
                    { "Mode", typeof(double) },
                    { "StandardDev", typeof(double) },
                    { "CV", typeof(double) },
                    { "RSquare", typeof(double) },
                    { "StandardError", typeof(double) },
                    { "Pessimistic", typeof(double) },
                    { "Optimistic", typeof(double) }
                }
            };
            return findingContentTable;
        }

        /// <summary>
        /// Returns the SQLite definitions for DataSet: every column is TEXT, DataSetId is the
        /// primary key, Name is UNIQUE and NOT NULL, and ConnectionString is NOT NULL. The order of
        /// the Add calls below sets the list order, which matches CreateDataSetTableStructure.
        /// </summary>
        public static List<DatabaseColumnDefinition> CreateDataSetDBTableColDefs()
        {
            List<DatabaseColumnDefinition> colDefs = new List<DatabaseColumnDefinition>();
            DatabaseColumnDefinition colDef_DataSetId = new DatabaseColumnDefinition(
                Globals.DATATABLE_FIELD_DATASETID, ConvertDotNetTypeToSQLiteTYPE(typeof(string)), isPK: true);
            DatabaseColumnDefinition colDef_Name = new DatabaseColumnDefinition(
                Globals.DATATABLE_FIELD_NAME, ConvertDotNetTypeToSQLiteTYPE(typeof(string)), isUnique: true, isNotNull : true);
            DatabaseColumnDefinition colDef_Description = new DatabaseColumnDefinition(
                Globals.DATATABLE_FIELD_DESCRIPTION, ConvertDotNetTypeToSQLiteTYPE(typeof(string)));
            DatabaseColumnDefinition colDef_Tags = new DatabaseColumnDefinition(
                Globals.DATATABLE_FIELD_TAGS, ConvertDotNetTypeToSQLiteTYPE(typeof(string)));
            DatabaseColumnDefinition colDef_DatabaseType = new DatabaseColumnDefinition(
                Globals.DATATABLE_FIELD_DATABASETYPE, ConvertDotNetTypeToSQLiteTYPE(typeof(string)));
            DatabaseColumnDefinition colDef_ConnectionString = new DatabaseColumnDefinition(
                Globals.DATATABLE_FIELD_CONNECTIONSTRING, ConvertDotNetTypeToSQLiteTYPE(typeof(string)), isNotNull: true);
            colDefs.Add(colDef_DataSetId);
            colDefs.Add(colDef_Name);
            colDefs.Add(colDef_Description);
            colDefs.Add(colDef_Tags);
            colDefs.Add(colDef_DatabaseType);
            colDefs.Add(colDef_ConnectionString);
            return colDefs;
        }

        /// <summary>
        /// Defines only the DataSourceId column, as a TEXT primary key.
        /// </summary>
        public static List<DatabaseColumnDefinition> CreateDataSourceDBTableColDefs()
        {
            List<DatabaseColumnDefinition> colDefs = new List<DatabaseColumnDefinition>();
            DatabaseColumnDefinition colDef_DataSourceId = new DatabaseColumnDefinition(
                Globals.DATATABLE_FIELD_DATASOURCEID, ConvertDotNetTypeToSQLiteTYPE(typeof(string)), isPK: true);
            colDefs.Add(colDef_DataSourceId);
            return colDefs;
        }

        /// <summary>
        /// Defines the single unconstrained TEXT column named Column, the same literal name
        /// CreateTagsTableStructure uses.
        /// </summary>
        public static List<DatabaseColumnDefinition> CreateTagsDBTableColDefs()
        {
            List<DatabaseColumnDefinition> colDefs = new List<DatabaseColumnDefinition>();
            DatabaseColumnDefinition colDef_Tags = new DatabaseColumnDefinition("Column", ConvertDotNetTypeToSQLiteTYPE(typeof(string)));
            colDefs.Add(colDef_Tags);
            return colDefs;
        }

        /// <summary>
        /// Returns the SQLite definitions for Findings: FindingId is the TEXT primary key, Name is
        /// NOT NULL, Observations maps long to INTEGER, and DataSourceId is plain TEXT with no
        /// foreign key.
        /// </summary>
        public static List<DatabaseColumnDefinition> CreateFindingsDBTableColDefs()
        {
            List<DatabaseColumnDefinition> colDefs = new List<DatabaseColumnDefinition>();
            DatabaseColumnDefinition colDef_FindingId = new DatabaseColumnDefinition(
                Globals.DATATABLE_FIELD_FINDINGID, Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(string)),isPK: true);
            DatabaseColumnDefinition colDef_DataSourceId = new DatabaseColumnDefinition(
                Globals.DATATABLE_FIELD_DATASOURCEID, ConvertDotNetTypeToSQLiteTYPE(typeof(string)));
            DatabaseColumnDefinition colDef_Name = new DatabaseColumnDefinition(
                Globals.DATATABLE_FIELD_NAME, Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(string)), isNotNull: true);
            DatabaseColumnDefinition colDef_Observations = new DatabaseColumnDefinition(
                "Observations", Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(long)));
            DatabaseColumnDefinition colDef_Description = new DatabaseColumnDefinition(
                Globals.DATATABLE_FIELD_DESCRIPTION, Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(string)));
            DatabaseColumnDefinition colDef_FilterConditions = new DatabaseColumnDefinition(
                Globals.DATATABLE_FIELD_FILTERCONDITIONS, Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(string)));

            colDefs.Add(colDef_FindingId);
            colDefs.Add(colDef_DataSourceId);
            colDefs.Add(colDef_Name);
            colDefs.Add(colDef_Observations);
            colDefs.Add(colDef_Description);
            colDefs.Add(colDef_FilterConditions);
            return colDefs;
        }

        /// <summary>
        /// Returns the 21 FindingContents definitions: FindingContentId is the primary key,
        /// FindingId references Findings, Name is NOT NULL, DisplayOrder is INTEGER, Method, Type
        /// and ColumnName are TEXT, and the fourteen statistic columns are REAL.
        /// </summary>
        public static List<DatabaseColumnDefinition> CreateFindingContentsDBTableColDefs()
        {
            List<DatabaseColumnDefinition> colDefs = new List<DatabaseColumnDefinition>();
            DatabaseColumnDefinition colDef_FindingContentId = new DatabaseColumnDefinition(
                Globals.DATATABLE_FIELD_FINDINGCONTENTID, Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(string)),isPK:true );
            // Rendered later as REFERENCES Findings (FindingId).
            ForeignKey fk = new ForeignKey(Globals.DATATABLE_NAME_FINDINGS,Globals.DATATABLE_FIELD_FINDINGID);
            // isPK is passed positionally as false; this column must stay non-primary, because
            // GenerateQueryForTableColDefinition throws for a column that is both a primary key
            // and a foreign key.
            DatabaseColumnDefinition colDef_FindingId = new DatabaseColumnDefinition(
                Globals.DATATABLE_FIELD_FINDINGID, Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(string)),false,fk);
            DatabaseColumnDefinition colDef_Name = new DatabaseColumnDefinition(
                Globals.DATATABLE_FIELD_NAME, Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(string)),isNotNull:true);
            DatabaseColumnDefinition colDef_DisplayOrder = new DatabaseColumnDefinition(
                Globals.DATATABLE_FIELD_DISPLAYORDER, ConvertDotNetTypeToSQLiteTYPE(typeof(long)));
            DatabaseColumnDefinition colDef_Method = new DatabaseColumnDefinition(
                "Method", Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(string)));
            DatabaseColumnDefinition colDef_Type = new DatabaseColumnDefinition(
                "Type", Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(string)));
            DatabaseColumnDefinition colDef_ColName = new DatabaseColumnDefinition(
                "ColumnName", Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(string)));
            DatabaseColumnDefinition colDef_Value = new DatabaseColumnDefinition(
                "Value", Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(double)));
            DatabaseColumnDefinition colDef_Min = new DatabaseColumnDefinition(
                "Min", Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(double)));
            DatabaseColumnDefinition colDef_Max = new DatabaseColumnDefinition(
                "Max", Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(double)));
            DatabaseColumnDefinition colDef_25Perc = new DatabaseColumnDefinition(
                "25Percent", Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(double)));
            DatabaseColumnDefinition colDef_75Perc = new DatabaseColumnDefinition(
                "75Percent", Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(double)));
            DatabaseColumnDefinition colDef_Mean = new DatabaseColumnDefinition(
                "Mean", Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(double)));
            DatabaseColumnDefinition colDef_Median = new DatabaseColumnDefinition(
                "Median", Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(double)));
            DatabaseColumnDefinition colDef_Mode = new DatabaseColumnDefinition(
                "Mode", Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(double)));
            DatabaseColumnDefinition colDef_StdDev = new DatabaseColumnDefinition(
                "StandardDev", Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(double)));
            DatabaseColumnDefinition colDef_CV = new DatabaseColumnDefinition(
                "CV", Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(double)));
            DatabaseColumnDefinition colDef_RSquare = new DatabaseColumnDefinition(
                "RSquare", Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(double)));
            DatabaseColumnDefinition colDef_StdError = new DatabaseColumnDefinition(
                "StandardError", Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(double)));
            DatabaseColumnDefinition colDef_Pess = new DatabaseColumnDefinition(
                "Pessimistic", Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(double)));
            DatabaseColumnDefinition colDef_Opti = new DatabaseColumnDefinition(
                "Optimistic", Globals.ConvertDotNetTypeToSQLiteTYPE(typeof(double)));

            colDefs.Add(colDef_FindingContentId);
            colDefs.Add(colDef_FindingId);
            colDefs.Add(colDef_Name);
            colDefs.Add(colDef_DisplayOrder);
            colDefs.Add(colDef_Method);
            colDefs.Add(colDef_Type);
            colDefs.Add(colDef_ColName);
            colDefs.Add(colDef_Value);
            colDefs.Add(colDef_Min);
            colDefs.Add(colDef_Max);
            colDefs.Add(colDef_25Perc);
            colDefs.Add(colDef_75Perc);
            colDefs.Add(colDef_Mean);
            colDefs.Add(colDef_Median);
            colDefs.Add(colDef_Mode);
            colDefs.Add(colDef_StdDev);
            colDefs.Add(colDef_CV);
            colDefs.Add(colDef_RSquare);
            colDefs.Add(colDef_StdError);
            colDefs.Add(colDef_Pess);
            colDefs.Add(colDef_Opti);
            return colDefs;
        }

        /// <summary>
        /// Builds an empty Tags table with one string column named Column, matching
        /// CreateTagsDBTableColDefs.
        /// </summary>
        public static DataTable CreateTagsTableStructure()
        {
            DataTable tagsDT = new DataTable()
            {
                TableName = Globals.DATATABLE_NAME_TAGS,
                Columns =
                {
                    { "Column", typeof(string) }
                }
            };
            return tagsDT;
        }

        /// <summary>
        /// Produces one SQLite column clause and returns null when col is null or its DataType has
        /// no SQLite mapping, so callers must check for null. Without colDef the type comes from
        /// col.DataType; with colDef it comes from colDef.Type, and the constraints follow in the
        /// order PRIMARY KEY, NOT NULL, Unique, REFERENCES.
        /// </summary>
        public static string GenerateQueryForTableColDefinition(DataColumn col, DatabaseColumnDefinition colDef)
        {
            if (col == null)
            {
                return null;
            }
            // This mapping of col.DataType decides the null return even when colDef supplies the
            // type, so a float column gives null whatever colDef holds.
            string type = Globals.ConvertDotNetTypeToSQLiteTYPE(col.DataType);
            if (type == null)
            {
                return null;
            }
            string query = $"[{col.ColumnName}] {type}";
            // Example: a string column named Tags with no definition gives [Tags] TEXT.
            if (colDef == null)
            {
                return query;
            }
            List<string> constraints = new List<string>();
            if (colDef.IsPK)
            {

                if (colDef.FK != null)
                {
                    // A column that is both a primary key and a foreign key raises an exception
                    // instead of producing a clause.
                    throw new Exception("can't have primary key and foreign key at the same field: " + colDef.Name);
                }
                constraints.Add("PRIMARY KEY");
            }

            if (colDef.IsNotNull) constraints.Add("NOT NULL");
            if (colDef.IsUnique) constraints.Add("Unique");
            if (colDef.FK != null)
                constraints.Add(string.Format("REFERENCES {0} ({1})", colDef.FK.TableName, colDef.FK.ColumnName));
            // The constraints are joined with single spaces. Example: the DataSet Name definition
            // gives [Name] TEXT NOT NULL Unique, while a definition with no constraints gives
            // [Description] TEXT followed by one trailing space.
            string constraintsStr = string.Empty;
            if (constraints.Any())
            {
                constraintsStr = string.Join(" ", constraints.ToArray());
            }
            // The name comes from the DataColumn, not from colDef.Name, and the two are never
            // compared.
            query = $"[{col.ColumnName}] {colDef.Type} {constraintsStr}";
            return query;
        }

        /// <summary>
        /// Maps a CLR type to SQLite type text: string and DateTime to TEXT, double to REAL, bool
        /// and the listed integer types to INTEGER, and byte[] to BLOB. Any other type, such as
        /// float, decimal or byte, and a null type give null.
        /// </summary>
        public static string ConvertDotNetTypeToSQLiteTYPE(Type type)
        {
            if (type == null)
            {
                return null;
            }
            if (type == typeof(string) || type == typeof(DateTime))
            {
                return "TEXT";
            }
            if (type == typeof(double))
            {
                return "REAL";
            }
            if (type == typeof(long) || type == typeof(bool) || type == typeof(int) || type == typeof(Int16) || type == typeof(Int32) || type == typeof(Int64))
            {
                return "INTEGER";
            }
            if (type == typeof(byte[]))
            {
                return "BLOB";
            }
            return null;
        }

        /// <summary>
        /// ParseHeader yields Attribute when the kind is missing or blank, and Undefined when the
        /// kind text does not parse.
        /// </summary>
        public enum Kind { Input, Metric, Attribute, CalibratedInput, Undefined };


        /// <summary>
        /// Splits "Pressure (double; bar; Input; Mean)" into propertyName Pressure,
        /// valueTypeShortName double, unit bar, kind Input and attribute Mean. Fewer sections leave
        /// the later outputs at their reset values, and more than four sections throws.
        /// headerString must not be null.
        /// </summary>
        public static void ParseHeader(string headerString, ref string propertyName, ref string valueTypeShortName, ref string unit, ref Globals.Kind kind, ref string attribute)
        {
            // All outputs are reset first, so every early return leaves empty strings and kind
            // Attribute.
            propertyName = string.Empty;
            valueTypeShortName = string.Empty;
            unit = string.Empty;
            kind = Kind.Attribute;
            attribute = string.Empty;
            // Double quotes are trimmed before whitespace, so spaces outside the quotes stop the
            // quote trim and the quotes stay in the name.
            headerString = headerString.Trim(new char[] { '\"' });

            string columnHeader = headerString.Trim();
            int closeParen = columnHeader.LastIndexOf(')');
            // With no closing parenthesis, the whole header is the property name, for example
            // Temperature.
            if (closeParen < 0)
            {
                propertyName = columnHeader;
                return;
            }
            // FindMatchingOpenParenPos takes the final character as the closing parenthesis, so
            // the pair lines up with closeParen only when the header ends with ')'. A result of 0
            // means no name comes before the bracket, and like -1 it returns with the reset
            // values.
            int openParen = FindMatchingOpenParenPos(columnHeader);
            if (openParen <= 0)
            {
                return;
            }
            propertyName = columnHeader.Substring(0, openParen).Trim();
            // Example: in "a(b)", openParen is 1 and closeParen is 3, so the content is
            // Substring(2, 1), which is b.
            string bracketContent = columnHeader.Substring(openParen + 1, closeParen - openParen - 1).Trim();
            string[] sep = new string[] { ";" };
            // StringSplitOptions.None keeps empty sections, so "x (;;)" gives three empty sections
            // and "x ()" gives one empty section.
            string[] sections = bracketContent.Split(sep, StringSplitOptions.None);
            if (sections.Length == 1)
            {
                valueTypeShortName = sections[0].Trim();
                return;
            }
            if (sections.Length == 2)
            {
                valueTypeShortName = sections[0].Trim();
                unit = sections[1].Trim();
                return;
            }
            if (sections.Length == 3)
            {
                valueTypeShortName = sections[0].Trim();
                unit = sections[1].Trim();
                string kindStr = sections[2].Trim();
                if (kindStr == "")
                {
                    kind = Kind.Attribute;
                    return;
                }
                // When parsing fails, TryParse sets kind to default(Kind), which is Input, so the
                // explicit Undefined is what marks unknown text. Matching is case-sensitive, and
                // numeric strings such as 1 also succeed.
                if (!Enum.TryParse<Kind>(kindStr, out kind))
                {
                    kind = Kind.Undefined;
                    return;
                }
                return;
            }
            if (sections.Length == 4)
            {
                valueTypeShortName = sections[0].Trim();
                unit = sections[1].Trim();
                string kindStr = sections[2].Trim();
                if (kindStr == "")
                {
                    kind = Kind.Attribute;
                }
                else {
                    // Handles the kind as the three-section case does, but without an early
                    // return, so the attribute is still read.
                    if (!Enum.TryParse<Kind>(kindStr, out kind))
                    {
                        kind = Kind.Undefined;
                    }
                }

                attribute = sections[3].Trim();
                return;
            }
            // Five or more sections end up here.
            throw new Exception("Invalid column name!!!");
        }

        /// <summary>
        /// Accepts only the exact, case-sensitive names that GetValidFindingContentAttributes also
        /// returns. Null, empty and whitespace give false, and Value, Pessimistic and Optimistic
        /// are rejected even though they are FindingContents columns.
        /// </summary>
        public static bool IsValidFindingContentAttribute(string attribute)
        {
            if (string.IsNullOrEmpty(attribute) || string.IsNullOrWhiteSpace(attribute))
            {
                return false;
            }
            if (attribute == "Min") return true;
            if (attribute == "Max") return true;
            if (attribute == "25Percent") return true;
            if (attribute == "75Percent") return true;
            if (attribute == "Mean") return true;
            if (attribute == "Median") return true;
            if (attribute == "Mode") return true;
            if (attribute == "StandardDev") return true;
            if (attribute == "CV") return true;
            if (attribute == "RSquare") return true;
            if (attribute == "StandardError") return true;
            return false;
        }

        /// <summary>
        /// Builds a new list on every call, so a caller can change it without affecting others;
        /// keep it in step with IsValidFindingContentAttribute.
        /// </summary>
        public static List<string> GetValidFindingContentAttributes()
        {
            List<string> attribs = new List<string>()
            {
                "Min","Max","25Percent","75Percent", "Mean", "Median","Mode","StandardDev","CV", "RSquare","StandardError"
            };
            return attribs;
        }
        /// <summary>
        /// Scans leftwards from the second-last character with a depth counter and returns the
        /// index of the matching '(', or -1 when the input is empty or no match exists.
        /// </summary>
        public static int FindMatchingOpenParenPos(string source)
        {
            if (string.IsNullOrEmpty(source))
            {
                return -1;
            }
            int posi = source.Length - 1;
            // The last character is never read; it is taken to be ')' and opens the count at 1.
            int openCount = 1;
            // posi is decremented before each read, so index 0 is still read even though the loop
            // stops at posi > 0.
            while (openCount > 0 && posi > 0)
            {
                char ch = source[--posi];
                if (ch == '(')
                    openCount--;
                else if (ch == ')')
                    openCount++;
            }
            // Example: "a(b)" reads b, then ( at index 1, and returns 1; "(b)" returns 0; ")"
            // alone never enters the loop and gives -1.
            if (openCount > 0)
            {
                return -1;
            }
            return posi;
        }
    }
}
