/*
 * Reads SSDS hardware and software data sheets in the active Excel workbook into plain objects and
 * string-only DataTables, and checks the sheets before anything is read. Callers first run
 * ValidDataSheetHardware or ValidDataSheetSoftware, which check fixed label cells and then return
 * the first data row and the row count. Those two values are then passed to GetExcelTable or
 * GetExcelTableSoftware. ValidMappingTable finds a mapping sheet, or imports one from another
 * file, and builds a WBS-keyed lookup. Failures are caught where they occur and shown to the user
 * in a message box, so most methods return defaults instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Office.Interop.Excel;
using DataTable = System.Data.DataTable;

namespace SSDSAddIn
{
  public static class Utils
  {
    /// <summary>
    /// Reads header fields from fixed cells (B2, B4, I2, G4, W2, W4) as their displayed Text. If a
    /// read throws, fields already set keep their values, the rest stay at defaults, and the object
    /// is still returned.
    /// </summary>
    public static TopLevelData GetTopLevelData(Worksheet ws)
    {
      string errMsg = "GetTopLevelData Error!";
      TopLevelData tld = new TopLevelData();

      try
      {
        tld.Preparer = ws.Cells[2, 2].Text;
        tld.WbsNo = ws.Cells[4, 2].Text;
        tld.Phone = ws.Cells[2, 9].Text;
        tld.Subsystem = ws.Cells[4, 7].Text;
        tld.DateCell = ws.Cells[2, 23].Text;
        tld.VersionCell = ws.Cells[4, 23].Text;
      }
      catch (Exception ex)
      {
        DisplayCatchMessage(errMsg, ex.Message);
      }

      return tld;
    }

    /// <summary>
    /// Same pattern as GetTopLevelData, reading C2 to C7 and G2 to G5 of the software layout.
    /// </summary>
    public static TopLevelDataSoftware GetTopLevelDataSoftware(Worksheet ws)
    {
      string errMsg = "GetTopLevelData Error!";
      TopLevelDataSoftware tlds = new TopLevelDataSoftware();

      try
      {
        tlds.Preparer = ws.Cells[2, 3].Text;
        tlds.SecurePhone = ws.Cells[3, 3].Text;
        tlds.Email = ws.Cells[4, 3].Text;
        tlds.Company = ws.Cells[5, 3].Text;
        tlds.Date = ws.Cells[6, 3].Text;
        tlds.Site = ws.Cells[7, 3].Text;
        tlds.BaseLineA = ws.Cells[2, 7].Text;
        tlds.BaseLineB = ws.Cells[3, 7].Text;
        tlds.BaseLineADate = ws.Cells[4, 7].Text;
        tlds.BaseLineBDate = ws.Cells[5, 7].Text;
      }
      catch (Exception ex)
      {
        DisplayCatchMessage(errMsg, ex.Message);
      }

      return tlds;
    }

    /// <summary>
    /// Builds a table of string columns and copies each sheet row into it as displayed text.
    /// startRow and numRows are meant to come from ValidDataSheetHardware.
    /// </summary>
    public static DataTable GetExcelTable(Worksheet ws, int startRow, int numRows)
    {
      string errMsg = "GetExcelTable Error!";
      DataTable dt = new DataTable();

      try
      {
        dt.Columns.Add("WBS NO", typeof(string));
        dt.Columns.Add("UNIT DESC", typeof(string));
        dt.Columns.Add("UNIT WT (BASIC)", typeof(string));
        dt.Columns.Add("UNIT WT (%MGA)", typeof(string));
        dt.Columns.Add("UNIT WT PRED", typeof(string));
        dt.Columns.Add("NO PER SYS", typeof(string));
        dt.Columns.Add("WT PER SYS", typeof(string));
        dt.Columns.Add("NO PRODUCED E", typeof(string));
        dt.Columns.Add("NO PRODUCED TQ", typeof(string));
        dt.Columns.Add("NO PRODUCED PQ", typeof(string));
        dt.Columns.Add("NO PRODUCED F", typeof(string));
        dt.Columns.Add("NO PRODUCED S", typeof(string));
        dt.Columns.Add("NO PRODUCED R", typeof(string));
        dt.Columns.Add("PCT UNIQUE DESIGN", typeof(string));
        dt.Columns.Add("PCT NEW DESIGN", typeof(string));
        dt.Columns.Add("PCT SUBCON 1ST", typeof(string));
        dt.Columns.Add("PCT SUBCON 2ND", typeof(string));
        dt.Columns.Add("COST NR", typeof(string));
        dt.Columns.Add("COST REC", typeof(string));
        dt.Columns.Add("COST TOTAL", typeof(string));
        dt.Columns.Add("COST T1", typeof(string));
        dt.Columns.Add("COMMENTS", typeof(string));
        dt.Columns.Add("SUPPORT HARDWARE UNITS", typeof(string));
        dt.Columns.Add("SUPPORT UNIQUE DESIGN", typeof(string));
        dt.Columns.Add("SUPPORT PCT NEW DESIGN", typeof(string));
        dt.Columns.Add("SUPPORT DEV PRO DIFFICULTY", typeof(string));
        dt.Columns.Add("SUPPORT TESTS PERF", typeof(string));

        // With startRow 11 and numRows 3, sheet rows 11, 12 and 13 are read. If a read fails, the
        // rows added so far are still returned.
        for (int r = startRow; r < (startRow + numRows); r++)
        {
          object[] dr = new object[Constants.NUMBER_XL_COLS];

          for (int c = 0; c < Constants.NUMBER_XL_COLS; c++)
          {
            // Array index c reads sheet column c + 1, so index 0 comes from column A.
            dr[c] = ws.Cells[r, (c + 1)].Text;
          }

          dt.Rows.Add(dr);
        }
      }
      catch (Exception ex)
      {
        DisplayCatchMessage(errMsg, ex.Message);
      }

      return dt;
    }

    /// <summary>
    /// Like GetExcelTable, but the data starts in column B and the first table row is a marker row
    /// rather than sheet data.
    /// </summary>
    public static DataTable GetExcelTableSoftware(Worksheet ws, int startRow, int numRows)
    {
      string errMsg = "GetExcelTable Error!";
      DataTable dt = new DataTable();

      try
      {
        dt.Columns.Add("WBS NO", typeof(string));
        dt.Columns.Add("ITEM ID", typeof(string));
        dt.Columns.Add("CSCI DESCRIPTION", typeof(string));
        dt.Columns.Add("LOGICAL SLOC", typeof(string));
        dt.Columns.Add("SOURCE LANGUAGE", typeof(string));
        dt.Columns.Add("UNIQUE SLOC", typeof(string));
        dt.Columns.Add("AUTO GEN SLOC", typeof(string));
        dt.Columns.Add("UN-MODIFIED SLOC", typeof(string));
        dt.Columns.Add("MODIFIED SLOC", typeof(string));
        dt.Columns.Add("DELETED SLOC", typeof(string));
        dt.Columns.Add("%RD", typeof(string));
        dt.Columns.Add("%RI", typeof(string));
        dt.Columns.Add("%RT", typeof(string));
        dt.Columns.Add("ESLOC", typeof(string));
        dt.Columns.Add("CSCI TEST", typeof(string));
        dt.Columns.Add("SOURCE OF S/W", typeof(string));
        dt.Columns.Add("CONTR", typeof(string));
        dt.Columns.Add("1ST TIER", typeof(string));
        dt.Columns.Add("1ST TIER CONTR", typeof(string));
        dt.Columns.Add("2ND TIER", typeof(string));
        dt.Columns.Add("2ND TIER CONTR", typeof(string));
        dt.Columns.Add("COMMENTS", typeof(string));

        // Marker row: the sheet name goes at index 2 (CSCI DESCRIPTION) and every other cell is an
        // empty string. The data rows follow it.
        object[] dr = new object[Constants.NUMBER_XL_COLS_SOFTWARE];
        for (int i = 0; i < Constants.NUMBER_XL_COLS_SOFTWARE; i++)
          dr[i] = (i == 2) ? ws.Name : "";
        dt.Rows.Add(dr);

        for (int r = startRow; r < (startRow + numRows); r++)
        {
          object[] drv = new object[Constants.NUMBER_XL_COLS_SOFTWARE];
          // Sheet column is c + 2 + extraCol. Index 0 reads column B and index 20 reads column V
          // (22). From index 21 (COMMENTS) on, 3 more columns are added, so index 21 reads column
          // Z (26) and columns W to Y are skipped.
          int extraCol = 0;

          for (int c = 0; c < Constants.NUMBER_XL_COLS_SOFTWARE; c++)
          {
            if (c == 21) extraCol = 3;
            drv[c] = ws.Cells[r, c + 2 + extraCol].Text;
          }

          dt.Rows.Add(drv);
        }
      }
      catch (Exception ex)
      {
        DisplayCatchMessage(errMsg, ex.Message);
      }

      return dt;
    }

    /// <summary>
    /// Parses with the current culture. On failure d is 0.0 and the method returns false, so
    /// callers can use d either way.
    /// </summary>
    public static bool GetAsDouble(string s, out double d)
    {
      d = 0.0;
      if (double.TryParse(s, out d)) return true;
      d = 0.0;
      return false;
    }

    /// <summary>
    /// The message shows errMsg, then a blank line, then the exception text in square brackets.
    /// </summary>
    public static void DisplayCatchMessage(string errMsg, string exMessage)
    {
      _ = MessageBox.Show(string.Format("{0}{1}{2}[{3}]", errMsg, Environment.NewLine, Environment.NewLine, exMessage), "SSDS to TruePlanner Add-In", MessageBoxButtons.OK, MessageBoxIcon.Error);
    }

    public static void DisplayErrorMessage(string errMsg)
    {
      _ = MessageBox.Show(string.Format("{0}{1}{2}", "ERROR!", Environment.NewLine, errMsg), "SSDS to TruePlanner Add-In", MessageBoxButtons.OK, MessageBoxIcon.Error);
    }

    public static void DisplayInfoMessage(string theMsg)
    {
      _ = MessageBox.Show(string.Format("{0}{1}{2}{3}", "NOTE!", Environment.NewLine, Environment.NewLine, theMsg), "SSDS to TruePlanner Add-In", MessageBoxButtons.OK, MessageBoxIcon.Information);
    }

    /// <summary>
    /// Works in two phases, and each failure shows its own message so the caller only checks the
    /// result. The first phase checks the layout. If it fails, the method returns false and both
    /// out values stay 0.
    /// </summary>
    public static bool ValidDataSheetHardware(Worksheet thisWS, out int startRow, out int numRows)
    {
      string errMsg = "ValidDataSheet Error!";
      bool topLevel = false;
      bool colNames = false;
      bool valid = false;

      startRow = 0;
      numRows = 0;

      try
      {
        // Exact matches on the displayed text of label cells identify the hardware template. Any
        // label that differs, even in case, rejects the sheet.
        if (thisWS.get_Range("A2").Text == "PREPARER:" && thisWS.get_Range("A4").Text == "WBS NO:" && thisWS.get_Range("B6").Text == "UNIT DESCRIPTION" && thisWS.get_Range("C10").Text == "BASIC" && thisWS.get_Range("D10").Text == "% MGA" && thisWS.get_Range("E10").Text == "PRED" && thisWS.get_Range("W9").Text == "HARDWARE UNITS") topLevel = true;

        if (topLevel)
        {
          // Beyond the labels, preparer (B2), WBS (B4) and the first row's A11 and B11 must hold
          // values.
          if ((thisWS.Range["B2"].Value2 != null) && (thisWS.Range["B4"].Value2 != null) && (thisWS.Range["A11"].Value2 != null) && (thisWS.Range["B11"].Value2 != null)) colNames = true;
        }

        valid = topLevel && colNames;
      }
      catch (Exception ex)
      {
        DisplayCatchMessage(errMsg, ex.Message);
        valid = false;
      }

      if (!valid)
      {
        DisplayErrorMessage("The active sheet [" + thisWS.Name + "] is not a valid SSDS data sheet for Hardware!");
        return false;
      }

      try
      {
        startRow = GetStartRow(thisWS);
        // Example: a start row of 11 and a last filled column A row of 25 give 15 rows.
        // GetStartRow returns 0 when nothing is found, and the range check below catches that. In
        // that case the out values are still set, but the method returns false.
        numRows = GetLastRow(thisWS) - startRow + 1;
        if (startRow < Constants.XL_FIRST_POSSIBLE_CO_ROW || numRows < 1)
        {
          DisplayErrorMessage("The active sheet [" + thisWS.Name + "] is has no valid cost objects!");
          valid = false;
        }
      }
      catch (Exception ex)
      {
        DisplayCatchMessage(errMsg, ex.Message);
        valid = false;
      }

      return valid;
    }

    /// <summary>
    /// Same two-phase check as ValidDataSheetHardware, using the software template's labels and key
    /// column B.
    /// </summary>
    public static bool ValidDataSheetSoftware(Worksheet thisWS, out int startRow, out int numRows)
    {
      string errMsg = "ValidDataSheet Error!";
      bool topLevel = false;
      bool colNames = false;
      bool valid = false;

      startRow = 0;
      numRows = 0;

      try
      {
        // The comparison for G19 includes the trailing space in "UNIQUE ", so the label cell must
        // hold that exact text.
        if (thisWS.get_Range("B2").Text == "Preparer:" && thisWS.get_Range("B5").Text == "Company:" && thisWS.get_Range("B8").Text == "Instructions:" && thisWS.get_Range("B19").Text == "WBS" && thisWS.get_Range("D20").Text == "Description" && thisWS.get_Range("F19").Text == "LANGUAGE" && thisWS.get_Range("G19").Text == "UNIQUE " && thisWS.get_Range("L19").Text == "%RD") topLevel = true;

        if (topLevel)
        {
          if ((thisWS.Range["C2"].Value2 != null) && (thisWS.Range["C5"].Value2 != null) && (thisWS.Range["B21"].Value2 != null) && (thisWS.Range["D21"].Value2 != null) && (thisWS.Range["G21"].Value2 != null)) colNames = true;
        }

        valid = topLevel && colNames;
      }
      catch (Exception ex)
      {
        DisplayCatchMessage(errMsg, ex.Message);
        valid = false;
      }

      if (!valid)
      {
        DisplayErrorMessage("The sheet [" + thisWS.Name + "] is not a valid SSDS data sheet for Software.");
        return false;
      }

      try
      {
        startRow = GetStartRowSoftware(thisWS);
        numRows = GetLastRowSoftware(thisWS) - startRow + 1;
        if (startRow < Constants.XL_FIRST_POSSIBLE_CO_ROW_SOFTWARE || numRows < 1)
        {
          DisplayErrorMessage("The sheet [" + thisWS.Name + "] has no valid cost objects!");
          valid = false;
        }
      }
      catch (Exception ex)
      {
        DisplayCatchMessage(errMsg, ex.Message);
        valid = false;
      }

      return valid;
    }

    /// <summary>
    /// Finds the sheet tagged with the mapping-rule custom property, or, when none exists, copies
    /// the first sheet of a chosen mapping file in after thisWS. Fills eqMap keyed by unpadded WBS
    /// number. Returns false on cancel, on a name clash, when no row qualifies, or when a row fails
    /// (such as a WBS number given twice).
    /// </summary>
    public static bool ValidMappingTable(Worksheet thisWS, out SortedDictionary<string, EquipTypeParms> eqMap)
    {
      string errMsg = "ValidMappingTable Error!";
      bool valid = true;

      eqMap = new SortedDictionary<string, EquipTypeParms>();

      try
      {
        // A sheet tagged with the mapping-rule property is reused as is, so the file dialog
        // appears only when no tagged sheet exists.
        Worksheet mapTab = GetWorksheetWithCustomProperty(Constants.CUSTOMPROPERTY_MAPPINGRULE);
        if (mapTab == null)
        {
          OpenFileDialog openFileDialog1 = new OpenFileDialog
          {
            Filter = "Excel File (*.xlsx)|*.xlsx",
            FilterIndex = 1,
            CheckPathExists = true,
            AddExtension = true,
            Title = "Please select the mapping rule file.",
            ValidateNames = true
          };

          if (openFileDialog1.ShowDialog() == DialogResult.OK)
          {
            // The names are taken before Workbooks.Open, because opening a workbook makes it the
            // active one, and GetWorksheetNames reads the active workbook.
            List<string> preMapSheets = GetWorksheetNames();
            Microsoft.Office.Interop.Excel.Application excelApp = new Microsoft.Office.Interop.Excel.Application();
            Microsoft.Office.Interop.Excel.Workbook mapBook = thisWS.Application.Workbooks.Open(openFileDialog1.FileName);
            Worksheet originalSheet = null;

            if (mapBook.Worksheets.Count == 0)
            {
              DisplayErrorMessage("Can't find the mapping tab in mapping rule file!");
              return false;
            }

            originalSheet = mapBook.Worksheets[1];
            string mappingSheetName = originalSheet.Name;
            // The copy keeps its source name, and it is later found by that name. A sheet of the
            // same name would cause a clash, so the import stops and the user is asked to rename
            // the sheet.
            if (preMapSheets.Contains(mappingSheetName))
            {
              DisplayErrorMessage("Can't copy the mapping rule worksheet \"" + mappingSheetName + "\" into current excel file because it already exists. Please rename it before proceed!");
              return false;
            }

            // Passing thisWS as the After argument puts the copy directly after the data sheet.
            originalSheet.Copy(Type.Missing, thisWS);
            mapBook.Close();
            excelApp.Quit();

            mapTab = GetWorksheet(mappingSheetName);

            // Tagging the copy lets later calls find it through GetWorksheetWithCustomProperty
            // without asking for the file again.
            if (!HasCustomProperty(mapTab, Constants.CUSTOMPROPERTY_MAPPINGRULE))
            {
              _ = mapTab.CustomProperties.Add(Constants.CUSTOMPROPERTY_MAPPINGRULE, null);
            }

            // Protects the imported sheet without a password, then makes the data sheet active
            // again.
            mapTab.Protect();
            thisWS.Activate();
          }
          else
          {
            return false;
          }
        }

        // Row 1 is treated as a header. Columns are A = WBS, C = operating environment, D =
        // function and E = type. Column B is not read.
        int startRow = 2;
        int endRow = mapTab.UsedRange.Rows.Count;

        for (int row = startRow; row <= endRow; row++)
        {
          // The lowercase text member is resolved at run time on the dynamic cell object.
          string wbs = mapTab.Cells[row, 1].text;
          string altText = mapTab.Cells[row, 3].text;
          string oldText = mapTab.Cells[row, 4].text;
          string tpText = mapTab.Cells[row, 5].text;
          // A row is kept only when both D and E have text. Rows without them, including blank
          // rows inside the used range, are skipped without a message.
          if (!string.IsNullOrEmpty(oldText) && !string.IsNullOrEmpty(tpText))
          {
            EquipTypeParms eqp = new EquipTypeParms { equipOpEnv = altText, equipFunction = oldText, equipType = tpText };
            // Keys are unpadded, so "01.002" and "1.2" map to the same entry. A second row for the
            // same key makes SortedDictionary.Add throw, which lands in the catch below and
            // returns false.
            wbs = Utils.UnpadWbs(wbs);
            eqMap.Add(wbs, eqp);
          }
        }

        if (eqMap.Count == 0)
        {
          DisplayErrorMessage("The mapping tab \"" + mapTab.Name + "\" has no valid data!");
          return false;
        }
      }
      catch (Exception ex)
      {
        DisplayCatchMessage(errMsg, ex.Message);
        valid = false;
      }

      return valid;
    }

    /// <summary>
    /// Suggests a file name built from name, and returns the chosen path or an empty string on
    /// cancel or error.
    /// </summary>
    public static string GetFileNameForSave(string name)
    {
      string errMsg = "GetFileNameForSave Error!";
      string fileName = string.Empty;

      try
      {
        string newName = name;
        // Example: " My Project.xlsx" becomes "MyProject". ".xlsx" is removed wherever it appears,
        // not only at the end.
        newName = newName.Trim().Replace(".xlsx", string.Empty);
        newName = newName.Replace(" ", string.Empty);

        string activeWbPath = Globals.ThisAddIn.Application.ActiveWorkbook.Path;

        SaveFileDialog saveFileDialog1 = new SaveFileDialog
        {
          InitialDirectory = activeWbPath + '\\',
          Filter = "TruePlanning (*.tpprj)|*.tpprj",
          FilterIndex = 1,
          FileName = newName,
          CheckPathExists = true,
          AddExtension = true,
          CreatePrompt = false,
          OverwritePrompt = true,
          Title = "TruePlanner File Create/Overwrite",
          ValidateNames = true
        };

        if (saveFileDialog1.ShowDialog() == DialogResult.OK)
        {
          fileName = saveFileDialog1.FileName;
        }
        else
        {
          fileName = string.Empty;
        }
      }
      catch (Exception ex)
      {
        DisplayCatchMessage(errMsg, ex.Message);
      }

      return fileName;
    }

    /// <summary>
    /// Strips leading zeros from each dot-separated part: "01.002.10" becomes "1.2.10". A part that
    /// is all zeros, such as "00", becomes empty, so "00.1" becomes ".1". A null input throws.
    /// </summary>
    public static string UnpadWbs(string wbsPadded)
    {
      string wbs = wbsPadded.Trim();
      return string.Join(".", wbs.Split('.').Select(x => x.TrimStart('0')));
    }

    /// <summary>
    /// Returns the first row, from XL_FIRST_POSSIBLE_CO_ROW through row 110, whose column A holds a
    /// value, or 0 if none does.
    /// </summary>
    private static int GetStartRow(Worksheet thisWS)
    {
      int startRow = 0;

      for (int i = Constants.XL_FIRST_POSSIBLE_CO_ROW; i < 111; i++)
      {
        if (thisWS.Cells[i, 1].value2 != null)
        {
          startRow = i;
          break;
        }
      }

      return startRow;
    }

    /// <summary>
    /// Same search as GetStartRow, but in column B and up to row 120.
    /// </summary>
    private static int GetStartRowSoftware(Worksheet thisWS)
    {
      int startRow = 0;

      for (int i = Constants.XL_FIRST_POSSIBLE_CO_ROW_SOFTWARE; i < 121; i++)
      {
        if (thisWS.Cells[i, 2].value2 != null)
        {
          startRow = i;
          break;
        }
      }

      return startRow;
    }

    /// <summary>
    /// Moves up from the sheet's last row, like Ctrl+Up, to the last filled cell in column A. An
    /// empty column gives row 1.
    /// </summary>
    private static int GetLastRow(Worksheet thisWS)
    {
      int lastRow = thisWS.Rows.Count;

      lastRow = thisWS.Cells[lastRow, 1].End(XlDirection.xlUp).Row;

      return lastRow;
    }

    private static int GetLastRowSoftware(Worksheet thisWS)
    {
      int lastRow = thisWS.Rows.Count;

      lastRow = thisWS.Cells[lastRow, 2].End(XlDirection.xlUp).Row;

      return lastRow;
    }

    /// <summary>
    /// Matches names after trimming and upper-casing, so "map " finds "MAP". Returns null for an
    /// empty name or no match. A null name throws inside the try and also gives null after a
    /// message.
    /// </summary>
    private static Worksheet GetWorksheet(string name)
    {
      string errMsg = "GetWorksheet Error!";
      Worksheet theWS = null;

      try
      {
        name = name.Trim().ToUpper();
        if (string.IsNullOrEmpty(name)) return theWS;

        foreach (Worksheet item in Globals.ThisAddIn.Application.ActiveWorkbook.Worksheets)
        {
          if (item.Name.Trim().ToUpper() == name)
          {
            theWS = item;
            break;
          }
        }
      }
      catch (Exception ex)
      {
        DisplayCatchMessage(errMsg, ex.Message);
      }

      return theWS;
    }

    /// <summary>
    /// Returns the first sheet in the active workbook's order that carries the property, or null.
    /// </summary>
    private static Worksheet GetWorksheetWithCustomProperty(string customPropertyName)
    {
      string errMsg = "GetWorksheet Error!";
      Worksheet theWS = null;

      try
      {
        if (string.IsNullOrEmpty(customPropertyName)) return theWS;

        foreach (Worksheet item in Globals.ThisAddIn.Application.ActiveWorkbook.Worksheets)
        {
          if (HasCustomProperty(item, customPropertyName))
          {
            theWS = item;
            break;
          }
        }
      }
      catch (Exception ex)
      {
        DisplayCatchMessage(errMsg, ex.Message);
      }

      return theWS;
    }

    private static List<string> GetWorksheetNames()
    {
      string errMsg = "GetWorksheet Error!";
      List<string> retNames = new List<string>();

      try
      {
        foreach (Worksheet item in Globals.ThisAddIn.Application.ActiveWorkbook.Worksheets)
        {
          retNames.Add(item.Name);
        }
      }
      catch (Exception ex)
      {
        DisplayCatchMessage(errMsg, ex.Message);
      }

      return retNames;
    }

    /// <summary>
    /// The CustomProperties collection is 1-based. The name check is a case-sensitive
    /// string.Compare.
    /// </summary>
    private static bool HasCustomProperty(Worksheet worksheet, string customPropertyName)
    {
      for (int i = 1; i <= worksheet.CustomProperties.Count; i++)
      {
        if (string.Compare(worksheet.CustomProperties[i].Name, customPropertyName) == 0)
        {
          return true;
        }
      }

      return false;
    }
  }
}
