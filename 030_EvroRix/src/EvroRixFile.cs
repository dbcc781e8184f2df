/*
 * Keeps a working folder on disk and moves tables between DataTable, CSV, Excel and zip form.
 * KBFolderPath names the folder. CreateKBFolder and UnZipKBFile both wipe it before use. ZipKBFile
 * packs whatever it holds. The CSV writer and reader are built to mirror each other: column names
 * pass through GetAdjustedColumnNameWithUNCInfo on the way out and ParseHeader on the way back,
 * numbers use the invariant culture, and a null value becomes an empty field. The nested CsvReader
 * joins physical lines while a quoted field is still open, splits on commas outside quotes, and
 * passes each field to Csv.Unescape.
 */
using Accord.Math;
using Accord.Statistics.Analysis;
using Accord.Statistics.Distributions.Univariate;
using Accord.Statistics.Models.Regression;
using Accord.Statistics.Models.Regression.Fitting;
using Accord.Statistics.Models.Regression.Linear;
using ComponentFactory.Krypton.Workspace;
using Microsoft.Win32;
using Microsoft.Win32.SafeHandles;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace EvroRix
{
    /// <summary>
    /// Instances hold only the folder path, so one object can serve any number of reads and writes
    /// against that folder.
    /// </summary>
    public class EvroRixFile
    {
        /// <summary>
        /// Starts empty, so until KBFolderPath is set CreateKBFolder throws and both read methods
        /// return null.
        /// </summary>
        string m_evroRixFolderPath = "";
        public string KBFolderPath
        {
            get
            {
                return m_evroRixFolderPath;
            }
            set
            {
                m_evroRixFolderPath = value;
            }

        }

        //--------------------------------------

        public void CreateKBFolder()
        {
            // An empty path is rejected up front, so the recursive delete below can never be
            // pointed at a blank path.
            if (String.IsNullOrEmpty(m_evroRixFolderPath))
            {
                throw new Exception("EvroRix folder path is empty!!!");
            }
            //
            if (System.IO.Directory.Exists(m_evroRixFolderPath))
            {
                // Deletes recursively, so the folder always starts empty and every file already in
                // it is lost.
                System.IO.Directory.Delete(m_evroRixFolderPath, true);
            }
            //
            System.IO.Directory.CreateDirectory(m_evroRixFolderPath);
        }

        /// <summary>
        /// Writes one header line and then one line per row; a null table returns before the
        /// StreamWriter is created, so no file is written or truncated.
        /// </summary>
        public void DataTableToCSVFile(System.Data.DataTable dt, string csvFileName)
        {
            if (dt == null)
            {
                return;
            }
            //
            using (System.IO.StreamWriter sw = new System.IO.StreamWriter(csvFileName))
            {

                List<string> Tokens = new List<string>();
                foreach (System.Data.DataColumn column in dt.Columns)
                {
                    // Header names are adjusted here, and on reading CSVFileToDataTable parses
                    // them back with ParseHeader, so both sides must agree on that header form.
                    string adjustedColumnName = ApplicationSpace.Workspace.GetAdjustedColumnNameWithUNCInfo(column.ColumnName, true);
                    Tokens.Add(Csv.Escape(adjustedColumnName));
                }
                string sFileRow = string.Join(",", Tokens.ToArray());
                sw.WriteLine(sFileRow);
                //
                //
                foreach (System.Data.DataRow row in dt.Rows)
                {
                    List<string> rowTokens = new List<string>();
                    foreach (System.Data.DataColumn column in dt.Columns)
                    {
                        if (column.DataType == typeof(string))
                        {
                            // Only string values are escaped; a DBNull in a string column prints
                            // as an empty field because DBNull.ToString returns an empty string.
                            rowTokens.Add(Csv.Escape(row[column].ToString()));
                        }
                        else if (column.DataType == typeof(Guid))
                        {
                            // Guid text holds only hex digits and hyphens, so it never needs
                            // quoting.
                            rowTokens.Add(row[column].ToString());
                        }
                        else if (column.DataType == typeof(double))
                        {
                            // DBNull becomes an empty field, which the reader leaves unset so the
                            // value comes back as DBNull.
                            if (row[column] == DBNull.Value)
                            {
                                rowTokens.Add("");
                            }
                            else
                            {
                                double dValue = (double)row[column];
                                // The invariant culture keeps the decimal point a period; a
                                // culture with a decimal comma would write 3.5 as "3,5" and split
                                // it into two fields.
                                string sValue = dValue.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                rowTokens.Add(sValue);
                            }
                        }
                        else if (column.DataType == typeof(long))
                        {
                            if (row[column] == DBNull.Value)
                            {
                                rowTokens.Add("");
                            }
                            else
                            {
                                long lValue = (long)row[column];
                                string sValue = lValue.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                rowTokens.Add(sValue);
                            }
                        }
                        else if (column.DataType == typeof(int))
                        {
                            if (row[column] == DBNull.Value)
                            {
                                rowTokens.Add("");
                            }
                            else
                            {
                                int iValue = (int)row[column];
                                string sValue = iValue.ToString(System.Globalization.CultureInfo.InvariantCulture);
                                rowTokens.Add(sValue);
                            }
                        }
                        else if (column.DataType == typeof(DateTime))
                        {
                            if (row[column] == DBNull.Value)
                            {
                                rowTokens.Add("");
                            }
                            else
                            {
                                DateTime dValue = (DateTime)row[column];
                                // The invariant "d" format is month/day/year with no time part, so
                                // a value at 14:30 reads back at midnight.
                                string sValue = dValue.ToString("d", System.Globalization.CultureInfo.InvariantCulture);
                                rowTokens.Add(sValue);
                            }
                        }
                        else
                        {
                            // Any other column type, such as bool or decimal, stops the export
                            // here; the using block still closes the writer, so the header and
                            // earlier rows stay in the file.
                            throw new Exception("Invalid data type to export");
                        }

                    }
                    //
                    string sTableRow = string.Join(",", rowTokens.ToArray());
                    sw.WriteLine(sTableRow);
                }
            }

        }

        /// <summary>
        /// Returns null when the folder path or the file name is empty, or when the file is
        /// missing; otherwise the first record defines the columns and every later record becomes a
        /// row.
        /// </summary>
        public System.Data.DataTable CSVFileToDataTable(string csvFileName)
        {
            if (
                String.IsNullOrEmpty(m_evroRixFolderPath)
                ||
                String.IsNullOrEmpty(csvFileName)
                )
            {
                return null;
            }
            //
            if (!System.IO.File.Exists(csvFileName))
            {
                return null;
            }
            //
            System.Data.DataTable dt = new System.Data.DataTable();
            string[] lines = System.IO.File.ReadAllLines(csvFileName);
            //
            using (var reader = new CsvReader(csvFileName))
            {
                int iRow = 0;
                // Records come from CsvReader already split and unescaped, so a quoted field
                // holding commas or line breaks arrives as one token.
                foreach (string[] aRow in reader.RowEnumerator)
                {
                    if (iRow == 0)
                    {
                        foreach (string aToken in aRow)
                        {
                            string rawHeader = "";
                            string shortName = "";
                            string unit = "";
                            GlobalDefinitions.Kind kind = GlobalDefinitions.Kind.Attribute;
                            // Only rawHeader and shortName are used below; unit and kind are
                            // parsed but ignored here.
                            ApplicationSpace.Workspace.ParseHeader(aToken, ref rawHeader, ref shortName, ref unit, ref kind);
                            //
                            Type columnType = null;
                            // A known short name picks the column type through two lookups: short
                            // name to value type, then value type to .NET type.
                            if (shortName != "")
                            {
                                if (ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict.ContainsKey(shortName))
                                {
                                    int iValueType = ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict[shortName];
                                    columnType = ApplicationSpace.Workspace.DataTypes.ValueTypeToDataTypeDict[iValueType];
                                    // The column takes the parsed raw name, as in the untyped
                                    // branch; DataTableToCSVFile adds the type and unit again.
                                    dt.Columns.Add(rawHeader, columnType);
                                }
                            }
                            else
                            {
                                // An untyped column named exactly "Id" becomes a Guid column,
                                // matching the Guid branch of the writer; every other untyped
                                // column is read as text.
                                if (rawHeader=="Id")
                                {
                                    dt.Columns.Add(rawHeader, typeof(System.Guid));
                                }
                                else
                                {
                                    dt.Columns.Add(rawHeader, typeof(string));
                                }
                            }
                        }
                    }
                    else
                    {
                        //new row
                        DataRow dtRow = dt.NewRow();
                        // Tokens are matched to columns by position, so each record's fields must
                        // follow the header order.
                        int iColumn = 0;
                        foreach (string aToken in aRow)
                        {
                            DataColumn dtColumn = dt.Columns[iColumn];

                            // An empty token leaves the cell unset, so it stays DBNull; an empty
                            // string column therefore comes back as DBNull, not "".
                            if (aToken.Length > 0)
                            {
                                if (dtColumn.DataType == typeof(string))
                                {
                                    dtRow[iColumn] = aToken;
                                }
                                else if (dtColumn.DataType == typeof(Guid))
                                {
                                    // The Guid constructor throws on text that is not a valid
                                    // Guid, which aborts the whole import.
                                    Guid guid = new Guid(aToken);
                                    dtRow[iColumn] = guid;
                                }
                                else if (dtColumn.DataType == typeof(double))
                                {
                                    // Parsing with the invariant culture matches how
                                    // DataTableToCSVFile formatted the value.
                                    double dValue = Double.Parse(aToken, System.Globalization.CultureInfo.InvariantCulture);
                                    dtRow[iColumn] = dValue;
                                }
                                else if (dtColumn.DataType == typeof(long))
                                {
                                    long lValue = long.Parse(aToken, System.Globalization.CultureInfo.InvariantCulture);
                                    dtRow[iColumn] = lValue;
                                }
                                else if (dtColumn.DataType == typeof(int))
                                {
                                    int iValue = int.Parse(aToken, System.Globalization.CultureInfo.InvariantCulture);
                                    dtRow[iColumn] = iValue;
                                }
                                else if (dtColumn.DataType == typeof(DateTime))
                                {
                                    // Reads back the invariant month/day/year text the writer
                                    // produced; a malformed value throws and ends the import.
                                    DateTime dValue = DateTime.Parse(aToken, System.Globalization.CultureInfo.InvariantCulture);
                                    dtRow[iColumn] = dValue;
                                }
                                else
                                {
                                    throw new Exception("Invalid data type to import");
                                }
                            }

                            iColumn++;

                        }
                        // The row is added only after all its tokens are set, so a parse failure
                        // leaves no half-filled row in the table.
                        dt.Rows.Add(dtRow);
                    }

                    iRow++;
                }
            }

            // The reader has been disposed by this point, and the table is returned with all its
            // rows.
            return dt;

        }

        /// <summary>
        /// Builds a copy of the table with an Id column stored as text and adjusted column names,
        /// then writes it into a new .xlsx workbook.
        /// </summary>
        public void DataTableToExcelFile(System.Data.DataTable dt, string excelFileName)
        {
            if (dt == null)
            {
                return;
            }
            //
            System.Data.DataTable dt2 = dt.Clone();
            //
            if (dt2.Columns.Contains("Id"))
            {
                dt2.Columns["Id"].DataType = typeof(string);
            }
            //
            foreach (System.Data.DataRow row in dt.Rows)
            {
                // ImportRow copies each row into the new schema, so Guid Id values land in the
                // copy as strings.
                dt2.ImportRow(row);
            }
            //
            foreach (System.Data.DataColumn column in dt.Columns)
            {
                // Columns are renamed only after the rows are imported; the lookup uses the
                // original name, which the clone shares with the source table.
                string adjustedColumnName = ApplicationSpace.Workspace.GetAdjustedColumnNameWithUNCInfo(column.ColumnName, true);
                dt2.Columns[column.ColumnName].ColumnName = adjustedColumnName;
            }
            //
            SpreadsheetGear.IWorkbook workbook = SpreadsheetGear.Factory.GetWorkbook();
            // The table is copied into the sheet named "Sheet1" of the new workbook, starting at
            // cell A1.
            workbook.Worksheets["Sheet1"].Cells["A1"].CopyFromDataTable(dt2, SpreadsheetGear.Data.SetDataFlags.None);
            // OpenXMLWorkbook writes the .xlsx format whatever extension excelFileName has.
            workbook.SaveAs(excelFileName, SpreadsheetGear.FileFormat.OpenXMLWorkbook);
            workbook.Close();
        }
        /// <summary>
        /// Same null rules as CSVFileToDataTable; reads the used range of the active worksheet as
        /// formatted text, so cells arrive as displayed strings read under the current culture.
        /// </summary>
        public System.Data.DataTable ExcelFileToDataTable(string excelFileName)
        {
            if (
                String.IsNullOrEmpty(m_evroRixFolderPath)
                ||
                String.IsNullOrEmpty(excelFileName)
                )
            {
                return null;
            }
            //
            if (!System.IO.File.Exists(excelFileName))
            {
                return null;
            }
            //
            SpreadsheetGear.IWorkbook workbook = SpreadsheetGear.Factory.GetWorkbook(excelFileName, System.Globalization.CultureInfo.CurrentCulture);
            System.Data.DataSet dataSet = workbook.ActiveWorksheet.UsedRange.GetDataSet(SpreadsheetGear.Data.GetDataFlags.FormattedText);
            // The DataSet is already built at this point, so the workbook can be closed before the
            // result is checked.
            workbook.Close();
            //
            if (dataSet == null || dataSet.Tables.Count != 1)
            {
                return null;
            }

            return GlobalDefinitions.GetAdjustedDataTable(dataSet.Tables[0]);
        }
        /// <summary>
        /// Does nothing when the path is empty or the folder is absent, so it can be called at any
        /// time.
        /// </summary>
        public void DeleteTempFolder()
        {
            if (String.IsNullOrEmpty(m_evroRixFolderPath) == false)
            {
                if (System.IO.Directory.Exists(m_evroRixFolderPath))
                {
                    System.IO.Directory.Delete(m_evroRixFolderPath, true);
                }
            }
        }

        /// <summary>
        /// Adds the folder's contents at the archive root, so entry paths carry no folder name; if
        /// the folder is missing an empty archive is still saved.
        /// </summary>
        public void ZipKBFile(string kbZipFileName)
        {
            using (Ionic.Zip.ZipFile zip = new Ionic.Zip.ZipFile())
            {
                if (System.IO.Directory.Exists(m_evroRixFolderPath))
                {
                    zip.AddDirectory(m_evroRixFolderPath, "");
                }
                //
                zip.Save(kbZipFileName);
            }
        }
        /// <summary>
        /// The folder is deleted first, so its old contents are gone even when the zip file turns
        /// out to be missing and the method returns early.
        /// </summary>
        public void UnZipKBFile(string kbZipFilePath)
        {
            DeleteTempFolder();
            //
            if (!System.IO.File.Exists(kbZipFilePath))
            {
                return;
            }
            //
            using (Ionic.Zip.ZipFile zip = Ionic.Zip.ZipFile.Read(kbZipFilePath))
            {
                foreach (Ionic.Zip.ZipEntry e in zip)
                {
                    // Entries that resolve outside the folder, such as "../x.txt", are skipped
                    // rather than extracted.
                    if (!IsEntryInsideFolder(m_evroRixFolderPath, e.FileName))
                    {
                        continue;
                    }
                    // OverwriteSilently lets a later entry with the same name replace an earlier
                    // one without an error.
                    e.Extract(m_evroRixFolderPath, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently);
                }
            }

        }

        /// <summary>
        /// Resolves the entry against the folder and checks that the result still lies under it; an
        /// empty folder path means the current directory.
        /// </summary>
        private static bool IsEntryInsideFolder(string baseFolder, string entryName)
        {
            string basePath = Path.GetFullPath(String.IsNullOrEmpty(baseFolder) ? "." : baseFolder);
            // The trailing separator stops a sibling folder from matching: without it, "C:\kb2\a"
            // would pass as lying inside "C:\kb".
            if (!basePath.EndsWith(Path.DirectorySeparatorChar.ToString()))
            {
                basePath += Path.DirectorySeparatorChar;
            }
            // GetFullPath collapses ".." segments; a rooted entry name makes Combine return the
            // entry path alone, which then fails the prefix test.
            string entryPath = Path.GetFullPath(Path.Combine(basePath, entryName));
            // The comparison ignores case, so a folder path that differs from the entry only in
            // letter case still counts as inside.
            return entryPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
        }
        //===========================================================
        //General-purpose class for reading data from a comma-separated values (CSV) file, as per RFC 4180.
        public sealed class CsvReader : IDisposable
        {
            /// <summary>
            /// Counts records yielded, not physical lines read.
            /// </summary>
            private long __rowno = 0;
            /// <summary>
            /// Set by the constructors, closed at the end of enumeration, and disposed in Dispose.
            /// </summary>
            private System.IO.TextReader __reader = null;

            /// <summary>
            /// Matches a comma only when an even number of quotes follows it to the end of the
            /// line, so a,"b,c",d splits into a, "b,c" and d.
            /// </summary>
            private static Regex rexCsvSplitter = new Regex(@",(?=(?:[^""]*""[^""]*"")*(?![^""]*""))");
            /// <summary>
            /// Matches a line with an odd number of quotes, meaning a quoted field is still open
            /// and the next line belongs to the same record.
            /// </summary>
            private static Regex rexRunOnLine = new Regex(@"^[^""]*(?:""[^""]*""[^""]*)*""[^""]*$");

            /// <summary>
            /// Opens the file for reading only; the stream is owned by the StreamReader built in
            /// the next constructor.
            /// </summary>
            public CsvReader(string fileName)
              : this(new System.IO.FileStream(fileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)) { }

            public CsvReader(System.IO.Stream stream)
            {
                // The StreamReader takes over the stream, so disposing the reader also closes the
                // stream.
                __reader = new System.IO.StreamReader(stream);
            }

            // An enumerator to fetch the next row of data
            public System.Collections.IEnumerable RowEnumerator
            {
                get
                {
                    // Throws only when no input reader exists.
                    if (__reader == null) throw new ApplicationException("I can't start reading without CSV input.");
                    // The counter restarts each time the enumeration begins.
                    __rowno = 0;
                    string sLine = "";
                    string sNextLine = "";

                    while ((sLine = __reader.ReadLine()) != null)
                    {
                        while (rexRunOnLine.IsMatch(sLine) && (sNextLine = __reader.ReadLine()) != null) sLine += "\n" + sNextLine;
                        // A record joined from two physical lines counts once here.
                        __rowno++;
                        // The split leaves quotes around fields; they are removed by Unescape on
                        // the next line.
                        string[] values = rexCsvSplitter.Split(sLine);
                        for (int i = 0; i < values.Length; i++) values[i] = Csv.Unescape(values[i]);
                        // Rows are produced lazily, one per request, so the file is read only as
                        // far as the caller enumerates.
                        yield return values;
                    }
                    // Reached only when enumeration runs to the end; if the caller stops early,
                    // Dispose is what closes the reader.
                    __reader.Close();
                }
            }

            // Returns the line number of the last record read
            public long RowIndex
            {
                // Reflects the last record produced, counted the same way as __rowno.
                get { return __rowno; }
            }

            // Implement the IDisposable interface
            public void Dispose()
            {
                // Safe to call after the enumeration has already closed the reader.
                if (__reader != null) __reader.Dispose();
            }
        }

        //===========================================================
        // Class with methods specific to the CSV file format.
        public static class Csv
        {
            /// <summary>
            /// A field containing a comma, a quote or a line feed gets wrapped in quotes; a
            /// carriage return alone does not trigger quoting.
            /// </summary>
            private static char[] CHARACTERS_THAT_MUST_BE_QUOTED = { ',', '"', '\n' };
            private const string QUOTE = "\"";
            private const string ESCAPED_QUOTE = "\"\"";

            // Escapes a string according to the CSV file format rules.
            public static string Escape(string s)
            {
                // Quotes are doubled before wrapping, so say "hi" becomes "say ""hi""", which
                // Unescape turns back into the original text.
                if (s.Contains(QUOTE))
                {
                    s = s.Replace(QUOTE, ESCAPED_QUOTE);
                }
                if (s.IndexOfAny(CHARACTERS_THAT_MUST_BE_QUOTED) > -1)
                {
                    s = QUOTE + s + QUOTE;
                }
                return s;
            }

            // Unescapes a CSV field.
            public static string Unescape(string s)
            {
                // Only a field both starting and ending with a quote is treated as quoted; any
                // other field is returned exactly as read.
                if (s.StartsWith(QUOTE) && s.EndsWith(QUOTE))
                {
                    // Removes the outer quotes, so "a,b" becomes a,b.
                    s = s.Substring(1, s.Length - 2);
                    if (s.Contains(ESCAPED_QUOTE))
                    {
                        // Turns each doubled quote back into one, reversing the doubling done in
                        // Escape.
                        s = s.Replace(ESCAPED_QUOTE, QUOTE);
                    }
                }
                return s;
            }
        }


    }

}
