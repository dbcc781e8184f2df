/*
 * Builds a cost report as an Excel workbook and a Word document, writing the Word file through
 * Office COM automation from DataTables in the report data source and choices in the report
 * configuration. CreateReport clears earlier output, saves the workbook, then WriteoutWordReport
 * fills the document in a fixed order: summary and table of contents, mapping summary, per-item
 * activity and resource summaries with per-activity detail and CER data, optional input
 * differences, appendix, and finally the table-of-contents update and page numbers. The Get…Tuple
 * methods choose column names and source tables by mode (mapping, first level, WBS or PBS
 * grouping, WBSActRes) and pass them as tuples to the Write… methods. Page width and margins are
 * read once per document for sizing chart images. Excel and Word processes that appear during the
 * run are killed by comparing process-id snapshots.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using TrueBOE.Model;
using AldaVio.Statistics;
using Word = Microsoft.Office.Interop.Word;

namespace TrueBOE
{
    public partial class ReportEngine
    {
        private object endDoc = NameDefinition.EndOfDoc;
        private ReportDataSource _reportDataSource;
        private ReportConfiguration _reportConfiguration;

        /// <summary>
        /// Ids of Excel processes running just before Word is started. The finally block of
        /// WriteoutWordReport compares a later snapshot against this list, and any id that is new
        /// there is killed.
        /// </summary>
        private List<int> _preExcelProcessIds { get; set; }

        /// <summary>
        /// Ids of Word processes running just before this run's Word instance is created. An id
        /// absent here but present after the run belongs to a process started in between and is
        /// killed by KillProcess.
        /// </summary>
        private List<int> _preWordProcessIds { get; set; }

        #region properties

        public ReportDataSource ReportDataSource
        {
            get { return _reportDataSource; }
            set { _reportDataSource = value; }
        }

        public ReportConfiguration ReportConfiguration
        {
            get { return _reportConfiguration; }
            set { _reportConfiguration = value; }
        }

        /// <summary>
        /// Page width of the current document, read from its PageSetup right after creation. Word
        /// measures PageSetup values in points. FillImage subtracts both margins from it to get the
        /// printable width used to scale chart pictures, so these three values must be set before
        /// any table holding an image is written.
        /// </summary>
        public float PageWidth { get; set; }
        public float LeftMargin { get; set; }
        public float RightMargin { get; set; }

        #endregion

        /// <summary>
        /// Stores both references exactly as given, without copying or checking them. Every later
        /// write reads through these fields, so assigning either property afterwards changes what
        /// the next report uses.
        /// </summary>
        public ReportEngine(ReportDataSource reportDataSource, ReportConfiguration reportConfiguration)
        {
            _reportDataSource = reportDataSource;
            _reportConfiguration = reportConfiguration;
        }

        /// <summary>
        /// Global.DeleteAllReportFiles returns an empty string when the earlier report files could
        /// be removed, and otherwise a message naming the file that is in use. The workbook is
        /// written before the Word report, so if the Word step throws, the new Excel file is
        /// already on disk.
        /// </summary>
        public void CreateReport()
        {
            var fileInUse = Global.DeleteAllReportFiles(_reportConfiguration.ReportPath, _reportConfiguration.ReportName);

            if (fileInUse == string.Empty)
            {
                WriteoutExcelDataFile(_reportConfiguration.ReportPath, _reportConfiguration.ReportName);

                WriteoutWordReport(_reportConfiguration.ReportPath, _reportConfiguration.ReportName);
            }
            else
            {
                // OK retries the whole report by calling CreateReport again, which tries the
                // deletion afresh. Cancel ends the call without writing anything and without
                // raising an error. Each OK adds one more nested call, so a file that stays locked
                // keeps prompting until the user cancels.
                var result = MessageBox.Show(fileInUse, "File is in use", MessageBoxButton.OKCancel);
                if (result == MessageBoxResult.OK)
                {
                    CreateReport();
                }
            }
        }

        /// <summary>
        /// Copies the axis choices made per cost-object definition onto every per-cost-object CER
        /// selection of the currently selected mapping. Both the Jalvelin list and the plain list
        /// are updated from the same type-level entry. When no type-level entry exists for the
        /// selected mapping name, nothing changes.
        /// </summary>
        public void UpdateCERSelectionForCostObjects()
        {
            // FirstOrDefault takes the first type-level entry with the selected mapping name. The
            // two lookups below use SingleOrDefault instead, which throws
            // InvalidOperationException if the mapping name appears more than once in either list.
            var cerSelectionsForCostObjectType = _reportConfiguration.UserConfiguration.CERSelectionsForCostObjectTypes.FirstOrDefault(x => x.MappingName == _reportConfiguration.UserConfiguration.SelectMappingName);

            if (cerSelectionsForCostObjectType == null)
            {
                return;
            }

            var cerSelectionJalvelinForCostObject = _reportConfiguration.UserConfiguration.WBSCERSelectionJalvelinForCostObjects.SingleOrDefault(x => x.MappingName == _reportConfiguration.UserConfiguration.SelectMappingName);
            if (cerSelectionJalvelinForCostObject != null)
            {
                // Both lists receive values from the same type-level entry, so a cost object
                // present in both ends up with identical input and axis names in each.
                UpdateCERSelectionByType(cerSelectionJalvelinForCostObject.CERSelectionJalvelinForCostObjects, cerSelectionsForCostObjectType);
            }

            var cerSelectionForCostObject = _reportConfiguration.UserConfiguration.WBSCERSelectionForCostObjects.SingleOrDefault(x => x.MappingName == _reportConfiguration.UserConfiguration.SelectMappingName);
            if (cerSelectionForCostObject != null)
            {
                UpdateCERSelectionByType(cerSelectionForCostObject.CERSelectionForCostObjects, cerSelectionsForCostObjectType);
            }
        }

        /// <summary>
        /// Matches each per-cost-object selection to a type-level entry by CostObjectDefinitionName
        /// and overwrites its input name and the X and Y axis item and group names, in both long
        /// and short forms. A selection whose definition has no type-level match keeps its current
        /// values. A null list returns at once without changes.
        /// </summary>
        private void UpdateCERSelectionByType(List<CERSelectionForCostObject> cerSelectionForCostObject, CERSelectionsForCostObjectType cerSelectionsForCostObjectType)
        {
            if (cerSelectionForCostObject == null)
            {
                return;
            }

            foreach (var cerSelection in cerSelectionForCostObject)
            {
                // When several type-level entries share one definition name, only the first one
                // found is copied.
                var cerSelectionForCostObjectType = cerSelectionsForCostObjectType.CERSelectionForCostObjectTypes.FirstOrDefault(x => x.CostObjectDefinitionName == cerSelection.CostObjectDefinitionName);

                if (cerSelectionForCostObjectType != null)
                {
                    cerSelection.InputName = cerSelectionForCostObjectType.InputName;
                    cerSelection.XAxisItemName = cerSelectionForCostObjectType.XAxisItemName;
                    cerSelection.XAxisItemGroupName = cerSelectionForCostObjectType.XAxisItemGroupName;
                    cerSelection.YAxisItemName = cerSelectionForCostObjectType.YAxisItemName;
                    cerSelection.YAxisItemGroupName = cerSelectionForCostObjectType.YAxisItemGroupName;

                    cerSelection.XAxisItemShortName = cerSelectionForCostObjectType.XAxisItemShortName;
                    cerSelection.XAxisItemGroupShortName = cerSelectionForCostObjectType.XAxisItemGroupShortName;
                    cerSelection.YAxisItemShortName = cerSelectionForCostObjectType.YAxisItemShortName;
                    cerSelection.YAxisItemGroupShortName = cerSelectionForCostObjectType.YAxisItemGroupShortName;
                }
            }
        }

        /// <summary>
        /// Returns the ids of every process with the given name that is running at this moment, or
        /// an empty list when there are none. WriteoutWordReport takes one snapshot before it
        /// starts Word and one afterwards. KillProcess ends the processes whose ids appear only in
        /// the later snapshot.
        /// </summary>
        private List<int> GetProcessId(string processName)
        {
            var ids = new List<int>();

            var processes = Process.GetProcessesByName(processName);

            for (int i = 0; i < processes.Length; i++)
            {
                ids.Add(processes[i].Id);
            }
            return ids;
        }

        /// <summary>
        /// The path is built by plain string concatenation with no separator added, so ReportPath
        /// must already end with a directory separator. For example, a folder path ending in a
        /// separator, plus a report name, plus the Excel extension gives the full file name. The
        /// workbook is saved in Open XML format.
        /// </summary>
        private void WriteoutExcelDataFile(string reportPath, string reportName)
        {
            var excelFilePath = reportPath + reportName + NameDefinition.ExtensionExcel;
            _reportDataSource.Workbook.SaveAs(excelFilePath, SpreadsheetGear.FileFormat.OpenXMLWorkbook);
        }

        /// <summary>
        /// Drives one Word session through COM from creation to save. The content order matters:
        /// every heading has to be written before PostDocumentFormatAdjust updates the table of
        /// contents, and page numbers go in last. Any exception is rethrown as a plain Exception
        /// carrying only the original message. The finally block always releases the application
        /// object and kills the Excel or Word processes that appeared during the run.
        /// </summary>
        private void WriteoutWordReport(string reportPath, string reportName)
        {
            Word.Application wApp = null;
            Word.Document wDoc = null;
            try
            {
                // Both snapshots are taken before Word is created. The Word process started below
                // is therefore new when the finally block compares the lists, and it is ended even
                // if Quit was never reached.
                _preExcelProcessIds = GetProcessId(NameDefinition.ProcessExcel);
                _preWordProcessIds = GetProcessId(NameDefinition.ProcessWord);

                // i need the type of word from office. Word.Application is a semi-type
                Type officeType = Marshal.GetTypeFromCLSID(new Guid("000209FF-0000-0000-C000-000000000046"));
                // generate an instance of Word.Application
                wApp = (Word.Application)Activator.CreateInstance(officeType);

                // A new blank document receives all content. Every later helper is handed wDoc;
                // only the footer and spacing helpers go through the application's active window.
                Word.Documents docs = wApp.Documents;
                wDoc = docs.Add();

                #region document general format change

                // Line spacing is set on the active window's selection while the document is still
                // empty, before any text or table is inserted.
                PreDocumentFormatAdjust(wDoc);

                // These values are read once, after the spacing change and before any content is
                // added. FillImage uses them later to fit chart pictures to the printable width.
                PageWidth = wDoc.PageSetup.PageWidth;
                LeftMargin = wDoc.PageSetup.LeftMargin;
                RightMargin = wDoc.PageSetup.RightMargin;

                #endregion

                #region document summary

                // The document summary and the table of contents each end with a page break, so
                // the mapping summary starts on a fresh page. The table of contents is only filled
                // at the end, by UpdateTableOfContents in PostDocumentFormatAdjust.
                WriteDocumentSummary(wDoc);
                InsertPageBreak(wDoc);
                AddTableOfContents(wDoc);
                InsertPageBreak(wDoc);

                #endregion

                #region front table: Summary of Mapping

                WriteMappingSummary(wDoc);

                #endregion

                #region data tables

                // Both column maps depend only on the configuration, not on any single item, so
                // they are built once here and shared by every rolled-up section and item section
                // below.
                var itemActColumnDict = GetItemActColumnDict();

                var itemResColumnDict = GetItemResColumnDict();

                // First-level mode needs both the option and at least one first-level item. Each
                // first-level item then gets a rolled-up section, followed by one section per item
                // beneath it. Otherwise WriteItems runs once with an empty id, which
                // GetDistinctItemIds and GetItemIdandNameTuple treat as a flat list of all items.
                if (_reportDataSource.FirstLevelItems.Count > 0 && _reportConfiguration.UserConfiguration.Options.FirstLevel)
                {
                    foreach (var firstLevelItemIdToName in _reportDataSource.FirstLevelItems)
                    {
                        WriteFirstLevelItem(wDoc, firstLevelItemIdToName.Key, itemActColumnDict, itemResColumnDict);
                        WriteItems(wDoc, firstLevelItemIdToName.Key, itemActColumnDict, itemResColumnDict);
                    }
                }
                else
                {
                    WriteItems(wDoc, string.Empty, itemActColumnDict, itemResColumnDict);
                }

                // Input differences are written only when the option is set, and then on a page of
                // their own.
                if (_reportConfiguration.UserConfiguration.Options.IncludeInputDiff)
                {
                    InsertPageBreak(wDoc);
                    WriteInputDiff(wDoc);
                }

                #endregion

                // The appendix is always written, after all data sections and before the final
                // format pass.
                WriteAppendix(wDoc);

                #region document general format change

                // This runs after all content exists, so the table-of-contents update sees every
                // heading written above. The page-number fields are added last, in the footer.
                PostDocumentFormatAdjust(wDoc);

                #endregion

                // Same concatenation rule as the Excel file: ReportPath must end with a separator.
                // Filename and missing are object variables because this SaveAs overload takes
                // every argument by reference.
                object filename = reportPath + reportName + NameDefinition.ExtensionDOCX;
                //https://stackoverflow.com/questions/11145665/cannot-modify-an-ole-option-argument-by-reference
                object missing = Type.Missing;
                wDoc.SaveAs(ref filename, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing, ref missing);
                // Close receives Missing for all of its arguments. Quit is told not to save, since
                // the document was saved explicitly just above.
                wDoc.Close(ref missing, ref missing, ref missing);
                wApp.Quit(false, ref missing, ref missing);
            }
            catch (Exception ex)
            {
                // Callers receive a plain Exception holding the message of whatever failed inside
                // the Word session, whether it came from COM, data lookups or file access.
                throw new Exception(ex.Message);
            }
            finally
            {
                // Releasing the application object drops this runtime's COM reference to Word. On
                // success, Quit above has already asked Word to exit; on failure, the process
                // comparison below ends Word instead.
                if (wApp != null)
                {
                    Marshal.ReleaseComObject(wApp);
                    wApp = null;
                }

                // A second snapshot is taken after the run. Any Excel or Word id present now but
                // absent earlier belongs to a process started in between, including one started
                // outside this program in that window, and it is killed.
                var postExcelProcessIds = GetProcessId(NameDefinition.ProcessExcel);
                var postWordProcessIds = GetProcessId(NameDefinition.ProcessWord);

                KillProcess(_preExcelProcessIds, postExcelProcessIds);
                KillProcess(_preWordProcessIds, postWordProcessIds);
            }
        }

        /// <summary>
        /// Kills each process whose id appears in the current list but not in the earlier snapshot;
        /// ids present in both are left alone. Process.GetProcessById throws ArgumentException if
        /// that process has already exited between the snapshot and this call.
        /// </summary>
        private void KillProcess(List<int> preProcessIds, List<int> curProcessIds)
        {
            foreach (var id in curProcessIds)
            {
                if (!preProcessIds.Contains(id))
                {
                    var p = Process.GetProcessById(id);
                    p.Kill();
                }
            }
        }

        private System.Drawing.Image ByteArrayToImage(byte[] byteArray)
        {
            using (var memStream = new MemoryStream(byteArray))
            {
                return System.Drawing.Image.FromStream(memStream);
            }
        }

        /// <summary>
        /// Encodes the image as PNG, whatever its original format, and returns the bytes of the
        /// memory stream. The stream is disposed once the bytes have been copied out with ToArray.
        /// </summary>
        private byte[] ImageToByteArray(System.Drawing.Image imageIn)
        {
            byte[] byteArray = null;
            using (var ms = new MemoryStream())
            {
                imageIn.Save(ms, System.Drawing.Imaging.ImageFormat.Png);
                byteArray = ms.ToArray();
            }

            return byteArray;
        }

        /// <summary>
        /// Runs after a table's cells have been filled. AdjustStringValue swapped line breaks and
        /// tabs for marker strings and recorded their zero-based cell positions; this method puts
        /// the real characters back cell by cell. It then turns every non-empty body cell of the
        /// configured link column into a hyperlink whose target is built from the cell text.
        /// </summary>
        private void UpdateTableValues(Word.Table table, HashSet<Tuple<int, int>> newLineHashSet, HashSet<Tuple<int, int>> tabHashSet, TableConfiguration tableConfiguration)
        {
            foreach (var newLineInfo in newLineHashSet)
            {
                // Recorded positions are zero-based data coordinates, while Word table cells are
                // one-based, so position (0, 2) becomes Cell(1, 3).
                int tableRow = newLineInfo.Item1 + 1;
                int tableColumn = newLineInfo.Item2 + 1;
                Word.Range cellRange = table.Cell(tableRow, tableColumn).Range;

                // Markers are restored in the same order AdjustStringValue inserted them: the
                // two-character line break first, then the single one. Replacing them in this
                // order keeps the text in each cell the same as before it was substituted.
                cellRange.Text = cellRange.Text.Replace(NameDefinition.ReplaceStringNewline2, "\r\n");
                cellRange.Text = cellRange.Text.Replace(NameDefinition.ReplaceStringNewline, "\n");
            }

            foreach (var tabInfo in tabHashSet)
            {
                int tableRow = tabInfo.Item1 + 1;
                int tableColumn = tabInfo.Item2 + 1;
                Word.Range cellRange = table.Cell(tableRow, tableColumn).Range;

                cellRange.Text = cellRange.Text.Replace(NameDefinition.ReplaceStringTab, "\t");
            }

            // A value of -1, which is also what DataColumnCollection.IndexOf returns when a column
            // is absent, turns linking off. An index larger than the table's column count is
            // ignored as well, so no out-of-range cell is read.
            if (tableConfiguration.ColumnIndexForBookmarkLink != -1 && tableConfiguration.ColumnIndexForBookmarkLink <= table.Columns.Count)
            {
                for (int row = 1; row <= table.Rows.Count; row++)
                {
                    //do NOT make heading row to a hyperlink
                    if (row != 1)
                    {
                        Word.Range cellRange = table.Cell(row, tableConfiguration.ColumnIndexForBookmarkLink).Range;
                        // Word cell text ends with the end-of-cell marker, so the marker is
                        // stripped before the emptiness test. Without this, every cell would look
                        // non-empty.
                        if (GetStripCellText(cellRange.Text) != string.Empty)
                        {
                            // Example: a cell showing 1.2 gives the link prefix followed by 1_2.
                            // The end-of-cell marker is stripped and every dot becomes an
                            // underscore before the name is used as the link target.
                            var bookmarkName = GetValidBookmarkName(GetStripCellText(NameDefinition.LinkPrefix + cellRange.Text));
                            cellRange.Hyperlinks.Add(cellRange, bookmarkName);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Applies each FormatAndStyle setting only when it differs from Missing.Value, so a
        /// configuration leaves Word's defaults in place for anything it does not set. The test
        /// compares object references against the single Missing.Value instance. Paragraph
        /// alignment has no such test and is always applied. Cells listed in the image dictionary
        /// get a white background. A null table or style returns at once.
        /// </summary>
        private void SetTableFormatAndStyle(Word.Table table, FormatAndStyle formatAndStyle, Dictionary<Tuple<int, int>, System.Drawing.Image> coordinatesToImageDict = null)
        {
            if (table == null || formatAndStyle == null)
            {
                return;
            }

            var missVal = System.Reflection.Missing.Value;

            if (formatAndStyle.StyleName != missVal)
            {
                table.Style = formatAndStyle.StyleName;
            }
            // The heading row setting is applied only when the table has at least one row, because
            // Rows is indexed by NameDefinition.TableHeadingRowValue and that index must exist.
            if (formatAndStyle.HeadingFormat != missVal && table.Rows.Count > 0)
            {
                table.Rows[NameDefinition.TableHeadingRowValue].HeadingFormat = (int)formatAndStyle.HeadingFormat;
            }
            if (formatAndStyle.ApplyStyleHeadingRows != missVal)
            {
                table.ApplyStyleHeadingRows = (bool)formatAndStyle.ApplyStyleHeadingRows;
            }

            if (formatAndStyle.ApplyStyleLastRow != missVal)
            {
                table.ApplyStyleLastRow = (bool)formatAndStyle.ApplyStyleLastRow;
            }
            if (formatAndStyle.ApplyStyleFirstColumn != missVal)
            {
                table.ApplyStyleFirstColumn = (bool)formatAndStyle.ApplyStyleFirstColumn;
            }
            if (formatAndStyle.ApplyStyleLastColumn != missVal)
            {
                table.ApplyStyleLastColumn = (bool)formatAndStyle.ApplyStyleLastColumn;
            }
            if (formatAndStyle.ApplyStyleRowBands != missVal)
            {
                table.ApplyStyleRowBands = (bool)formatAndStyle.ApplyStyleRowBands;
            }

            if (formatAndStyle.ApplyStyleColumnBands != missVal)
            {
                table.ApplyStyleColumnBands = (bool)formatAndStyle.ApplyStyleColumnBands;
            }
            if (formatAndStyle.AllowAutoFit != missVal)
            {
                table.AllowAutoFit = (bool)formatAndStyle.AllowAutoFit;
            }
            if (formatAndStyle.AllowPageBreaks != missVal)
            {
                table.AllowPageBreaks = (bool)formatAndStyle.AllowPageBreaks;
            }
            // Alignment is written for the whole table range every time. SetTableAlignmentFormat
            // can then right-align individual numeric cells on top of it.
            table.Range.ParagraphFormat.Alignment = formatAndStyle.ParagraphAlignment;

            // AutoFitColumns is both checked against Missing.Value and unboxed, so a value that is
            // set but false leaves the column widths unchanged.
            if (formatAndStyle.AutoFitColumns != missVal && (bool)formatAndStyle.AutoFitColumns)
            {
                table.Columns.AutoFit();
            }

            // Image cells use the same zero-based to one-based shift as UpdateTableValues. Each is
            // given a white background, so the table style's shading does not show behind the
            // picture in that cell.
            if (coordinatesToImageDict != null)
            {
                foreach (var coordinateToImage in coordinatesToImageDict)
                {
                    int tableRow = coordinateToImage.Key.Item1 + 1;
                    int tableColumn = coordinateToImage.Key.Item2 + 1;
                    var cell = table.Cell(tableRow, tableColumn);
                    cell.Range.Shading.BackgroundPatternColor = Word.WdColor.wdColorWhite;
                }
            }
        }

        /// <summary>
        /// Right-aligns each cell whose zero-based position is in the set, adding one to both the
        /// row and the column for Word. A null set returns without changes.
        /// </summary>
        private void SetTableAlignmentFormat(Word.Table table, HashSet<Tuple<int, int>> doubleValueHashSet)
        {
            if (doubleValueHashSet == null)
            {
                return;
            }
            foreach (var pos in doubleValueHashSet)
            {
                int tableRow = pos.Item1 + 1;
                int tableColumn = pos.Item2 + 1;
                var cell = table.Cell(tableRow, tableColumn);
                cell.Range.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphRight;
            }
        }

        #region writeout content to the word

        /// <summary>
        /// Gets the mapping summary table from DataEngine and appends a total row labelled in the
        /// mapping item name column, or in the cost object name column when there is no mapping.
        /// The table is written under the heading matching that mode, with default table settings.
        /// </summary>
        private void WriteMappingSummary(Word.Document document)
        {
            var mappingSummaryContentTable = DataEngine.GetMappingReportTable(true, _reportDataSource, _reportConfiguration);

            if (_reportConfiguration.UserConfiguration.HasMapping())
            {
                CommonUtilities.AddBottomTotalRow(mappingSummaryContentTable, NameDefinition.MappingItemName);
                InsertLine(document, NameDefinition.SummaryofMapping, Global.Heading1Style);
            }
            else
            {
                CommonUtilities.AddBottomTotalRow(mappingSummaryContentTable, NameDefinition.CostObjectName);
                InsertLine(document, NameDefinition.SummaryofPBS, Global.Heading1Style);
            }
            TableConfiguration tableConfiguration = new TableConfiguration();

            WriteTable(document, mappingSummaryContentTable, tableConfiguration);
        }

        /// <summary>
        /// Maps activity source column names to report headers. The ID column is left out when
        /// grouping by name, because the grouped rows built in GetActReportDataTupleForThisItem set
        /// no ID. With a mapping, the keys are ActivityName, Labor and Cost; without one, they are
        /// Activity, the configured hours column and TotalCost. Headers carry units: labor in
        /// hours, cost with the currency symbol.
        /// </summary>
        public Dictionary<string, string> GetItemActColumnDict()
        {
            Dictionary<string, string> columnMap = new Dictionary<string, string>();

            if (!_reportConfiguration.GroupByName)
            {
                columnMap.Add(NameDefinition.ActivityID, NameDefinition.ActivityID);
            }

            if (_reportConfiguration.UserConfiguration.HasMapping())
            {
                columnMap.Add(NameDefinition.ActivityName, NameDefinition.ActivityName);
                columnMap.Add(NameDefinition.Labor, NameDefinition.GetItemWithUnit(NameDefinition.Labor, NameDefinition.Hours));
                columnMap.Add(NameDefinition.Cost, NameDefinition.GetItemWithUnit(NameDefinition.Cost, _reportConfiguration.CurrencySymbol));
            }
            else
            {
                columnMap.Add(NameDefinition.Activity, NameDefinition.ActivityName);
                columnMap.Add(_reportConfiguration.GetHoursColumnName(), NameDefinition.GetItemWithUnit(NameDefinition.Labor, NameDefinition.Hours));
                columnMap.Add(NameDefinition.TotalCost, NameDefinition.GetItemWithUnit(NameDefinition.Cost, _reportConfiguration.CurrencySymbol));
            }

            return columnMap;
        }

        /// <summary>
        /// Follows the same scheme as GetItemActColumnDict for the resource summary. ResourceID is
        /// included only without name grouping, and the name, labor and cost keys are chosen by
        /// whether a mapping exists.
        /// </summary>
        public Dictionary<string, string> GetItemResColumnDict()
        {
            Dictionary<string, string> columnMap = new Dictionary<string, string>();

            if (!_reportConfiguration.GroupByName)
            {
                columnMap.Add(NameDefinition.ResourceID, NameDefinition.ResourceID);
            }

            if (_reportConfiguration.UserConfiguration.HasMapping())
            {
                columnMap.Add(NameDefinition.ResourceName, NameDefinition.ResourceName);
                columnMap.Add(NameDefinition.Labor, NameDefinition.GetItemWithUnit(NameDefinition.Labor, NameDefinition.Hours));
                columnMap.Add(NameDefinition.Cost, NameDefinition.GetItemWithUnit(NameDefinition.Cost, _reportConfiguration.CurrencySymbol));
            }
            else
            {
                columnMap.Add(NameDefinition.Resource, NameDefinition.ResourceName);
                columnMap.Add(_reportConfiguration.GetHoursColumnName(), NameDefinition.GetItemWithUnit(NameDefinition.Labor, NameDefinition.Hours));
                columnMap.Add(NameDefinition.TotalCost, NameDefinition.GetItemWithUnit(NameDefinition.Cost, _reportConfiguration.CurrencySymbol));
            }

            return columnMap;
        }

        /// <summary>
        /// Writes one section per distinct item under the given first-level id, or one per item
        /// overall when the id is empty. An item is skipped when it has no resource row with a
        /// nonzero cost. Its activity data is built after its resource data, because under
        /// WBSActRes the activity rows are rebuilt from the resource rows. The per-activity PBS
        /// detail follows both summaries.
        /// </summary>
        private void WriteItems(Word.Document document, string firstLevelItemId, Dictionary<string, string> itemActColumnDict, Dictionary<string, string> itemResColumnDict)
        {
            var distinctItemIds = GetDistinctItemIds(firstLevelItemId);
            // A null table means the first-level id matched no rows, so nothing is written for it.
            // An empty id always yields a table, which may still have no rows.
            if (distinctItemIds == null)
            {
                return;
            }

            var itemIdAndItemNameTuple = GetItemIdandNameTuple(firstLevelItemId);

            foreach (DataRow itemRow in distinctItemIds.Rows)
            {
                var mappingItemId = itemRow[itemIdAndItemNameTuple.Item1].ToString();
                var mappingItemName = itemRow[itemIdAndItemNameTuple.Item2].ToString();

                // isFirstLevelItem is false here, so items match by exact id. The exception is
                // WBSActRes without first-level mode, where the id is used as a prefix and rows of
                // nested items are included.
                var resReportDataTupleForThisItem = GetResReportDataTupleForThisItem(mappingItemId, false);

                if (resReportDataTupleForThisItem == null)
                {
                    continue;
                }

                var actReportDataTupleForThisItem = GetActReportDataTupleForThisItem(mappingItemId, resReportDataTupleForThisItem.Item6, false);

                if (actReportDataTupleForThisItem == null)
                {
                    continue;
                }

                InsertPageBreak(document);
                // In first-level mode, item headings sit one level below the rolled-up section
                // written by WriteFirstLevelItem at Heading 1. Otherwise each item gets a
                // top-level heading of its own.
                if (_reportConfiguration.UserConfiguration.Options.FirstLevel)
                {
                    InsertLine(document, NameDefinition.BOEReport + ": " + mappingItemId + " " + mappingItemName, Global.Heading2Style);
                }
                else
                {
                    InsertLine(document, NameDefinition.BOEReport + ": " + mappingItemId + " " + mappingItemName, Global.Heading1Style);
                }

                InsertLine(document, "\n", Global.NormalStyle);
                WriteActivitySummary(document, actReportDataTupleForThisItem, itemActColumnDict);
                InsertLine(document, "\n", Global.NormalStyle);
                WriteResourceSummary(document, resReportDataTupleForThisItem, itemResColumnDict);

                if (resReportDataTupleForThisItem.Item6 != null)
                {
                    // The PBS detail receives the filtered activity and resource tables, which are
                    // the sixth items of the two tuples. It also receives the first-level id,
                    // which WriteActivity adds as a column.
                    WritePBSData(document, actReportDataTupleForThisItem.Item6, resReportDataTupleForThisItem.Item6, firstLevelItemId);
                }
            }
        }

        /// <summary>
        /// Chooses the key, name, labor and cost column names and the source table by mode, then
        /// filters rows for the item. In all three branches, rows whose cost is null or zero are
        /// dropped. It returns the four column names, the source table and the filtered rows as one
        /// tuple, or null when no row remains. Without first-level mode, mapping data comes from
        /// ResourceMappingReportData and data without a mapping from MainDataTable.
        /// </summary>
        private Tuple<string, string, string, string, DataTable, DataTable> GetResReportDataTupleForThisItem(string itemId, bool isFirstLevelItem)
        {
            string itemColName = string.Empty;
            string resColName = string.Empty;
            string laborColName = string.Empty;
            string costColName = string.Empty;
            DataTable sourceTable = null;

            EnumerableRowCollection<DataRow> targetRowCollections = null;
            if (!_reportConfiguration.UserConfiguration.Options.FirstLevel)
            {
                if (_reportConfiguration.UserConfiguration.HasMapping())
                {
                    itemColName = NameDefinition.MappingItemID;
                    resColName = NameDefinition.ResourceName;
                    laborColName = NameDefinition.Labor;
                    costColName = NameDefinition.Cost;
                    sourceTable = _reportDataSource.ResourceMappingReportData;
                }
                else
                {
                    itemColName = NameDefinition.CostObjectID;
                    resColName = NameDefinition.Resource;
                    laborColName = _reportConfiguration.GetHoursColumnName();
                    costColName = NameDefinition.TotalCost;
                    sourceTable = _reportDataSource.MainDataTable;
                }

                // WBSActRes matches by the id prefix from CommonUtilities.GetStartWithString, so
                // rows of every item beneath this id are included. Otherwise the id must match
                // exactly.
                if (_reportConfiguration.UserConfiguration.Options.WBSActRes)
                {
                    targetRowCollections = sourceTable.AsEnumerable().Where(r =>
                        r.Field<string>(itemColName).StartsWith(CommonUtilities.GetStartWithString(itemId)) &&
                        r.Field<double?>(costColName) != null && r.Field<double?>(costColName) != 0);
                }
                else
                {
                    targetRowCollections = sourceTable.AsEnumerable().Where(r =>
                        r.Field<string>(itemColName) == itemId && r.Field<double?>(costColName) != null && r.Field<double?>(costColName) != 0);
                }
            }
            else if (_reportConfiguration.UserConfiguration.IsGroupByWBS())
            {
                itemColName = NameDefinition.MappingItemID;
                resColName = NameDefinition.ResourceName;
                laborColName = NameDefinition.Labor;
                costColName = NameDefinition.Cost;
                sourceTable = _reportDataSource.ResourceMappingReportData;

                // Rolled-up WBS totals take every row whose mapping item id starts with the
                // first-level prefix, so the section adds up all items beneath it.
                if (isFirstLevelItem)
                {
                    string firstLevelItemIdPrefix = CommonUtilities.GetStartWithString(itemId);

                    targetRowCollections = sourceTable.AsEnumerable().Where(r =>
                        r.Field<string>(itemColName).StartsWith(firstLevelItemIdPrefix) && r.Field<double?>(costColName) != null && r.Field<double?>(costColName) != 0);
                }
                else
                {
                    targetRowCollections = sourceTable.AsEnumerable().Where(r =>
                        r.Field<string>(itemColName) == itemId && r.Field<double?>(costColName) != null && r.Field<double?>(costColName) != 0);
                }
            }
            else if (_reportConfiguration.UserConfiguration.IsGroupByPBS())
            {
                itemColName = NameDefinition.CostObjectID;
                resColName = NameDefinition.Resource;
                laborColName = _reportConfiguration.GetHoursColumnName();
                costColName = NameDefinition.TotalCost;
                sourceTable = _reportDataSource.MainDataTable;

                // Rolled-up PBS totals map each row's cost object id to its first-level id through
                // CoIdToFirstLevelCoIdDict. The indexer throws KeyNotFoundException for an absent
                // key, so every cost object id in the main table must be a key of that dictionary.
                if (isFirstLevelItem)
                {
                    targetRowCollections = sourceTable.AsEnumerable().Where(r =>
                        _reportDataSource.CoIdToFirstLevelCoIdDict[r.Field<string>(itemColName)] == itemId && r.Field<double?>(costColName) != null && r.Field<double?>(costColName) != 0);
                }
                else
                {
                    targetRowCollections = sourceTable.AsEnumerable().Where(r =>
                        r.Field<string>(itemColName) == itemId && r.Field<double?>(costColName) != null && r.Field<double?>(costColName) != 0);
                }
            }

            // CopyToDataTable throws InvalidOperationException on an empty sequence, so Any is
            // checked first and null is returned instead of an empty table.
            if (targetRowCollections.Any())
            {
                var resReportDataTableForThisItem = targetRowCollections.CopyToDataTable();
                return new Tuple<string, string, string, string, DataTable, DataTable>(itemColName, resColName, laborColName, costColName, sourceTable, resReportDataTableForThisItem);
            }

            return null;
        }

        /// <summary>
        /// Get activity report data table for one mapping Item
        /// </summary>
        private Tuple<string, string, string, string, DataTable, DataTable, DataTable> GetActReportDataTupleForThisItem(string itemId, DataTable resReportDataForThisItem, bool isFirstLevelItem)
        {
            // Column and table choice mirrors GetResReportDataTupleForThisItem, but activity rows
            // are not filtered on cost, and in first-level PBS mode the same
            // CoIdToFirstLevelCoIdDict lookup applies. The tuple adds a seventh item: a table
            // grouped by activity name when GroupByName is set, and otherwise an empty table with
            // no columns. Each branch's CopyToDataTable throws if the item has no activity row in
            // the chosen source table.
            string itemColName = string.Empty;
            string actColName = string.Empty;
            string laborColName = string.Empty;
            string costColName = string.Empty;
            DataTable sourceTable = null;
            DataTable actReportDataTableForThisItem = null;
            if (!_reportConfiguration.UserConfiguration.Options.FirstLevel)
            {
                if (_reportConfiguration.UserConfiguration.HasMapping())
                {
                    itemColName = NameDefinition.MappingItemID;
                    actColName = NameDefinition.ActivityName;
                    laborColName = NameDefinition.Labor;
                    costColName = NameDefinition.Cost;
                    sourceTable = _reportDataSource.ActivityMappingReportData;
                }
                else
                {
                    itemColName = NameDefinition.CostObjectID;
                    actColName = NameDefinition.Activity;
                    laborColName = _reportConfiguration.GetHoursColumnName();
                    costColName = NameDefinition.TotalCost;
                    sourceTable = _reportDataSource.MainDataTable;
                }

                actReportDataTableForThisItem = sourceTable.AsEnumerable().Where(r =>
                    r.Field<string>(itemColName) == itemId).CopyToDataTable();
            }
            else if (_reportConfiguration.UserConfiguration.IsGroupByWBS())
            {
                itemColName = NameDefinition.MappingItemID;
                actColName = NameDefinition.ActivityName;
                laborColName = NameDefinition.Labor;
                costColName = NameDefinition.Cost;
                sourceTable = _reportDataSource.ActivityMappingReportData;

                if (isFirstLevelItem)
                {
                    string firstLevelItemIDPrefix = CommonUtilities.GetStartWithString(itemId);
                    actReportDataTableForThisItem = sourceTable.AsEnumerable().Where(r => r.Field<string>(itemColName).StartsWith(firstLevelItemIDPrefix)).CopyToDataTable();
                }
                else
                {
                    actReportDataTableForThisItem = sourceTable.AsEnumerable().Where(r => r.Field<string>(itemColName) == itemId).CopyToDataTable();
                }
            }
            else if (_reportConfiguration.UserConfiguration.IsGroupByPBS())
            {
                itemColName = NameDefinition.CostObjectID;
                actColName = NameDefinition.Activity;
                laborColName = _reportConfiguration.GetHoursColumnName();
                costColName = NameDefinition.TotalCost;
                sourceTable = _reportDataSource.MainDataTable;

                if (isFirstLevelItem)
                {
                    actReportDataTableForThisItem = sourceTable.AsEnumerable().Where(r => _reportDataSource.CoIdToFirstLevelCoIdDict[r.Field<string>(itemColName)] == itemId).CopyToDataTable();
                }
                else
                {
                    actReportDataTableForThisItem = sourceTable.AsEnumerable().Where(r => r.Field<string>(itemColName) == itemId).CopyToDataTable();
                }
            }

            // Main-table data gets a new PercentageOfTotal column here. Mapping data is also
            // written to that column below, so for it the column has to exist in
            // ActivityMappingReportData already.
            if (!_reportConfiguration.UserConfiguration.HasMapping())
            {
                actReportDataTableForThisItem.Columns.Add(NameDefinition.PercentageOfTotal, typeof(double));
            }

            // Under WBSActRes, this replaces the activity rows with rows rebuilt from the item's
            // resource rows before percentages and grouping are computed. In the other modes it
            // leaves the table unchanged.
            AdjustActReportDataForThisItemTable(itemId, actReportDataTableForThisItem, resReportDataForThisItem);

            DataTable groupByNameDataTable = new DataTable();

            // Grouped rows are created from sourceTable's schema, and only the name, labor and
            // cost columns are set. Labor and cost are sums over all rows sharing the activity
            // name; Sum over nullable values skips nulls, so an all-null group gives 0.
            if (_reportConfiguration.GroupByName)
            {
                groupByNameDataTable = actReportDataTableForThisItem.AsEnumerable()
                .GroupBy(r => r.Field<string>(actColName)).Select(g =>
                {
                    var row = sourceTable.NewRow();
                    row[actColName] = g.Select(r => r.Field<string>(actColName)).First();
                    row[laborColName] = g.Sum(r => r.Field<double?>(laborColName));
                    row[costColName] = g.Sum(r => r.Field<double?>(costColName));
                    return row;
                }).CopyToDataTable();
            }

            // Computes each row's share of the total cost for its activity name. With GroupByName
            // the total comes from the grouped table; otherwise that table is empty and the same
            // sum is taken directly. Example: two rows named Design with costs 30 and 70 get 0.3
            // and 0.7. A zero total gives NaN or infinity, because this is plain double division.
            foreach (DataRow r in actReportDataTableForThisItem.Rows)
            {
                string activityName = r[actColName].ToString();
                double cost = Convert.ToDouble(r[costColName]);

                var summaryList = groupByNameDataTable.AsEnumerable()
                    .Where(row => row.Field<string>(actColName) == activityName);

                var summaryRow = summaryList.FirstOrDefault();
                double totalCostValue = summaryRow != null
                    ? Convert.ToDouble(summaryRow[costColName])
                    : actReportDataTableForThisItem.AsEnumerable().Where(row => row.Field<string>(actColName) == activityName).Sum(row => row.Field<double?>(costColName) ?? 0);
                r[NameDefinition.PercentageOfTotal] = cost / totalCostValue;
            }

            return new Tuple<string, string, string, string, DataTable, DataTable, DataTable>(itemColName, actColName, laborColName, costColName, sourceTable, actReportDataTableForThisItem, groupByNameDataTable);
        }

        /// <summary>
        /// Builds the resource summary for one item. Rows are grouped by name when GroupByName is
        /// set, and otherwise the filtered rows are copied as they are. Columns are then reduced
        /// and renamed through the column map, and a total row labelled in the resource column is
        /// added. The table is written under a paragraph header. Without name grouping, the
        /// ResourceID column becomes the bookmark link column.
        /// </summary>
        private void WriteResourceSummary(Word.Document document, Tuple<string, string, string, string, DataTable, DataTable> resReportDataTupleForThisItem, Dictionary<string, string> columnMap)
        {
            var resColName = resReportDataTupleForThisItem.Item2;
            var laborColName = resReportDataTupleForThisItem.Item3;
            var costColName = resReportDataTupleForThisItem.Item4;
            var sourceTable = resReportDataTupleForThisItem.Item5;
            var resReportDataForThisItem = resReportDataTupleForThisItem.Item6;

            DataTable resourceSummaryDataTable = new DataTable();

            // Under WBSActRes, rows are grouped by the mapping item name, and that name is stored
            // in the resource column of each grouped row.
            var groupByName = resColName;
            if (_reportConfiguration.UserConfiguration.Options.WBSActRes)
            {
                groupByName = NameDefinition.MappingItemName;
            }

            if (_reportConfiguration.GroupByName)
            {
                resourceSummaryDataTable = resReportDataForThisItem.AsEnumerable()
                    .GroupBy(r => r.Field<string>(groupByName)).Select(g =>
                    {
                        var row = sourceTable.NewRow();
                        row[resColName] = g.Select(r => r.Field<string>(groupByName)).First();
                        row[laborColName] = g.Sum(r => r.Field<double?>(laborColName));
                        row[costColName] = g.Sum(r => r.Field<double?>(costColName));
                        return row;
                    }).CopyToDataTable();
            }
            else
            {
                // Copying keeps the adjustments below away from the tuple's table, which
                // WritePBSData reads again after this summary is written.
                resourceSummaryDataTable = resReportDataForThisItem.Copy();
            }

            CommonUtilities.AdjustColumns(resourceSummaryDataTable, columnMap);

            CommonUtilities.AddBottomTotalRow(resourceSummaryDataTable, resColName);

            TableConfiguration tableConfiguration = new TableConfiguration();
            if (!_reportConfiguration.GroupByName)
            {
                // The index is looked up by the header mapped to ResourceID, after AdjustColumns
                // has run. A result of -1 means that column is absent, and UpdateTableValues then
                // makes no links.
                tableConfiguration.ColumnIndexForBookmarkLink = resourceSummaryDataTable.Columns.IndexOf(columnMap[NameDefinition.ResourceID]);
            }

            //write resource summary
            //insert the resource table
            InsertLine(document, NameDefinition.ResourceSummary + "\n", Global.ParagraphHeaderStyle);
            WriteTable(document, resourceSummaryDataTable, tableConfiguration);

        }

        /// <summary>
        /// Runs only under WBSActRes. It clears the activity rows, keeping the columns, and refills
        /// the table with one row per resource row, taken in the order of the distinct activity
        /// ids. Each new row is stamped with the item id and with the name from the first activity
        /// row carrying that id. If no activity row carries the item id, the table is left
        /// unchanged.
        /// </summary>
        private void AdjustActReportDataForThisItemTable(string mappingItemId, DataTable actReportDataForThisItem, DataTable resReportDataForThisItem)
        {
            if (_reportConfiguration.UserConfiguration.Options.WBSActRes)
            {
                var mapRow = actReportDataForThisItem.AsEnumerable().FirstOrDefault(r => r.Field<string>(NameDefinition.MappingItemID).ToString() == mappingItemId);
                if (mapRow == null)
                {
                    return;
                }
                string mappingItemName = mapRow[NameDefinition.MappingItemName].ToString();

                // The name is read from mapRow before Clear, because Clear removes every row,
                // mapRow included.
                actReportDataForThisItem.Clear();

                DataTable distinctResourceActivityIDTable = resReportDataForThisItem.DefaultView.ToTable(true, new[] { NameDefinition.ActivityID });
                foreach (DataRow dRow in distinctResourceActivityIDTable.Rows)
                {
                    string actId = dRow[NameDefinition.ActivityID].ToString();

                    var targetRows = resReportDataForThisItem.AsEnumerable().Where(r => r.Field<string>(NameDefinition.ActivityID).ToString() == actId);
                    if (targetRows.Any())
                    {
                        foreach (var r in targetRows)
                        {
                            var newRow = actReportDataForThisItem.NewRow();
                            newRow[NameDefinition.MappingItemID] = mappingItemId;
                            newRow[NameDefinition.MappingItemName] = mappingItemName;

                            newRow[NameDefinition.ActivityID] = actId;
                            newRow[NameDefinition.ActivityName] = r[NameDefinition.ActivityName].ToString();

                            newRow[NameDefinition.FirstLevelCostObjectID] = r[NameDefinition.FirstLevelCostObjectID].ToString();
                            newRow[NameDefinition.FirstLevelCostObjectName] = r[NameDefinition.FirstLevelCostObjectName].ToString();

                            if (r[NameDefinition.PercentageAssigned] != null && r[NameDefinition.PercentageAssigned] != DBNull.Value)
                            {
                                newRow[NameDefinition.PercentageAssigned] = Convert.ToDouble(r[NameDefinition.PercentageAssigned]);
                            }

                            if (r[NameDefinition.Labor] != null && r[NameDefinition.Labor] != DBNull.Value)
                            {
                                newRow[NameDefinition.Labor] = Convert.ToDouble(r[NameDefinition.Labor]);
                            }

                            if (r[NameDefinition.Cost] != null && r[NameDefinition.Cost] != DBNull.Value)
                            {
                                newRow[NameDefinition.Cost] = Convert.ToDouble(r[NameDefinition.Cost]);
                            }

                            actReportDataForThisItem.Rows.Add(newRow);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns true when first-level mode is off, or when the id is empty. A non-empty id in
        /// first-level mode gives false.
        /// </summary>
        private bool ShouldWriteSummary(string firstLevelItemId)
        {
            if (!_reportConfiguration.UserConfiguration.Options.FirstLevel)
            {
                return true;
            }

            if (firstLevelItemId == string.Empty)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Picks the id and name columns that GetDistinctItemIds puts in its table for the same
        /// argument, so the two methods must stay in step. An empty id selects mapping or cost
        /// object columns by HasMapping; a first-level id selects by PBS or WBS grouping. If
        /// neither grouping applies, both names stay empty.
        /// </summary>
        private Tuple<string, string> GetItemIdandNameTuple(string firstLevelItemId)
        {
            string mappingItemIdClumnName = string.Empty;
            string mappingItemNameClumnName = string.Empty;

            if (firstLevelItemId == string.Empty)
            {
                if (_reportConfiguration.UserConfiguration.HasMapping())
                {
                    mappingItemIdClumnName = NameDefinition.MappingItemID;
                    mappingItemNameClumnName = NameDefinition.MappingItemName;
                }
                else
                {
                    mappingItemIdClumnName = NameDefinition.CostObjectID;
                    mappingItemNameClumnName = NameDefinition.CostObject;
                }
            }
            else if (_reportConfiguration.UserConfiguration.IsGroupByPBS())
            {
                mappingItemIdClumnName = NameDefinition.CostObjectID;
                mappingItemNameClumnName = NameDefinition.CostObject;
            }
            else if (_reportConfiguration.UserConfiguration.IsGroupByWBS())
            {
                mappingItemIdClumnName = NameDefinition.MappingItemID;
                mappingItemNameClumnName = NameDefinition.MappingItemName;
            }

            return new Tuple<string, string>(mappingItemIdClumnName, mappingItemNameClumnName);
        }

        /// <summary>
        /// Returns the distinct items to write for a first-level id, or for all items when the id
        /// is empty. It returns null when a first-level id matches no row, or when the grouping is
        /// neither PBS nor WBS. The returned columns match the names given by
        /// GetItemIdandNameTuple.
        /// </summary>
        private DataTable GetDistinctItemIds(string firstLevelItemId)
        {
            DataTable distinctItemIds = null;

            if (firstLevelItemId == string.Empty)
            {
                if (_reportConfiguration.UserConfiguration.HasMapping())
                {
                    distinctItemIds = _reportDataSource.ActivityMappingReportData.DefaultView.ToTable(true, new[] { NameDefinition.MappingItemID, NameDefinition.MappingItemName });
                }
                else
                {
                    distinctItemIds = _reportDataSource.MainDataTable.DefaultView.ToTable(true, new[] { NameDefinition.CostObjectID, NameDefinition.CostObject });
                }
            }
            else if (_reportConfiguration.UserConfiguration.IsGroupByPBS())
            {
                // Under PBS grouping, rows are chosen by their first-level cost object id, and
                // each activity id is then turned into its cost object through
                // ActIdToCoIdNameDict. The indexer throws KeyNotFoundException if an activity is
                // not a key.
                var targetRow = _reportDataSource.ActivityMappingReportData.AsEnumerable().Where(r => r[NameDefinition.FirstLevelCostObjectID].ToString() == firstLevelItemId);

                if (targetRow.Count() > 0)
                {
                    DataTable filteredTable = targetRow.CopyToDataTable();
                    distinctItemIds = new DataTable();
                    distinctItemIds.Columns.Add(NameDefinition.CostObjectID, typeof(string));
                    distinctItemIds.Columns.Add(NameDefinition.CostObject, typeof(string));

                    // The set keeps one row per cost object, and its name comes from the first
                    // activity that led to it. Example: activities A1 and A2 both under cost
                    // object 7 produce a single row for 7.
                    HashSet<string> distinctCostObjectIdSet = new HashSet<string>();
                    foreach (DataRow preCORow in filteredTable.Rows)
                    {
                        string actId = preCORow[NameDefinition.ActivityID].ToString();
                        Tuple<string, string> coIdToNameTuple = _reportDataSource.ActIdToCoIdNameDict[actId];
                        string coId = coIdToNameTuple.Item1;
                        string coName = coIdToNameTuple.Item2;
                        if (!distinctCostObjectIdSet.Contains(coId))
                        {
                            distinctCostObjectIdSet.Add(coId);
                            var newRow = distinctItemIds.NewRow();
                            newRow[NameDefinition.CostObjectID] = coId;
                            newRow[NameDefinition.CostObject] = coName;
                            distinctItemIds.Rows.Add(newRow);
                        }
                    }
                }
            }
            else if (_reportConfiguration.UserConfiguration.IsGroupByWBS())
            {
                // Under WBS grouping, items belong to a first-level id when their mapping item id
                // starts with the prefix from CommonUtilities.GetStartWithString.
                string firstLevelItemIdPrefix = CommonUtilities.GetStartWithString(firstLevelItemId);

                var filteredRows = _reportDataSource.ActivityMappingReportData.AsEnumerable().Where(r => r[NameDefinition.MappingItemID].ToString().StartsWith(firstLevelItemIdPrefix));

                if (filteredRows.Count() > 0)
                {
                    // ToTable with distinct set to true keeps one row per id and name pair, so an
                    // id listed with two different names appears twice.
                    distinctItemIds = filteredRows.CopyToDataTable().DefaultView.ToTable(true, new[] { NameDefinition.MappingItemID, NameDefinition.MappingItemName });
                }
            }

            return distinctItemIds;
        }

        /// <summary>
        /// Returns the display name of a first-level id. It searches ResourceMappingReportData
        /// first and ResourceMappingDataTable second, reading WBS or PBS columns by grouping. A
        /// null or empty id gives an empty string. An id found in neither table throws, and so does
        /// a grouping that is neither WBS nor PBS.
        /// </summary>
        private string GetFirstLevelItemName(string firstLevelItemId)
        {
            if (string.IsNullOrEmpty(firstLevelItemId))
            {
                return string.Empty;
            }

            string firstLevelItemIdColName = string.Empty;
            string firstLevelItemNameColName = string.Empty;
            if (_reportConfiguration.UserConfiguration.IsGroupByWBS())
            {
                firstLevelItemIdColName = NameDefinition.MappingItemID;
                firstLevelItemNameColName = NameDefinition.MappingItemName;
            }
            else if (_reportConfiguration.UserConfiguration.IsGroupByPBS())
            {
                firstLevelItemIdColName = NameDefinition.FirstLevelCostObjectID;
                firstLevelItemNameColName = NameDefinition.FirstLevelCostObjectName;
            }
            else
            {
                throw new Exception(NameDefinition.ErrorInvalidFirstLevel);
            }

            //get FirstLevelItemName
            var targetRow = _reportDataSource.ResourceMappingReportData.AsEnumerable().FirstOrDefault(r => r.Field<string>(firstLevelItemIdColName).ToString() == firstLevelItemId);

            if (targetRow == null)
            {
                targetRow = _reportDataSource.ResourceMappingDataTable.AsEnumerable().FirstOrDefault(r => r.Field<string>(firstLevelItemIdColName).ToString() == firstLevelItemId);
            }

            if (targetRow == null)
            {
                throw new Exception(NameDefinition.ErrorCantFindMappingItem + ":" + firstLevelItemId);
            }

            return targetRow[firstLevelItemNameColName].ToString();
        }

        /// <summary>
        /// Writes the rolled-up section for one first-level id. Both tuples are built with
        /// isFirstLevelItem set to true, so they cover every item beneath the id, and the Heading 1
        /// title carries the rolled-up label. No per-activity detail is written here; WriteItems
        /// adds it for each item afterwards. The resource tuple is dereferenced directly, so the
        /// first-level id needs at least one row with nonzero cost.
        /// </summary>
        private void WriteFirstLevelItem(Word.Document document, string firstLevelItemId, Dictionary<string, string> itemActColumnDict, Dictionary<string, string> itemResColumnDict)
        {
            var firstLevelItemName = GetFirstLevelItemName(firstLevelItemId);
            var resReportDataTupleForThisItem = GetResReportDataTupleForThisItem(firstLevelItemId, true);
            var actReportDataTupleForThisItem = GetActReportDataTupleForThisItem(firstLevelItemId, resReportDataTupleForThisItem.Item6, true);

            InsertPageBreak(document);
            InsertLine(document, NameDefinition.BOEReport + ": " + firstLevelItemId + " " + firstLevelItemName + " (" + NameDefinition.RolledUp + ")", Global.Heading1Style);
            InsertLine(document, "\n", Global.NormalStyle);
            WriteActivitySummary(document, actReportDataTupleForThisItem, itemActColumnDict);
            InsertLine(document, "\n", Global.NormalStyle);
            WriteResourceSummary(document, resReportDataTupleForThisItem, itemResColumnDict);
        }

        /// <summary>
        /// Reads the seventh tuple item and keeps only rows where labor or cost is nonzero. Columns
        /// are reduced and renamed through the map, a total row labelled in the activity column is
        /// added, and the table is written. Field&lt;double&gt; throws on DBNull, so both columns
        /// must hold values in every row. Without name grouping, the ActivityID column becomes the
        /// bookmark link column.
        /// </summary>
        private void WriteActivitySummary(Word.Document document, Tuple<string, string, string, string, DataTable, DataTable, DataTable> actReportDataTupleForThisItem, Dictionary<string, string> columnMap)
        {
            var actColName = actReportDataTupleForThisItem.Item2;
            var laborColName = actReportDataTupleForThisItem.Item3;
            var costColName = actReportDataTupleForThisItem.Item4;
            var actReportDataForThisItem = actReportDataTupleForThisItem.Item7;

            var targetRows = actReportDataForThisItem.AsEnumerable().Where(r => r.Field<double>(laborColName) != 0 || r.Field<double>(costColName) != 0);

            if (targetRows.Any())
            {
                actReportDataForThisItem = targetRows.CopyToDataTable();

                CommonUtilities.AdjustColumns(actReportDataForThisItem, columnMap);

                CommonUtilities.AddBottomTotalRow(actReportDataForThisItem, actColName);

                TableConfiguration tableConfiguration = new TableConfiguration();
                if (!_reportConfiguration.GroupByName)
                {
                    tableConfiguration.ColumnIndexForBookmarkLink = actReportDataForThisItem.Columns.IndexOf(columnMap[NameDefinition.ActivityID]);
                }

                //write activity summary
                //insert the activities table
                InsertLine(document, NameDefinition.ActivitySummary + "\n", Global.ParagraphHeaderStyle);
                WriteTable(document, actReportDataForThisItem, tableConfiguration);
            }
        }

        /// <summary>
        /// Builds one row per distinct cost object in the main table: earliest start, latest end,
        /// labor hours and labor cost from Labor rows, material cost from Material rows, ODC from
        /// OtherCost rows, and total cost over all rows. A system cost object row with id 0 and
        /// zero amounts is placed first, and a total row last, before the table is written under
        /// the PBS heading.
        /// </summary>
        private void WritePBSSummary(Word.Document document)
        {
            var hoursColName = NameDefinition.GetItemWithUnit(NameDefinition.Labor, NameDefinition.Hours);
            var laborColName = NameDefinition.GetItemWithUnit(NameDefinition.Labor, _reportConfiguration.CurrencySymbol);
            var materialColName = NameDefinition.GetItemWithUnit(NameDefinition.Material, _reportConfiguration.CurrencySymbol);
            var odcColName = NameDefinition.GetItemWithUnit(NameDefinition.ODC, _reportConfiguration.CurrencySymbol);
            var totalColName = NameDefinition.GetItemWithUnit(NameDefinition.Total, _reportConfiguration.CurrencySymbol);

            DataTable pbsSummaryDataTable = new DataTable();
            pbsSummaryDataTable.Columns.Add(NameDefinition.CostObjectID, typeof(string));
            pbsSummaryDataTable.Columns.Add(NameDefinition.CostObjectName, typeof(string));
            pbsSummaryDataTable.Columns.Add(NameDefinition.StartDate, typeof(DateTime));
            pbsSummaryDataTable.Columns.Add(NameDefinition.EndDate, typeof(DateTime));
            pbsSummaryDataTable.Columns.Add(hoursColName, typeof(double));
            pbsSummaryDataTable.Columns.Add(laborColName, typeof(double));
            pbsSummaryDataTable.Columns.Add(materialColName, typeof(double));
            pbsSummaryDataTable.Columns.Add(odcColName, typeof(double));
            pbsSummaryDataTable.Columns.Add(totalColName, typeof(double));

            var distinctCO = _reportDataSource.MainDataTable.DefaultView.ToTable(true, new[] { NameDefinition.CostObjectID });
            var hoursColumnName = _reportConfiguration.GetHoursColumnName();
            foreach (object o in distinctCO.Rows)
            {
                var costOjbectId = ((DataRow)o)[NameDefinition.CostObjectID].ToString();

                var targetRows = _reportDataSource.MainDataTable.AsEnumerable().Where(r => r.Field<string>(NameDefinition.CostObjectID) == costOjbectId);

                var newRow = pbsSummaryDataTable.NewRow();

                var filteredTable = targetRows.CopyToDataTable();
                // The id and name come from the first matching row. There is always at least one
                // such row, because the id was taken from this same table.
                newRow[NameDefinition.CostObjectID] = filteredTable.Rows[0][NameDefinition.CostObjectID].ToString();
                newRow[NameDefinition.CostObjectName] = filteredTable.Rows[0][NameDefinition.CostObject].ToString();

                // DataTable.Compute evaluates the aggregate expression. The brackets let the
                // column name contain spaces or other special characters.
                newRow[NameDefinition.StartDate] = filteredTable.Compute("Min([" + NameDefinition.StartDate + "])", string.Empty);
                newRow[NameDefinition.EndDate] = filteredTable.Compute("Max([" + NameDefinition.EndDate + "])", string.Empty);

                var laborTargetRows = filteredTable.AsEnumerable().Where(r => r.Field<string>(NameDefinition.ResourceType) == NameDefinition.Labor);

                // A type column stays DBNull when a cost object has no rows of that type. Compute
                // runs only on a non-empty copy, because CopyToDataTable throws on an empty
                // sequence.
                if (laborTargetRows.Count() > 0)
                {
                    newRow[hoursColName] = laborTargetRows.CopyToDataTable().Compute("Sum([" + hoursColumnName + "])", string.Empty);
                    newRow[laborColName] = laborTargetRows.CopyToDataTable().Compute("Sum([" + NameDefinition.TotalCost + "])", string.Empty);
                }

                var materialTargetRows = filteredTable.AsEnumerable().Where(r => r.Field<string>(NameDefinition.ResourceType) == NameDefinition.Material);

                if (materialTargetRows.Count() > 0)
                {
                    newRow[materialColName] = materialTargetRows.CopyToDataTable().Compute("Sum([" + NameDefinition.TotalCost + "])", string.Empty);
                }

                var odcTargetRows = filteredTable.AsEnumerable().Where(r => r.Field<string>(NameDefinition.ResourceType) == NameDefinition.OtherCost);

                if (odcTargetRows.Count() > 0)
                {
                    newRow[odcColName] = odcTargetRows.CopyToDataTable().Compute("Sum([" + NameDefinition.TotalCost + "])", string.Empty);
                }

                newRow[totalColName] = filteredTable.Compute("Sum([" + NameDefinition.TotalCost + "])", string.Empty);
                pbsSummaryDataTable.Rows.Add(newRow);
            }

            // The total row is built before the system row is inserted at index 0, and then
            // appended, so the system row sits first and the total last. The system row's amounts
            // are 0, so it adds nothing to the total.
            var systemCostObjectRow = CreateSystemCostObjectRow(pbsSummaryDataTable);

            var bottomRow = CommonUtilities.CreateBottomTotalRow(pbsSummaryDataTable, NameDefinition.CostObjectName);

            pbsSummaryDataTable.Rows.InsertAt(systemCostObjectRow, 0);

            pbsSummaryDataTable.Rows.Add(bottomRow);

            InsertLine(document, NameDefinition.SummaryofPBS, Global.Heading1Style);
            TableConfiguration tableConfiguration = new TableConfiguration();
            WriteTable(document, pbsSummaryDataTable, tableConfiguration);
        }

        /// <summary>
        /// Writes the per-activity detail for one item. For each item and activity pair, it writes
        /// the activity summary, the resources, the optional by-year tables and CER data chosen
        /// through the CER selection for the pair's cost object. It returns without writing
        /// anything when no CER selection list exists for the selected mapping.
        /// </summary>
        private void WritePBSData(Word.Document document, DataTable actReportDataForThisItem, DataTable resReportDataForThisItem, string firstLevelItemId)
        {
            bool coSummaryAdded = false;

            DataTable mappingActResSummaryTable = null;

            if (_reportConfiguration.UserConfiguration.HasMapping())
            {
                // Produces one row per distinct pair of item id and activity id among the item's
                // activity rows. Each pair becomes one activity section.
                mappingActResSummaryTable = actReportDataForThisItem.DefaultView.ToTable(true, new[] { NameDefinition.MappingItemID, NameDefinition.ActivityID });
            }
            else
            {
                mappingActResSummaryTable = actReportDataForThisItem.DefaultView.ToTable(true, new[] { NameDefinition.CostObjectID, NameDefinition.ActivityID });
            }

            List<CERSelectionForCostObject> cerSelectionForCostObject = null;
            // WBSActRes reads selections from the Jalvelin list and the other modes from the plain
            // list. SingleOrDefault throws if the selected mapping name appears twice in the
            // chosen list.
            if (_reportConfiguration.UserConfiguration.Options.WBSActRes)
            {
                var cerSelectionJalvelinForCostObject = _reportConfiguration.UserConfiguration.WBSCERSelectionJalvelinForCostObjects.SingleOrDefault(x => x.MappingName == _reportConfiguration.UserConfiguration.SelectMappingName);

                if (cerSelectionJalvelinForCostObject == null)
                {
                    return;
                }
                cerSelectionForCostObject = cerSelectionJalvelinForCostObject.CERSelectionJalvelinForCostObjects;
            }
            else
            {
                var cerSelectionForJalvelinForCostObject = _reportConfiguration.UserConfiguration.WBSCERSelectionForCostObjects.SingleOrDefault(x => x.MappingName == _reportConfiguration.UserConfiguration.SelectMappingName);

                if (cerSelectionForJalvelinForCostObject == null)
                {
                    return;
                }
                cerSelectionForCostObject = cerSelectionForJalvelinForCostObject.CERSelectionForCostObjects;
            }

            // Holds the cost object ids already seen in this call. The first written pair of each
            // new cost object sets coSummaryAdded, so that its cost-object-level CER data can be
            // written.
            HashSet<string> preCOIds = new HashSet<string>();

            foreach (DataRow mappingActResSummaryRow in mappingActResSummaryTable.Rows)
            {
                string mappingItemId = string.Empty;
                if (_reportConfiguration.UserConfiguration.HasMapping())
                {
                    mappingItemId = mappingActResSummaryRow[NameDefinition.MappingItemID].ToString();
                }
                else
                {
                    mappingItemId = mappingActResSummaryRow[NameDefinition.CostObjectID].ToString();
                }
                string actId = mappingActResSummaryRow[NameDefinition.ActivityID].ToString();

                DataTable filteredActivityTable = GetFilteredActivityTable(actReportDataForThisItem, actId);
                DataTable filteredResourceTable = GetFilteredResourceTable(resReportDataForThisItem, mappingItemId, actId);

                // Pairs with no activity rows or no resource rows are skipped without writing
                // anything, and they do not mark their cost object as seen.
                if (filteredActivityTable == null || filteredResourceTable == null || filteredActivityTable.Rows.Count == 0 || filteredResourceTable.Rows.Count == 0)
                {
                    continue;
                }

                // The cost object of the pair is taken from the first filtered resource row.
                string coId = filteredResourceTable.Rows[0][NameDefinition.CostObjectID].ToString();

                if (!preCOIds.Contains(coId))
                {
                    coSummaryAdded = true;
                    preCOIds.Add(coId);
                }

                // Without a mapping, the selection is looked up with an empty mapping item id.
                // SingleOrDefault throws if two selections share the same item and cost object,
                // and no match at all throws the CER selection error.
                string mappingId = "";
                if (_reportConfiguration.UserConfiguration.HasMapping())
                {
                    mappingId = mappingItemId;
                }
                var cerSelectionForCo = cerSelectionForCostObject.SingleOrDefault(x => x.MappingItemId == mappingId && x.CostObjectId == coId);

                if (cerSelectionForCo == null)
                {
                    throw new Exception(NameDefinition.ErrorCantFindCERSelection);
                }

                Sensitivity sensitivity = null;

                // A sensitivity matches on the input name and on the short names of both axes.
                // When none matches, or the cost object has no sensitivities, sensitivity stays
                // null and no CER data is written for this pair.
                if (_reportDataSource.CostObjectToSensitivitiesDict.ContainsKey(coId))
                {
                    sensitivity = _reportDataSource.CostObjectToSensitivitiesDict[coId].FirstOrDefault(s => s.InputName == cerSelectionForCo.InputName && s.XAxisItemShortName == cerSelectionForCo.XAxisItemShortName && s.YAxisItemShortName == cerSelectionForCo.YAxisItemShortName);

                    if (sensitivity != null)
                    {
                        // Cost-object-level CERs, whose Y axis group is neither activities nor
                        // resources, are written once, before the first activity of the cost
                        // object. The flag is then cleared, so later pairs of that cost object
                        // skip both CER writes.
                        if (coSummaryAdded && cerSelectionForCo.YAxisItemGroupShortName != NameDefinition.ShortGroupNameActivities && cerSelectionForCo.YAxisItemGroupShortName != NameDefinition.ShortGroupNameResources)
                        {
                            WriteCERDataForThisCO(document, sensitivity, cerSelectionForCo, string.Empty, null);
                            coSummaryAdded = false;
                        }
                    }
                }

                // The activity summary, the resource table and the optional by-year tables are
                // written in this order for every pair that passed the checks above.
                WriteActivity(document, filteredActivityTable, _reportConfiguration.ReportTableActivityColumnDict, mappingItemId, firstLevelItemId);
                WriteResources(document, filteredResourceTable, resReportDataForThisItem, mappingItemId, _reportConfiguration.ReportTableResourcesColumnDict);
                WriteResourceByYear(document, filteredResourceTable, _reportConfiguration.ReportTableResourceByYearColumnDict);

                // Activity- and resource-level CERs never clear the flag, so every later pair with
                // a sensitivity writes its own CER data, filtered to that pair's activity and its
                // distinct resource names.
                if (coSummaryAdded && sensitivity != null)
                {
                    string actName = NameDefinition.Activity;
                    string resColName = NameDefinition.Resource;
                    if (_reportConfiguration.UserConfiguration.Options.WBSActRes)
                    {
                        actName = NameDefinition.ActivityName;
                        resColName = NameDefinition.ResourceName;
                    }
                    // Under WBSActRes, the activity and resource names come from the name columns
                    // of the mapping data; otherwise from the Activity and Resource columns.
                    string activitiyName = filteredResourceTable.Rows[0][actName].ToString();
                    var distinctResourceNames = filteredResourceTable.DefaultView.ToTable(true, new[] { resColName }).AsEnumerable().Select(r => r.Field<string>(resColName ?? "")).ToList();

                    WriteCERDataForThisCO(document, sensitivity, cerSelectionForCo, activitiyName, distinctResourceNames);
                }
            }
        }

        /// <summary>
        /// Writes a copy of the input-difference table with columns remapped through the configured
        /// map. The last-row style and auto-fit are turned off for this table only, through its
        /// table configuration.
        /// </summary>
        private void WriteInputDiff(Word.Document document)
        {
            DataTable formattedInputDiffTable = _reportDataSource.InputDiffDataTable.Copy();

            CommonUtilities.AdjustColumns(formattedInputDiffTable, _reportConfiguration.ReportTableInputDiffColumnDict);

            InsertLine(document, NameDefinition.InputDiff, Global.Heading1Style);
            TableConfiguration tableConfiguration = new TableConfiguration();
            tableConfiguration.FormatAndStyle.ApplyStyleLastRow = false;
            tableConfiguration.FormatAndStyle.AllowAutoFit = false;
            WriteTable(document, formattedInputDiffTable, tableConfiguration);
        }

        /// <summary>
        /// Writes a bold narrative label followed by fixed RTF text for three groups of cost object
        /// definition names; hardware components and hardware COTS share one text. Any other
        /// definition name writes nothing.
        /// </summary>
        private void WriteNarrative(Word.Document document, string coDefName)
        {
            TextConfiguration textConfiguration = new TextConfiguration(Global.NormalStyle);

            textConfiguration.Bold = 1;

            if (coDefName == NameDefinition.CODefNameSoftwareComponent)
            {
                InsertLine(document, NameDefinition.Narrative + "\n", textConfiguration);
                AppendNarrative(document, NameDefinition.SoftwareComponentNarrativeRTF);
            }
            else if (coDefName == NameDefinition.CODefNameSoftwareCOTS)
            {
                InsertLine(document, NameDefinition.Narrative + "\n", textConfiguration);
                AppendNarrative(document, NameDefinition.SoftwareCOTSNarrativeRTF);
            }
            else if (coDefName == NameDefinition.CODefNameHardwareComponent || coDefName == NameDefinition.CODefNameHardwareCOTS)
            {
                InsertLine(document, NameDefinition.Narrative + "\n", textConfiguration);
                AppendNarrative(document, NameDefinition.HardwareNarrativeRTF);
            }
        }

        /// <summary>
        /// Writes one appendix section per cost object definition found by CreatAppendixItemsDict.
        /// Each section holds the definition name, its narrative if one exists, and then the input,
        /// activity and resource descriptions, each under a bold label line.
        /// </summary>
        private void WriteAppendix(Word.Document document)
        {
            InsertPageBreak(document);

            InsertLine(document, NameDefinition.APPENDIX, Global.Heading1Style);
            InsertLine(document, "\n", Global.NormalStyle);
            var appendixDict = CreatAppendixItemsDict();

            TextConfiguration textConfiguration = new TextConfiguration(Global.NormalStyle);
            textConfiguration.Bold = 1;

            int count = 0;
            foreach (var costObjDefToItems in appendixDict)
            {
                var costObjDefName = costObjDefToItems.Key;
                var appendixItems = costObjDefToItems.Value;

                // The count only serves to skip the page break before the first section, so the
                // appendix heading and the first section share a page.
                if (count > 0)
                {
                    InsertPageBreak(document);
                }

                InsertLine(document, costObjDefName + "\n" + "\n", Global.ParagraphHeaderStyle);
                WriteNarrative(document, costObjDefName);

                foreach (var input in appendixItems.InputItems)
                {
                    InsertLine(document, NameDefinition.Input + ": " + input.Name + "\n", textConfiguration);
                    InsertLine(document, input.Description + "\n\n", Global.NormalStyle);
                }

                foreach (var act in appendixItems.ActItems)
                {
                    InsertLine(document, NameDefinition.Activity + ": " + act.DefName + "\n", textConfiguration);
                    InsertLine(document, act.Description + "\n\n", Global.NormalStyle);
                }

                foreach (var res in appendixItems.ResItems)
                {
                    InsertLine(document, NameDefinition.Resource + ": " + res.DefName + "\n", textConfiguration);
                    InsertLine(document, res.Description + "\n\n", Global.NormalStyle);
                }

                InsertLine(document, "\n\n", Global.NormalStyle);
                count++;
            }

        }

        /// <summary>
        /// Groups main-table rows by cost object definition name and collects distinct inputs,
        /// activity definitions and resource definitions with their descriptions. For each name,
        /// the first description seen is kept.
        /// </summary>
        private Dictionary<string, AppendixItem> CreatAppendixItemsDict()
        {
            // Rows that carry a mapping item id are preferred. If none does, every main-table row
            // is used. Count enumerates the filter only to test it for emptiness.
            var sourceTable = _reportDataSource.MainDataTable.AsEnumerable().Where(r => r.Field<string>(NameDefinition.MappingItemID) != null);
            if (sourceTable.Count() == 0)
            {
                sourceTable = _reportDataSource.MainDataTable.AsEnumerable();
            }

            var appendixDict = new Dictionary<string, AppendixItem>();

            foreach (var rowItem in sourceTable)
            {
                string coDefName = rowItem[NameDefinition.CostObjectDefinitionName].ToString();
                if (!appendixDict.ContainsKey(coDefName))
                {
                    appendixDict.Add(coDefName, new AppendixItem());
                }

                var appendixItem = appendixDict[coDefName];

                // Input names are collected only when the configuration has CER columns, and empty
                // names are skipped.
                if (_reportConfiguration.HasCERColumns())
                {
                    //inputDef
                    string inputName = rowItem[NameDefinition.InputName].ToString();
                    if (inputName.Length != 0 && appendixItem.InputItems.FirstOrDefault(s => s.Name == inputName) == null)
                    {
                        var inputItem = new InputItem();
                        inputItem.Name = inputName;
                        inputItem.Description = rowItem[NameDefinition.InputDescription].ToString();
                        appendixItem.InputItems.Add(inputItem);
                    }
                }

                // Activity and resource definitions are de-duplicated by name within each cost
                // object definition. Unlike input names, empty names are kept.
                string actDefName = rowItem[NameDefinition.ActivityDefinitionName].ToString();
                if (appendixItem.ActItems.FirstOrDefault(s => s.DefName == actDefName) == null)
                {
                    var actItem = new ActItem();
                    actItem.DefName = actDefName;
                    actItem.Description = rowItem[NameDefinition.ActivityDescription].ToString();
                    appendixItem.ActItems.Add(actItem);
                }

                string resDefName = rowItem[NameDefinition.ResourceDefinitionName].ToString();
                if (appendixItem.ResItems.FirstOrDefault(s => s.DefName == resDefName) == null)
                {
                    var resItem = new ResItem();
                    resItem.DefName = resDefName;
                    resItem.Description = rowItem[NameDefinition.ResourceDescription].ToString();
                    appendixItem.ResItems.Add(resItem);
                }
            }

            return appendixDict;
        }

        /// <summary>
        /// Returns the rows of one activity id from the item's activity table. CopyToDataTable
        /// throws if none matches, but WritePBSData passes only ids taken from this same table.
        /// With a mapping, a CostObject column is added, and every row is filled from the first
        /// main-table row for that activity.
        /// </summary>
        private DataTable GetFilteredActivityTable(DataTable actReportDataForThisItem, string activityId)
        {
            DataTable filteredTable = actReportDataForThisItem.AsEnumerable().Where(r => r.Field<string>(NameDefinition.ActivityID) == activityId).CopyToDataTable();
            if (_reportConfiguration.UserConfiguration.HasMapping() && !filteredTable.Columns.Contains(NameDefinition.CostObject))
            {
                filteredTable.Columns.Add(NameDefinition.CostObject, typeof(string));
                foreach (var newRow in filteredTable.Rows)
                {
                    var mainRow = _reportDataSource.MainDataTable.AsEnumerable().FirstOrDefault(r => r.Field<string>(NameDefinition.ActivityID) == activityId);
                    ((DataRow)newRow)[NameDefinition.CostObject] = mainRow[NameDefinition.CostObject].ToString();
                }
            }

            return filteredTable;
        }

        /// <summary>
        /// Returns the resource rows for one item and activity, or null when none match. A resource
        /// belongs to an activity when its id starts with the activity's prefix from
        /// GetStartWithString. Under WBSActRes, the item id is matched as a prefix as well.
        /// </summary>
        private DataTable GetFilteredResourceTable(DataTable resReportDataForThisItem, string itemId, string activityId)
        {
            string itemColName = NameDefinition.CostObjectID;
            if (_reportConfiguration.UserConfiguration.HasMapping())
            {
                itemColName = NameDefinition.MappingItemID;
            }

            EnumerableRowCollection<DataRow> targetRowCollections = null;

            if (_reportConfiguration.UserConfiguration.Options.WBSActRes)
            {
                targetRowCollections = resReportDataForThisItem.AsEnumerable().Where(r => r.Field<string>(itemColName).StartsWith(CommonUtilities.GetStartWithString(itemId))
                    && r.Field<string>(NameDefinition.ResourceID).StartsWith(CommonUtilities.GetStartWithString(activityId)));
            }
            else
            {
                targetRowCollections = resReportDataForThisItem.AsEnumerable().Where(r => r.Field<string>(itemColName) == itemId
                    && r.Field<string>(NameDefinition.ResourceID).StartsWith(CommonUtilities.GetStartWithString(activityId)));
            }
            if (!targetRowCollections.Any())
            {
                return null;
            }

            DataTable filteredTable = targetRowCollections.CopyToDataTable();

            if (_reportConfiguration.UserConfiguration.Options.WBSActRes)
            {
                return filteredTable;
            }

            // Outside WBSActRes, the matched resource ids are looked up again in MainDataTable.
            // The result is every main-table row of those resources, with all of their periods and
            // main-table columns, rather than the filtered rows.
            List<string> resourceIds = filteredTable.Rows.Cast<DataRow>().Select(row => row[NameDefinition.ResourceID].ToString()).ToList();
            return _reportDataSource.MainDataTable.AsEnumerable().Where(r => resourceIds.Contains(r.Field<string>(NameDefinition.ResourceID))).CopyToDataTable();
        }

        private void WriteActivity(Word.Document document, DataTable filteredActivityTable, Dictionary<string, string> activitySummaryColumnMap, string itemId, string firstLevelItemId)
        {
            // Clone copies only the schema, and ImportRow adds the first row, so the summary shows
            // a single activity row even when several rows match.
            DataTable actSummaryTable = filteredActivityTable.Clone();
            //https://stackoverflow.com/questions/4025125/copying-row-by-row-from-one-datatable-to-another
            actSummaryTable.ImportRow(filteredActivityTable.Rows[0]);

            if (_reportConfiguration.UserConfiguration.Options.WBSActRes)
            {
                // Under WBSActRes, the activity has one row per resource, so the percentages are
                // summed across them: for example 0.25 and 0.15 give 0.4. When every value is
                // null, Compute returns DBNull and the first row's own value is kept.
                var sumRow = filteredActivityTable.Compute("Sum([" + NameDefinition.PercentageOfTotal + "])", string.Empty);

                if (sumRow != null && sumRow != DBNull.Value)
                {
                    var v = Convert.ToDouble(sumRow);
                    //https://stackoverflow.com/questions/11404617/c-sharp-datatable-not-updating-changes
                    actSummaryTable.Rows[0][NameDefinition.PercentageOfTotal] = v;
                }
            }

            CommonUtilities.AdjustColumns(actSummaryTable, activitySummaryColumnMap);

            // In first-level mode, the first-level id and the item id are added after
            // AdjustColumns has run and moved to the first two positions. WBS grouping names the
            // item column MappingItemID; PBS grouping names it CostObjectID.
            if (firstLevelItemId != string.Empty)
            {
                //add first level item id coToid for PBS, and wbs_id for WBS
                if (_reportConfiguration.UserConfiguration.IsGroupByWBS())
                {
                    actSummaryTable.Columns.Add(NameDefinition.FirstLevelItemID, typeof(string));
                    actSummaryTable.Rows[0][NameDefinition.FirstLevelItemID] = firstLevelItemId;

                    actSummaryTable.Columns.Add(NameDefinition.MappingItemID, typeof(string));
                    actSummaryTable.Rows[0][NameDefinition.MappingItemID] = itemId;

                    actSummaryTable.Columns[NameDefinition.FirstLevelItemID].SetOrdinal(0);
                    actSummaryTable.Columns[NameDefinition.MappingItemID].SetOrdinal(1);
                }
                else if (_reportConfiguration.UserConfiguration.IsGroupByPBS())
                {
                    actSummaryTable.Columns.Add(NameDefinition.FirstLevelItemID, typeof(string));
                    actSummaryTable.Rows[0][NameDefinition.FirstLevelItemID] = firstLevelItemId;

                    actSummaryTable.Columns.Add(NameDefinition.CostObjectID, typeof(string));
                    actSummaryTable.Rows[0][NameDefinition.CostObjectID] = itemId;

                    actSummaryTable.Columns[NameDefinition.FirstLevelItemID].SetOrdinal(0);
                    actSummaryTable.Columns[NameDefinition.CostObjectID].SetOrdinal(1);
                }
            }

            InsertLine(document, "\n", Global.NormalStyle);

            TextConfiguration textConfiguration = Global.ParagraphHeaderStyle;
            // With ActivityTOC set, the activity title uses a heading style, one level deeper in
            // first-level mode, so it can appear in the table of contents; that title has no
            // trailing newline. Otherwise it is a paragraph header followed by a newline.
            if (_reportConfiguration.UserConfiguration.Options.ActivityTOC)
            {
                if (_reportConfiguration.UserConfiguration.Options.FirstLevel)
                {
                    textConfiguration = Global.Heading3Style;
                }
                else
                {
                    textConfiguration = Global.Heading2Style;
                }

                InsertLine(document, string.Format("{0}: {1} {2}", NameDefinition.Activity, actSummaryTable.Rows[0][NameDefinition.ActivityID], actSummaryTable.Rows[0][NameDefinition.ActivityName]), textConfiguration);
            }
            else
            {
                InsertLine(document, string.Format("{0}: {1} {2}\n", NameDefinition.Activity, actSummaryTable.Rows[0][NameDefinition.ActivityID], actSummaryTable.Rows[0][NameDefinition.ActivityName]), textConfiguration);
            }

            // The single-row summary table is written with Transpose set.
            TableConfiguration tableConfiguration = new TableConfiguration();
            tableConfiguration.Transpose = true;

            WriteTable(document, actSummaryTable, tableConfiguration);
        }

        /// <summary>
        /// Builds the resource table for one activity. Rows are grouped, and each group's cost is
        /// split into labor, material and ODC by resource type; hours and total are added.
        /// Distribution types come from the direct rates data outside WBSActRes. Columns are
        /// remapped and a total row labelled in the Name column is added before writing.
        /// </summary>
        private void WriteResources(Word.Document document, DataTable filteredResourceTable, DataTable resReportDataForThisItem, string itemId, Dictionary<string, string> resourceSummaryColumnMap)
        {
            DataTable filteredTable = filteredResourceTable.Copy();

            // WBSActRes data names its resource column ResourceName, so it is renamed to Resource,
            // the column the grouped rows write into. Other data gets a DistributionType column
            // instead, filled from the direct rates further down.
            if (_reportConfiguration.UserConfiguration.Options.WBSActRes)
            {
                filteredTable.Columns[NameDefinition.ResourceName].ColumnName = NameDefinition.Resource;
            }
            else
            {
                filteredTable.Columns.Add(NameDefinition.DistributionType, typeof(string));
            }

            filteredTable.Columns.Add(NameDefinition.GetItemWithUnit(NameDefinition.Labor, NameDefinition.Hours), typeof(double));
            filteredTable.Columns.Add(NameDefinition.GetItemWithUnit(NameDefinition.Labor, _reportConfiguration.CurrencySymbol), typeof(double));
            filteredTable.Columns.Add(NameDefinition.GetItemWithUnit(NameDefinition.Material, _reportConfiguration.CurrencySymbol), typeof(double));
            filteredTable.Columns.Add(NameDefinition.GetItemWithUnit(NameDefinition.ODC, _reportConfiguration.CurrencySymbol), typeof(double));
            filteredTable.Columns.Add(NameDefinition.GetItemWithUnit(NameDefinition.Total, _reportConfiguration.CurrencySymbol), typeof(double));

            var hoursColName = _reportConfiguration.GetHoursColumnName();

            string itemIdClumnName = NameDefinition.CostObjectID;
            if (_reportConfiguration.UserConfiguration.HasMapping())
            {
                itemIdClumnName = NameDefinition.MappingItemID;
            }

            DataTable groupByResourceIDTable = new DataTable();
            if (_reportConfiguration.UserConfiguration.Options.WBSActRes)
            {
                // Under WBSActRes, rows are grouped by mapping item id. The id is written to
                // ResourceID and the mapping item name to Resource, and labor and cost are summed
                // without any scaling.
                groupByResourceIDTable = filteredTable.AsEnumerable()
                   .GroupBy(r => r.Field<string>(NameDefinition.MappingItemID)).Select(g =>
                   {
                       var firstResourceId = g.Select(r => r.Field<string>(NameDefinition.MappingItemID)).First();
                       var mappedResRow = resReportDataForThisItem.AsEnumerable();

                       double? laborDollar = 0;
                       double? materialDollar = 0;
                       double? expenseDollar = 0;

                       var sumLabor = g.Sum(r => r.Field<double?>(NameDefinition.Labor));
                       var sumCost = g.Sum(r => r.Field<double?>(NameDefinition.Cost));

                       var newRow = filteredTable.NewRow();

                       // The whole group's cost goes into one bucket, chosen by the resource type
                       // of its first row. An unknown type leaves labor, material and ODC at 0,
                       // while Total still holds the summed cost.
                       var resType = g.Select(r => r.Field<string>(NameDefinition.ResourceType)).First().ToString();
                       if (resType == NameDefinition.Labor)
                       {
                           laborDollar = sumCost;
                       }
                       else if (resType == NameDefinition.Material)
                       {
                           materialDollar = sumCost;
                       }
                       else if (resType == NameDefinition.OtherCost)
                       {
                           expenseDollar = sumCost;
                       }

                       newRow[NameDefinition.ResourceID] = firstResourceId;
                       newRow[NameDefinition.Resource] = g.Select(r => r.Field<string>(NameDefinition.MappingItemName)).First();
                       newRow[NameDefinition.StartDate] = g.Select(r => r.Field<DateTime>(NameDefinition.StartDate)).First();
                       newRow[NameDefinition.EndDate] = g.Select(r => r.Field<DateTime>(NameDefinition.EndDate)).First();
                       newRow[NameDefinition.GetItemWithUnit(NameDefinition.Labor, NameDefinition.Hours)] = sumLabor;
                       newRow[NameDefinition.GetItemWithUnit(NameDefinition.Labor, _reportConfiguration.CurrencySymbol)] = laborDollar;
                       newRow[NameDefinition.GetItemWithUnit(NameDefinition.Material, _reportConfiguration.CurrencySymbol)] = materialDollar;
                       newRow[NameDefinition.GetItemWithUnit(NameDefinition.ODC, _reportConfiguration.CurrencySymbol)] = expenseDollar;
                       newRow[NameDefinition.GetItemWithUnit(NameDefinition.Total, _reportConfiguration.CurrencySymbol)] = sumCost;
                       return newRow;
                   }).CopyToDataTable();
            }
            else
            {
                // Outside WBSActRes, rows are grouped by resource id. With a mapping, hours and
                // cost are scaled by the PercentageAssigned of the first matching resource row for
                // this item and resource. Example: 200 hours and a cost of 10,000 at 0.25 give 50
                // hours and 2,500. Without a mapping, or without a matching row, the rate stays 1.
                groupByResourceIDTable = filteredTable.AsEnumerable()
                   .GroupBy(r => r.Field<string>(NameDefinition.ResourceID)).Select(g =>
                   {
                       var resourceId = g.Select(r => r.Field<string>(NameDefinition.ResourceID)).First();

                       var mappedResRow = resReportDataForThisItem.AsEnumerable()
                       .Where(r => r[itemIdClumnName].ToString() == itemId && r[NameDefinition.ResourceID].ToString() == resourceId);

                       double clcRate = 1;

                       if (mappedResRow != null && mappedResRow.Count() > 0 && _reportConfiguration.UserConfiguration.HasMapping())
                       {
                           clcRate = Convert.ToDouble(mappedResRow.First()[NameDefinition.PercentageAssigned]);
                       }

                       double? laborDollar = 0;
                       double? materialDollar = 0;
                       double? expenseDollar = 0;
                       double? laborHours = g.Sum(r => r.Field<double?>(hoursColName)) * clcRate;
                       var sumCost = g.Sum(r => r.Field<double?>(NameDefinition.TotalCost)) * clcRate;

                       var newRow = filteredTable.NewRow();

                       var resType = g.Select(r => r.Field<string>(NameDefinition.ResourceType)).First().ToString();
                       if (resType == NameDefinition.Labor)
                       {
                           laborDollar = sumCost;
                       }
                       else if (resType == NameDefinition.Material)
                       {
                           materialDollar = sumCost;
                       }
                       else if (resType == NameDefinition.OtherCost)
                       {
                           expenseDollar = sumCost;
                       }

                       newRow[NameDefinition.ResourceID] = resourceId;
                       newRow[NameDefinition.Resource] = g.Select(r => r.Field<string>(NameDefinition.Resource)).First();
                       newRow[NameDefinition.StartDate] = g.Select(r => r.Field<DateTime>(NameDefinition.StartDate)).First();
                       newRow[NameDefinition.EndDate] = g.Select(r => r.Field<DateTime>(NameDefinition.EndDate)).First();
                       newRow[NameDefinition.GetItemWithUnit(NameDefinition.Labor, NameDefinition.Hours)] = laborHours;
                       newRow[NameDefinition.GetItemWithUnit(NameDefinition.Labor, _reportConfiguration.CurrencySymbol)] = laborDollar;
                       newRow[NameDefinition.GetItemWithUnit(NameDefinition.Material, _reportConfiguration.CurrencySymbol)] = materialDollar;
                       newRow[NameDefinition.GetItemWithUnit(NameDefinition.ODC, _reportConfiguration.CurrencySymbol)] = expenseDollar;
                       newRow[NameDefinition.GetItemWithUnit(NameDefinition.Total, _reportConfiguration.CurrencySymbol)] = sumCost;
                       return newRow;
                   }).CopyToDataTable();
            }

            CommonUtilities.AdjustColumns(groupByResourceIDTable, resourceSummaryColumnMap);

            // Each grouped resource must appear in DirectRatesDataTable; a resource missing from
            // it throws with its id and the worksheet name. Under WBSActRes there is no
            // DistributionType column to fill, so the lookup is not done.
            if (!_reportConfiguration.UserConfiguration.Options.WBSActRes)
            {
                foreach (DataRow dr in groupByResourceIDTable.Rows)
                {
                    var resourceId = dr[NameDefinition.ResourceID].ToString();
                    var matchedRow = _reportDataSource.DirectRatesDataTable.AsEnumerable().FirstOrDefault(r => r.Field<string>(NameDefinition.ResourceID) == resourceId);
                    if (matchedRow == null)
                    {
                        throw new Exception("Can't find the resource " + resourceId + " in " + NameDefinition.WorksheetDirectRates + " worksheet!");
                    }

                    dr[NameDefinition.DistributionType] = matchedRow[NameDefinition.DistributionType].ToString();
                }
            }

            CommonUtilities.AddBottomTotalRow(groupByResourceIDTable, NameDefinition.Name);

            InsertLine(document, "\n", Global.NormalStyle);
            InsertLine(document, NameDefinition.Resources + "\n", Global.ParagraphHeaderStyle);

            TableConfiguration tableConfiguration = new TableConfiguration();

            WriteTable(document, groupByResourceIDTable, tableConfiguration);
        }

        private void WriteResourceByYear(Word.Document document, DataTable filteredResourceTable, Dictionary<string, string> resourceByYearColumnMap)
        {
            // By-year tables are written only when the option is set; otherwise the method returns
            // at once.
            if (!_reportConfiguration.UserConfiguration.Options.IncludeResourceByYear)
            {
                return;
            }

            DataTable filteredTable = filteredResourceTable.Copy();
            filteredTable.Columns.Add(NameDefinition.PeriodYear, typeof(int));
            filteredTable.Columns.Add(NameDefinition.GetItemWithUnit(NameDefinition.Labor, NameDefinition.Hours), typeof(double));
            filteredTable.Columns.Add(NameDefinition.GetItemWithUnit(NameDefinition.Labor, _reportConfiguration.CurrencySymbol), typeof(double));
            filteredTable.Columns.Add(NameDefinition.GetItemWithUnit(NameDefinition.Material, _reportConfiguration.CurrencySymbol), typeof(double));
            filteredTable.Columns.Add(NameDefinition.GetItemWithUnit(NameDefinition.ODC, _reportConfiguration.CurrencySymbol), typeof(double));
            filteredTable.Columns.Add(NameDefinition.GetItemWithUnit(NameDefinition.Total, _reportConfiguration.CurrencySymbol), typeof(double));

            var hoursColName = _reportConfiguration.GetHoursColumnName();

            // Groups rows by resource id and by the calendar year of Period. Field<DateTime>
            // throws on DBNull, so every row needs a Period. Hours are summed from the configured
            // hours column, and the cost is split by the first row's type as in WriteResources,
            // without the assignment scaling.
            DataTable resourceSericeSummaryByYear = filteredTable.AsEnumerable()
                .GroupBy(r => new { ResourceID = r.Field<string>(NameDefinition.ResourceID), Year = r.Field<DateTime>(NameDefinition.Period).Year })
                .Select(g =>
                {
                    double? laborDollar = 0;
                    double? materialDollar = 0;
                    double? expenseDollar = 0;
                    var sumCost = g.Sum(r => r.Field<double?>(NameDefinition.TotalCost));

                    var newRow = filteredTable.NewRow();

                    var resType = g.Select(r => r.Field<string>(NameDefinition.ResourceType)).First().ToString();
                    if (resType == NameDefinition.Labor)
                    {
                        laborDollar = sumCost;
                    }
                    else if (resType == NameDefinition.Material)
                    {
                        materialDollar = sumCost;
                    }
                    else if (resType == NameDefinition.OtherCost)
                    {
                        expenseDollar = sumCost;
                    }

                    newRow[NameDefinition.ResourceID] = g.Select(r => r.Field<string>(NameDefinition.ResourceID)).First();
                    newRow[NameDefinition.Resource] = g.Select(r => r.Field<string>(NameDefinition.Resource)).First();
                    newRow[NameDefinition.PeriodYear] = g.Select(r => r.Field<DateTime>(NameDefinition.Period).Year).First();
                    newRow[NameDefinition.GetItemWithUnit(NameDefinition.Labor, NameDefinition.Hours)] = g.Sum(r => r.Field<double?>(hoursColName));
                    newRow[NameDefinition.GetItemWithUnit(NameDefinition.Labor, _reportConfiguration.CurrencySymbol)] = laborDollar;
                    newRow[NameDefinition.GetItemWithUnit(NameDefinition.Material, _reportConfiguration.CurrencySymbol)] = materialDollar;
                    newRow[NameDefinition.GetItemWithUnit(NameDefinition.ODC, _reportConfiguration.CurrencySymbol)] = expenseDollar;
                    newRow[NameDefinition.GetItemWithUnit(NameDefinition.Total, _reportConfiguration.CurrencySymbol)] = sumCost;
                    return newRow;
                }).CopyToDataTable();

            //show resource by year
            foreach (var year in resourceSericeSummaryByYear.DefaultView.ToTable(true, new[] { NameDefinition.PeriodYear }).Rows)
            {
                // One table is written per distinct year found in the grouped rows.
                int pyear = Convert.ToInt32(((DataRow)year)[NameDefinition.PeriodYear]);

                // The filter text compares the year column with the year number, so only that
                // year's grouped rows are returned.
                DataRow[] rows = resourceSericeSummaryByYear.Select(string.Format("[{0}]={1}", NameDefinition.PeriodYear, pyear));
                DataTable targetTable = resourceSericeSummaryByYear.Clone();

                foreach (DataRow r in rows)
                {
                    // Rows whose total is zero are left out. A year with no remaining row gets
                    // neither a heading nor a table.
                    if (Convert.ToDouble(r[NameDefinition.GetItemWithUnit(NameDefinition.Total, _reportConfiguration.CurrencySymbol)]) != 0)
                    {
                        targetTable.ImportRow(r);
                    }
                }

                if (targetTable.Rows.Count == 0)
                {
                    continue;
                }

                CommonUtilities.AdjustColumns(targetTable, resourceByYearColumnMap);

                CommonUtilities.AddBottomTotalRow(targetTable, NameDefinition.Name);

                InsertLine(document, "\n", Global.NormalStyle);
                InsertLine(document, NameDefinition.Resource + ": " + pyear + "\n", Global.ParagraphHeaderStyle);

                TableConfiguration tableConfiguration = new TableConfiguration();

                WriteTable(document, targetTable, tableConfiguration);
            }
        }

        private void WriteCERSummary(Word.Document document)
        {
            InsertLine(document, "\n", Global.NormalStyle);
            InsertLine(document, NameDefinition.SummaryofCER + "\n", Global.ParagraphHeaderStyle);
            InsertLine(document, "Sample summary of CER\n", Global.NormalStyle);
        }

        /// <summary>
        /// Writes CER entries of one sensitivity that match the selection's X axis item name and,
        /// for activity or resource Y groups, the given activity and resource names. The first kept
        /// entry is preceded by the cost driver table and the CER data header; later entries get
        /// only a blank line. Each kept entry writes its historical info, then its historical data.
        /// </summary>
        private void WriteCERDataForThisCO(Word.Document document, Sensitivity sensitivity, CERSelectionForCostObject cerSelectionForCo, string actName, List<string> distinctResourceNames)
        {
            bool coSummaryAdded = true;
            foreach (var kvp in sensitivity.XItemYItemToBytesDict)
            {
                var xyItem = kvp.Key;
                var item2 = kvp.Value;

                if (xyItem.Item1 != cerSelectionForCo.XAxisItemName)
                {
                    continue;
                }
                if (cerSelectionForCo.YAxisItemGroupShortName == NameDefinition.ShortGroupNameActivities)
                {
                    if (xyItem.Item2 != actName)
                    {
                        continue;
                    }
                }
                else if (cerSelectionForCo.YAxisItemGroupShortName == NameDefinition.ShortGroupNameResources)
                {
                    // A resource-level Y name is split into an activity part and a resource part.
                    // The entry is kept only when the activity part equals actName and the
                    // resource part is among the pair's distinct resource names.
                    var pair = CommonUtilities.SplitItemFullName(xyItem.Item2);
                    if (pair.Item1 != actName || !distinctResourceNames.Contains(pair.Item2))
                    {
                        continue;
                    }
                }

                // Entries whose literal equation reads y=0 once spaces are removed, for example y
                // = 0, are skipped and write nothing.
                if (item2.LiteralEquation.Replace(" ", string.Empty) == "y=0")
                {
                    continue;
                }

                if (coSummaryAdded)
                {
                    WriteCostDriver(document, sensitivity, cerSelectionForCo);
                    InsertLine(document, "\n", Global.NormalStyle);
                    InsertLine(document, NameDefinition.CERData + "\n", Global.ParagraphHeaderStyle);
                    coSummaryAdded = false;
                }
                else
                {
                    InsertLine(document, "\n", Global.NormalStyle);
                }

                WriteHistoricalInfo(document, kvp, cerSelectionForCo);

                WriteHistoricalData(document, kvp);
            }
        }

        /// <summary>
        /// Writes a one-row table describing one CER: the id and name of the Y item, the equation,
        /// the X value, the calculated Y value and, if enabled, the chart. Column names depend on
        /// the Y and X axis groups. An unknown Y group throws, and a resource or activity Y item
        /// that cannot be found for the cost object throws too.
        /// </summary>
        private void WriteHistoricalInfo(Word.Document document, KeyValuePair<Tuple<string, string>, SensitivityResult> item, CERSelectionForCostObject cerSelectionForCo)
        {
            DataTable dt = new DataTable();

            string fieldIdColumnName = string.Empty;
            string fieldNameColumnName = string.Empty;
            string fieldValueColumnName = string.Empty;
            string fieldYValueColumnName = string.Empty;
            string fieldIdColumnValue = string.Empty;

            string yAxisItemFullName = item.Key.Item2;

            if (cerSelectionForCo.YAxisItemGroupShortName == NameDefinition.ShortGroupNameResources)
            {
                fieldIdColumnName = NameDefinition.ResourceID;
                fieldNameColumnName = NameDefinition.ResourceName;

                //calculated hourly value/ calculated cost value
                if (cerSelectionForCo.YAxisItemShortName == NameDefinition.ShortNameResourceCosts)
                {
                    fieldYValueColumnName = NameDefinition.CalculatedResourceCost;
                }
                else if (cerSelectionForCo.YAxisItemShortName == NameDefinition.ShortNameResourceLaborRequirements)
                {
                    fieldYValueColumnName = NameDefinition.CalculatedResourceHours;
                }

                // The Y name is split into an activity part and a resource part, and these are
                // matched against the Activity and Resource columns of the main table for the
                // selection's cost object. The matched row supplies the resource id.
                var actnameResname = CommonUtilities.SplitItemFullName(yAxisItemFullName);
                var activitiyName = actnameResname.Item1;
                var resourceName = actnameResname.Item2;

                var match = _reportDataSource.MainDataTable.AsEnumerable().FirstOrDefault(r => r[NameDefinition.CostObjectID].ToString() == cerSelectionForCo.CostObjectId
                    && r[NameDefinition.Activity].ToString() == activitiyName && r[NameDefinition.Resource].ToString() == resourceName);

                if (match == null)
                {
                    throw new Exception(NameDefinition.ErrorCantFindCostObject);
                }

                fieldIdColumnValue = match[NameDefinition.ResourceID].ToString();
            }
            else if (cerSelectionForCo.YAxisItemGroupShortName == NameDefinition.ShortGroupNameActivities)
            {
                fieldIdColumnName = NameDefinition.ActivityID;
                fieldNameColumnName = NameDefinition.ActivityName;

                if (cerSelectionForCo.YAxisItemShortName == NameDefinition.ShortNameActivityCosts)
                {
                    fieldYValueColumnName = NameDefinition.CalculatedActivityCost;
                }
                else if (cerSelectionForCo.YAxisItemShortName == NameDefinition.ShortNameActivityLaborRequirements)
                {
                    fieldYValueColumnName = NameDefinition.CalculatedActivityHours;
                }

                // For activity Y items, the full Y name is matched against the Activity column,
                // and the matched row supplies the activity id.
                var match = _reportDataSource.MainDataTable.AsEnumerable().FirstOrDefault(r => r[NameDefinition.CostObjectID].ToString() == cerSelectionForCo.CostObjectId && r[NameDefinition.Activity].ToString() == yAxisItemFullName);
                if (match == null)
                {
                    throw new Exception(NameDefinition.ErrorCantFindCostObject);
                }

                fieldIdColumnValue = match[NameDefinition.ActivityID].ToString();
            }
            else if (cerSelectionForCo.YAxisItemGroupShortName == NameDefinition.ShortGroupNameMetrics || cerSelectionForCo.YAxisItemGroupShortName == NameDefinition.ShortGroupNameCostObject)
            {
                fieldNameColumnName = NameDefinition.Metric;
                fieldYValueColumnName = NameDefinition.CalculatedMetricValue;
            }
            else
            {
                throw new Exception(NameDefinition.ErrorInvalidYAxisItem + yAxisItemFullName);
            }

            if (cerSelectionForCo.XAxisItemGroupShortName == NameDefinition.ShortGroupNameInputs)
            {
                fieldValueColumnName = NameDefinition.InputValue;
            }
            else if (cerSelectionForCo.XAxisItemGroupShortName == NameDefinition.ShortGroupNameResources)
            {
                fieldValueColumnName = NameDefinition.ResourceValue;
            }
            else if (cerSelectionForCo.XAxisItemGroupShortName == NameDefinition.ShortGroupNameActivities)
            {
                fieldValueColumnName = NameDefinition.ActivityValue;
            }
            else if (cerSelectionForCo.XAxisItemGroupShortName == NameDefinition.ShortGroupNameMetrics || cerSelectionForCo.XAxisItemGroupShortName == NameDefinition.ShortGroupNameCostObject)
            {
                fieldValueColumnName = NameDefinition.MetricValue;
            }

            // Metric and cost-object Y groups have no id column. Their empty id column name is
            // skipped both when the columns are added and when the row is filled.
            if (fieldIdColumnName != string.Empty)
            {
                dt.Columns.Add(fieldIdColumnName, typeof(string));
            }

            dt.Columns.Add(fieldNameColumnName, typeof(string));
            dt.Columns.Add(NameDefinition.CER, typeof(string));
            dt.Columns.Add(fieldValueColumnName, typeof(double));
            dt.Columns.Add(fieldYValueColumnName, typeof(double));
            dt.Columns.Add(NameDefinition.CERChart, typeof(byte[]));
            DataRow dr = dt.NewRow();

            if (dt.Columns.Contains(fieldIdColumnName))
            {
                dr[fieldIdColumnName] = fieldIdColumnValue;
            }
            dr[fieldNameColumnName] = CommonUtilities.GetYAxisItemName(yAxisItemFullName);
            dr[NameDefinition.CER] = item.Value.Equation;
            dr[fieldValueColumnName] = item.Value.XValue;
            dr[fieldYValueColumnName] = item.Value.CalculatedYValue;
            // Chart bytes are stored only with ShowChart set; otherwise the chart cell stays
            // DBNull.
            if (_reportConfiguration.UserConfiguration.Options.ShowChart)
            {
                dr[NameDefinition.CERChart] = item.Value.Bytes;
            }

            dt.Rows.Add(dr);

            // Transpose together with IsCERData makes GetValueWithFormat print numbers with the
            // round-trip format R instead of a fixed number of decimals.
            TableConfiguration tableConfiguration = new TableConfiguration();
            tableConfiguration.Transpose = true;
            tableConfiguration.IsCERData = true;

            WriteTable(document, dt, tableConfiguration);
        }

        private void WriteHistoricalData(Word.Document document, KeyValuePair<Tuple<string, string>, SensitivityResult> item)
        {
            // The historical data is written only when the option is set and the data has exactly
            // three columns, the same shape WriteHistoricalDataGoodnessOfFit requires.
            if (!_reportConfiguration.UserConfiguration.Options.ShowHistoricalDataTable || item.Value.HistoricalData == null || item.Value.HistoricalData.Columns.Count != 3)
            {
                return;
            }

            InsertLine(document, "\n" + NameDefinition.HistoricalData, Global.Heading2Style);
            DataTable copiedHistoricalDataTable = item.Value.HistoricalData.Copy();
            string yName = item.Key.Item2;
            // The Y column is located by the entry's full Y name, and a missing column throws with
            // that name.
            int matchedColIndex = copiedHistoricalDataTable.Columns.IndexOf(yName);

            if (matchedColIndex < 0)
            {
                throw new Exception(NameDefinition.ErrorCantFindColumn + yName);
            }
            // With a valid equation, predicted and residual columns are added, and the rows are
            // matched by index to ExpectedYValue, which must hold at least one value per row.
            // Residual is observed minus predicted: an observed 120 against a predicted 100 gives
            // 20.
            if (item.Value.HasValidEquation())
            {
                string predictedColumnName = NameDefinition.Predicted + " " + copiedHistoricalDataTable.Columns[matchedColIndex].ColumnName;
                copiedHistoricalDataTable.Columns.Add(predictedColumnName, typeof(double));

                string residualColumnName = NameDefinition.Residual;
                copiedHistoricalDataTable.Columns.Add(residualColumnName, typeof(double));

                for (int i = 0; i < copiedHistoricalDataTable.Rows.Count; i++)
                {
                    copiedHistoricalDataTable.Rows[i][predictedColumnName] = item.Value.ExpectedYValue[i];
                    copiedHistoricalDataTable.Rows[i][residualColumnName] = Convert.ToDouble(copiedHistoricalDataTable.Rows[i][matchedColIndex]) - item.Value.ExpectedYValue[i];
                }
            }

            // The Y column is renamed only after the predicted column's name has been built from
            // the original name. Renaming earlier would put the observed prefix inside the
            // predicted column name.
            copiedHistoricalDataTable.Columns[matchedColIndex].ColumnName = NameDefinition.Observed + " " + copiedHistoricalDataTable.Columns[matchedColIndex].ColumnName;

            TableConfiguration tableConfiguration = new TableConfiguration();
            tableConfiguration.FormatAndStyle.ApplyStyleLastRow = false;
            tableConfiguration.IsHistoricalDataTable = true;
            WriteTable(document, copiedHistoricalDataTable, tableConfiguration);
            WriteHistoricalDataGoodnessOfFit(document, item.Value);
        }

        /// <summary>
        /// Writes standard error and R2 for one CER. Nothing is written when the result is null,
        /// has no expected values, or lacks exactly three historical columns. It reads the original
        /// historical table, not the renamed copy, so the column names are still the source ones.
        /// </summary>
        private void WriteHistoricalDataGoodnessOfFit(Word.Document document, SensitivityResult sensitivityResult)
        {
            if (sensitivityResult == null)
            {
                return;
            }

            if (sensitivityResult.ExpectedYValue == null || sensitivityResult.ExpectedYValue.Count == 0)
            {
                return;
            }

            if (sensitivityResult.HistoricalData == null || sensitivityResult.HistoricalData.Columns.Count != 3)
            {
                return;
            }

            // Column 0 is not used here; columns 1 and 2 are read as x and y. Field<double> throws
            // if they are not double or if any of them holds DBNull.
            string xAxisName = sensitivityResult.HistoricalData.Columns[1].ColumnName;
            string yAxisName = sensitivityResult.HistoricalData.Columns[2].ColumnName;

            var expectedYValues = sensitivityResult.ExpectedYValue.ToArray();
            var xValues = sensitivityResult.HistoricalData.AsEnumerable().Select(r => r.Field<double>(xAxisName)).ToArray();
            var yValues = sensitivityResult.HistoricalData.AsEnumerable().Select(r => r.Field<double>(yAxisName)).ToArray();

            // The expected values are passed together with x and y in row order. The resulting
            // object supplies the standard error and R2 put in the table.
            PRICEGoodnessOfFit priceGoodnessOfFit = new PRICEGoodnessOfFit(xValues, yValues, expectedYValues, true);

            var dt = new DataTable();
            dt.Columns.Add(NameDefinition.StandardError, typeof(double));
            dt.Columns.Add(NameDefinition.R2, typeof(double));
            var dr = dt.NewRow();
            dr[NameDefinition.StandardError] = priceGoodnessOfFit.StandardError;
            dr[NameDefinition.R2] = priceGoodnessOfFit.R2;
            dt.Rows.Add(dr);

            InsertLine(document, "\n" + NameDefinition.GoodnessOfFit, Global.ParagraphHeaderStyle);
            TableConfiguration tableConfiguration = new TableConfiguration();
            tableConfiguration.FormatAndStyle.ApplyStyleLastRow = false;
            tableConfiguration.IsHistoricalDataTable = true;
            WriteTable(document, dt, tableConfiguration);
        }

        /// <summary>
        /// Writes a one-row cost driver table whose columns and types come from
        /// CostDriverColumnToDataTypeDict. Only the Name, DefaultValue, Value and Notes columns are
        /// filled from the sensitivity; any other configured column stays DBNull. A null
        /// sensitivity writes nothing.
        /// </summary>
        private void WriteCostDriver(Word.Document document, Sensitivity sensitivity, CERSelectionForCostObject cerSelectionForCo)
        {
            if (sensitivity == null)
            {
                return;
            }

            DataTable costDriverDataTable = new DataTable();

            foreach (var kvp in _reportConfiguration.CostDriverColumnToDataTypeDict)
            {
                costDriverDataTable.Columns.Add(kvp.Key, kvp.Value);
            }

            var dr = costDriverDataTable.NewRow();

            foreach (DataColumn dc in costDriverDataTable.Columns)
            {
                if (dc.ColumnName == NameDefinition.Name)
                {
                    dr[dc] = sensitivity.XAxisItemName;
                }
                else if (dc.ColumnName == NameDefinition.DefaultValue)
                {
                    dr[dc] = sensitivity.DefaultValue;
                }
                else if (dc.ColumnName == NameDefinition.Value)
                {
                    dr[dc] = sensitivity.CurrentValue.XAxisValue;
                }
                else if (dc.ColumnName == NameDefinition.Notes)
                {
                    dr[dc] = sensitivity.InputNotes;
                }
            }

            costDriverDataTable.Rows.Add(dr);

            InsertLine(document, "\n", Global.NormalStyle);
            InsertLine(document, NameDefinition.CostDrivers + "\n", Global.ParagraphHeaderStyle);

            TableConfiguration tableConfiguration = new TableConfiguration();
            tableConfiguration.Transpose = true;
            tableConfiguration.IsCostDrivers = true;
            WriteTable(document, costDriverDataTable, tableConfiguration);
        }

        /// <summary>
        /// Returns the rows whose Equation is neither DBNull nor an empty string, or null when none
        /// remain, because CopyToDataTable throws on an empty sequence.
        /// </summary>
        private DataTable GetNonEmptyEquationTable(DataTable dataTable)
        {
            //https://msdn.microsoft.com/en-us/library/bb670098(v=vs.110).aspx DBNull
            var nonEmptyEquationRows = dataTable.AsEnumerable().Where(r => r[NameDefinition.Equation] != DBNull.Value && r.Field<string>(NameDefinition.Equation) != "");

            if (nonEmptyEquationRows.Count() == 0)
            {
                return null;
            }

            return nonEmptyEquationRows.CopyToDataTable();
        }

        //create system CO to put the activities comes directly under program
        private DataRow CreateSystemCostObjectRow(DataTable dt)
        {
            // Creates a row with dt's schema holding id 0, the system cost object name, the
            // earliest start and latest end across dt, and 0 in every other double column; any
            // remaining column stays DBNull. The row is returned without being added to dt.
            var result = dt.NewRow();

            foreach (DataColumn dc in dt.Columns)
            {
                if (dc.ColumnName == NameDefinition.CostObjectID)
                {
                    result[dc] = "0";
                }
                else if (dc.ColumnName == NameDefinition.CostObjectName)
                {
                    result[dc] = _reportDataSource.SystemCostObjectName;
                }
                else if (dc.ColumnName == NameDefinition.StartDate)
                {
                    result[dc] = dt.Compute("Min([" + NameDefinition.StartDate + "])", string.Empty);
                }
                else if (dc.ColumnName == NameDefinition.EndDate)
                {
                    result[dc] = dt.Compute("Max([" + NameDefinition.EndDate + "])", string.Empty);
                }
                else if (dc.DataType == typeof(double))
                {
                    result[dc.ColumnName] = 0d;
                }
            }

            return result;
        }

        private void FillImage(Word.Document document, Word.Table table, TableConfiguration tableConfiguration, Dictionary<Tuple<int, int>, System.Drawing.Image> coordinatesToImageDict)
        {
            // Only transposed tables get images placed and sized here; for any other table the
            // method does nothing.
            if (tableConfiguration.Transpose)
            {
                // The printable width is the page width minus both margins. Example: a page 612
                // wide with margins of 72 leaves 468; a key column 100 wide leaves 368 for the
                // image, so a source image 736 wide and 400 high is scaled by 0.5 to 368 by 200.
                float pageWidth = PageWidth - LeftMargin - RightMargin;

                foreach (var coordinateToImage in coordinatesToImageDict)
                {
                    int imageRow = coordinateToImage.Key.Item1 + 1;
                    int imageCol = coordinateToImage.Key.Item2 + 1;

                    var image100 = coordinateToImage.Value;

                    //image->jpeg -> word

                    //note: create an image using the chart bytearray directly failed. (will lead to out of memeory exception)

                    string tempFilePath = System.IO.Path.GetTempPath() + string.Format("{0}{1}", Guid.NewGuid(), NameDefinition.ExtensionJPEG);
                    image100.Save(tempFilePath);

                    var inlineShape = table.Cell(imageRow, imageCol)
                        .Range.InlineShapes.AddPicture(tempFilePath, false, true);

                    // The width formula assumes a two-column table of keys and values, so any
                    // other column count throws with that count.
                    if (table.Columns.Count != 2)
                    {
                        throw new Exception(string.Format("{0}: {1}", NameDefinition.ErrorInvalidNumberOfTable, table.Columns.Count));
                    }

                    float keyColWidth = table.Columns[1].Width;

                    float wordImageWidth = pageWidth - keyColWidth;

                    float ratio = wordImageWidth / image100.Width;

                    inlineShape.Width = wordImageWidth;
                    // The same ratio is applied to the height as to the width, so the picture
                    // keeps its aspect ratio.
                    inlineShape.Height = image100.Height * ratio;

                    // The temporary file is deleted once Word has embedded the picture. AddPicture
                    // was told not to link to the file and to save the picture with the document.
                    File.Delete(tempFilePath);
                }
            }
        }

        /// <summary>
        /// Writes a numeric value into a Word cell and right-aligns it. Labor hours get two
        /// decimals, PercentageAssigned a percentage with two decimals, and anything else a whole
        /// number. The value must be a boxed double, or the cast throws. Output follows the current
        /// culture: 1234.567 prints as 1,234.57 with N2 and 1,235 with N0 in an English culture.
        /// </summary>
        private void SetCellValueWithFormat(Word.Table table, int row, int col, string columnName, Object value)
        {
            if (columnName == NameDefinition.GetItemWithUnit(NameDefinition.Labor, NameDefinition.Hours))
            {
                table.Cell(row, col).Range.Text = ((double)value).ToString("N2");
            }
            else if (columnName == NameDefinition.PercentageAssigned)
            {
                table.Cell(row, col).Range.Text = ((double)value).ToString("P2");
            }
            else
            {
                table.Cell(row, col).Range.Text = ((double)value).ToString("N0");
            }

            table.Cell(row, col).Range.ParagraphFormat.Alignment = Word.WdParagraphAlignment.wdAlignParagraphRight;
        }

        //https://docs.microsoft.com/en-us/dotnet/standard/base-types/standard-numeric-format-strings
        private string GetValueWithFormat(string columnName, object value, TableConfiguration tableConfiguration)
        {
            // The checks run in this order: historical data tables always use two decimals
            // whatever the column; CER and cost driver tables use R, which prints the shortest
            // text that parses back to the same double; only then does the column name decide. The
            // value must be a boxed double.
            if (tableConfiguration.IsHistoricalDataTable)
            {
                return ((double)value).ToString("N2");
            }

            if (tableConfiguration.IsCERData || tableConfiguration.IsCostDrivers)
            {
                return ((double)value).ToString("R");
            }

            // Labor hours and any column whose name starts with the calculated prefix get two
            // decimals. Percentage columns get P2, so 0.256 prints as 25.60 % in an English
            // culture. Every other column is rounded to a whole number.
            if (columnName == NameDefinition.GetItemWithUnit(NameDefinition.Labor, NameDefinition.Hours) || columnName.StartsWith(NameDefinition.Calculated))
            {
                return ((double)value).ToString("N2");
            }
            else if (columnName == NameDefinition.PercentageAssigned || columnName == NameDefinition.PercentageOfTotal)
            {
                return ((double)value).ToString("P2");
            }
            else
            {
                return ((double)value).ToString("N0");
            }
        }

        /// <summary>
        /// Replaces line breaks and tabs in a cell value with marker strings, and records the
        /// zero-based cell position so UpdateTableValues can put the characters back once the cell
        /// has been written. Carriage return plus line feed is replaced first; replacing a lone
        /// line feed first would leave stray carriage returns behind.
        /// </summary>
        private string AdjustStringValue(string stringValue, int row, int col, HashSet<Tuple<int, int>> newLineHashSet, HashSet<Tuple<int, int>> tabHashSet)
        {
            string resultValue = stringValue;

            if (resultValue.Contains("\r\n"))
            {
                var pos = new Tuple<int, int>(row, col);
                newLineHashSet.Add(pos);
                resultValue = resultValue.Replace("\r\n", NameDefinition.ReplaceStringNewline2);
            }

            // This catches the line feeds left after the pairs above were replaced. A position
            // holding both kinds of break is recorded once, because the set ignores duplicates.
            if (resultValue.Contains("\n"))
            {
                var pos = new Tuple<int, int>(row, col);
                newLineHashSet.Add(pos);
                resultValue = resultValue.Replace("\n", NameDefinition.ReplaceStringNewline);
            }

            if (resultValue.Contains("\t"))
            {
                var pos = new Tuple<int, int>(row, col);
                tabHashSet.Add(pos);
                resultValue = resultValue.Replace("\t", NameDefinition.ReplaceStringTab);
            }
            return resultValue;
        }

        /// <summary>
        /// Word bookmark names accept only letters, digits and underscores, so dots become
        /// underscores: 1.2.3 becomes 1_2_3. Null or empty input is returned unchanged.
        /// </summary>
        private string GetValidBookmarkName(string bookmarkName)
        {
            if (string.IsNullOrEmpty(bookmarkName))
            {
                return bookmarkName;
            }

            return bookmarkName.Replace(".", "_");
        }

        /// <summary>
        /// Text of a Word cell range ends with a carriage return followed by the bell character,
        /// which together form the end-of-cell marker. Removing them lets an empty cell compare
        /// equal to an empty string.
        /// </summary>
        private string GetStripCellText(string text)
        {
            //https://stackoverflow.com/questions/36063107/multiple-blank-lines-when-inserting-tables-with-text-to-word-document
            return text.Replace("\r\u0007", "");
        }

        #region document change

        /// <summary>
        /// Runs on the empty document before any content is inserted, through the active window's
        /// selection.
        /// </summary>
        private void PreDocumentFormatAdjust(Word.Document document)
        {
            SetParagraphLineSpacing(document);
        }

        /// <summary>
        /// Updates the table of contents first and then adds the page-number footer; both need all
        /// content to be written already.
        /// </summary>
        private void PostDocumentFormatAdjust(Word.Document document)
        {
            UpdateTableOfContents(document);
            AddPageNumbers(document);
        }

        /// <summary>
        /// Updates only the first table of contents. The collection is one-based and throws if the
        /// document has none.
        /// </summary>
        private void UpdateTableOfContents(Word.Document document)
        {
            document.TablesOfContents[1].Update();
        }

        //https://msdn.microsoft.com/en-us/library/office/ff835817.aspx?f=255&MSPPError=-2147217396
        private void AddPageNumbers(Word.Document document)
        {
            //https://social.msdn.microsoft.com/Forums/vstudio/en-US/16759056-f620-4cf6-accf-b4524921b861/inserting-page-x-of-y-page-field-in-a-word-document
            var mis = System.Reflection.Missing.Value;
            //https://social.msdn.microsoft.com/Forums/en-US/a2257ce7-c959-4c5a-97b6-055c4c331b00/insert-page-number-in-word-in-format-page-x-of-y-using-c?forum=vsto
            var activeWindow = document.Application.ActiveWindow;
            // The footer of the page at the current selection is edited through the selection, so
            // the view switches there first. The footer then receives the page label, a PAGE
            // field, the of label and a NUMPAGES field in that order; with labels Page and of it
            // reads Page 3 of 12.
            activeWindow.ActivePane.View.SeekView = Word.WdSeekView.wdSeekCurrentPageFooter;
            //Set footer alignment
            activeWindow.ActivePane.Selection.Paragraphs.Alignment = Word.WdParagraphAlignment.wdAlignParagraphRight;
            //Set footer text
            activeWindow.Selection.TypeText(NameDefinition.Page + " ");

            //add page wdResetPage number
            //https://msdn.microsoft.com/en-us/vba/word-vba/articles/wdfieldtype-enumeration-word
            object oField = Word.WdFieldType.wdFieldPage;
            activeWindow.Selection.Fields.Add(activeWindow.Selection.Range, ref oField, ref mis, ref mis);

            activeWindow.Selection.TypeText(" " + NameDefinition.Of + " ");

            object of2 = Word.WdFieldType.wdFieldNumPages;
            activeWindow.Selection.Fields.Add(activeWindow.Selection.Range, ref of2, ref mis, ref mis);
        }

        /// <summary>
        /// Sets single line spacing and no space after paragraphs on the active window's selection,
        /// which in the new empty document is the only paragraph.
        /// </summary>
        private void SetParagraphLineSpacing(Word.Document document)
        {
            document.Application.ActiveWindow.Selection.ParagraphFormat.LineSpacingRule = Word.WdLineSpacing.wdLineSpaceSingle;
            document.Application.ActiveWindow.Selection.ParagraphFormat.SpaceAfter = 0;
        }

        #endregion


        #endregion
    }
}
