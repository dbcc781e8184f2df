/*
 * Turns sheet grids into named groups of input values and writes such values back into a grid.
 * ParseTPWizard reads a header row of input-set names, each owning four columns (value, unit, unit
 * list, selection list), and builds one TPWizard per data row that has any value. BuildUpdateGrid
 * reads a second layout, set names in column 0 with name/value/unit rows beneath, and copies
 * matching values and units into the current grid by row name and column header. CO2S supplies
 * most cell reads, giving an empty string for missing or empty cells.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace TruePlanningXLDomain
{
    public class TPWizard
    {
        public TPWizard()
        {
            myInputs = new List<TPWizardInputs>();
        }

        public string Name { get; set; }
        public List<TPWizardInputs> myInputs;

        /// <summary>
        /// Returns wizards keyed by their source row index, so the sorted list keeps sheet order;
        /// rows whose value cells are all empty produce no entry.
        /// </summary>
        public static SortedList<int, TPWizard> ParseTPWizard(ExcelData inData)
        {
            //Get a list of names for each input set.
            SortedList<int, string> nameList = new SortedList<int, string>();
            // Each input set spans four columns; adding offset plus the loop's own increment moves
            // from a name at column 2 to the next candidate at column 6.
            int offset = 3;
            int row = 1;
            object[,] oa = inData.Data;
            int col;
            // Header names come from row 1 starting at column 2, and the scan stops before index
            // ColCnt.
            for (col = 2; col < inData.ColCnt; col++)
            {
                if ((oa[row, col] != null) && (string.IsNullOrEmpty(oa[row, col].ToString()) != true))
                {
                    // The key is the set's first column, which later serves as that set's value
                    // column.
                    nameList.Add(col, oa[row, col].ToString());
                    col = col + offset;
                }
            }
            SortedList<int, TPWizard> tpWizard = new SortedList<int, TPWizard>();

            col = 1;
            // Data rows start at index 2, and column 1 must hold the row's name or the row is
            // skipped.
            for (int i = 2; i < inData.RowCnt; i++)
            {
                if ((oa[i, col] != null) && (string.IsNullOrEmpty(oa[i, col].ToString()) != true))
                {
                    string temp = oa[i, col].ToString();
                    foreach (KeyValuePair<int, string> name in nameList)
                    {
                        int key = name.Key;
                        // An input is recorded only when its value cell is filled; an empty value
                        // drops its unit, unit list and selections too.
                        if ((oa[i, key] != null) && (string.IsNullOrEmpty(oa[i, key].ToString()) != true))
                        {
                            // The wizard is created on the row's first filled value, so its Name
                            // is set once and later sets append to the same myInputs.
                            if (tpWizard.Keys.Contains(i) != true)
                            {
                                TPWizard t = new TPWizard();
                                t.Name = temp;
                                tpWizard.Add(i, t);
                            }

                            TPWizard tp = tpWizard[i];
                            // Reading key+1 to key+3 through CO2S gives empty strings past the
                            // array's edge instead of throwing.
                            string v = CO2S(oa, i, key);
                            string u = CO2S(oa, i, key + 1);
                            string unlist = CO2S(oa, i, key + 2);
                            string sels = CO2S(oa, i, key + 3);

                            TPWizardInputs tpw = new TPWizardInputs();
                            tpw.Name = name.Value;
                            tpw.Value = v;
                            tpw.Unit = u;
                            tpw.SetUnitList(unlist);
                            tpw.SetSelectionList(sels);

                            tp.myInputs.Add(tpw);

                        }

                    }
                }

            }

            return tpWizard;
        }

        /// <summary>
        /// Fills the grid from curTPData.Data in place from inExcel: values and units for each
        /// named row go under the column whose row-1 header equals the input name.
        /// </summary>
        public static void BuildUpdateGrid(ExcelData inExcel, ref ExcelData curTPData)
        {
            object[,] ea = inExcel.Data;
            int nameCol = 0;
            SortedList<int, TPWizard> tpWiz = new SortedList<int, TPWizard>();
            // Rows from index 2 with a non-empty column-0 cell each start a set keyed by that row,
            // so the same name on two rows gives two sets.
            for (int i = 2; i < inExcel.RowCnt; i++)
            {
                string name = CO2S(ea, i, nameCol);

                if (string.IsNullOrEmpty(name) == false)
                {
                    TPWizard tpw = new TPWizard();
                    tpw.Name = name;
                    tpWiz.Add(i, tpw);
                }
            }

            foreach (KeyValuePair<int, TPWizard> tp in tpWiz)
            {
                // Reading starts one row below the set name, so input cells on the name row itself
                // are not read, and stops at the next set's name. Column 1 holds the input name, column 2 the value, column 3 the
                // unit.
                for (int i = tp.Key + 1; i < inExcel.RowCnt; i++)
                {
                    if (string.IsNullOrWhiteSpace(CO2S(ea, i, nameCol)) == false)
                    {
                        break;
                    }
                    string inName = CO2S(ea, i, nameCol + 1);
                    string val = CO2S(ea, i, nameCol + 2);
                    string unit = CO2S(ea, i, nameCol + 3);
                    // Rows with an empty input name are skipped but don't end the set.
                    if (string.IsNullOrEmpty(inName) == false)
                    {
                        TPWizardInputs temp = new TPWizardInputs();
                        temp.Name = inName;
                        temp.Value = val;
                        temp.Unit = unit;
                        tp.Value.myInputs.Add(temp);
                    }
                }
            }

            // The current grid uses a different layout: names in column 1, input headers in row 1
            // from column 2, each input taking four columns of which the first two receive value
            // and unit.
            int curTPNameCol = 1;
            int curTPColStart = 1;
            int curTPOffset = 3;
            object[,] curTP = curTPData.Data;
            for (int i = 2; i < curTPData.RowCnt; i++)
            {
                string name = CO2S(curTP, i, curTPNameCol);
                if (string.IsNullOrEmpty(name) != true)
                {
                    foreach (KeyValuePair<int, TPWizard> tp in tpWiz)
                    {
                        // Every set whose name matches is applied in sheet-row order, so when two
                        // sets share a name and an input, the later row's value wins.
                        if (tp.Value.Name == name)
                        {
                            for (int j = 2; j < curTPData.ColCnt; j++)
                            {
                                // curTPColStart serves as the row index here, so headers come from
                                // row 1.
                                string inName = CO2S(curTP, curTPColStart, j);
                                if (string.IsNullOrEmpty(inName) == true)
                                {
                                    // An empty header still skips four columns: empty at column 2
                                    // moves the scan to column 6.
                                    j = j + curTPOffset;
                                }
                                else
                                {
                                    // Only the first input with the header's name is used; a
                                    // header with no match leaves the cells untouched.
                                    IEnumerable<TPWizardInputs> zo = from z in tp.Value.myInputs where z.Name == inName select z;
                                    if (zo.Any() == true)
                                    {
                                        curTP[i, j] = zo.First().Value;
                                        // The unit lands in the column right after the value,
                                        // which requires j+1 to lie inside the array.
                                        curTP[i, j + 1] = zo.First().Unit;
                                    }
                                    j = j + curTPOffset;
                                }
                            }
                        }
                    }
                }
            }
            //Clean up so that (null, empty, blank, white space) cells are null to keep TP happy.
            for (int i=0;i<curTPData.RowCnt;i++)
            {
                for (int j=0;j<curTPData.ColCnt;j++)
                {
                    // Only cells whose text is exactly empty, or whose ToString gives null, are
                    // cleared; text such as " " stays.
                    if (curTP[i, j] != null)
                    {
                        if (curTP[i,j].ToString() == "")
                        {
                            curTP[i, j] = null;
                        }
                        else if (string.IsNullOrEmpty(curTP[i, j].ToString()) == true)
                        {
                            curTP[i, j] = null;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns string.Empty when row or col is at or past the array's length in that dimension,
        /// or when the cell is null or has empty text; otherwise returns the cell's ToString.
        /// </summary>
        private static string CO2S(object[,] v, int row, int col)
        {
            string t = string.Empty; //Will be null, empty, white space {" "} or something real.
            if (row >= v.GetLength(0))
            {
                return t;
            }
            if (col >= v.GetLength(1))
            {
                return t;
            }
            if ((v[row, col] != null) && (string.IsNullOrEmpty(v[row, col].ToString()) == false))
            {
                t = v[row, col].ToString();
            }
            return t;
        }
    }

    public class TPWizardInputs
    {
        public TPWizardInputs()
        {
            Units = new List<string>();
            Selections = new List<string>();
        }
        public string Name { get; set; }
        public string Unit { get; set; }
        public string Value { get; set; }
        public List<string> Units { get; set; }
        public List<string> Selections { get; set; }
        public int Column { get; set; }
        /// <summary>
        /// Replaces Units with the semicolon-separated pieces of inU, dropping empty ones, so
        /// "a;;b;" gives a and b; null or empty input leaves the list empty.
        /// </summary>
        public void SetUnitList(string inU)
        {
            Units.Clear();
            if (string.IsNullOrEmpty(inU) == true)
            {
                return;
            }
            string[] bunit = inU.Split(new Char[] { ';' });
            for (int i = 0; i < bunit.GetLength(0); i++)
            {
                if (string.IsNullOrEmpty(bunit[i]) == false)
                {
                    Units.Add(bunit[i]);
                }
            }
        }
        /// <summary>
        /// Splits selections the same way; clearing first means a second call replaces rather than
        /// appends.
        /// </summary>
        public void SetSelectionList(string inS)
        {
            Selections.Clear();
            if (string.IsNullOrEmpty(inS) == true)
            {
                return;
            }
            string[] bsel = inS.Split(new Char[] { ';' });
            for (int i = 0; i < bsel.GetLength(0); i++)
            {
                if (string.IsNullOrEmpty(bsel[i]) == false)
                {
                    Selections.Add(bsel[i]);
                }
            }
        }

    }


}
