using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace CommonUtilities
{
    /// <summary>
    /// The suite's helpers for item names (a group and a name joined as "group:name", WBS ids
    /// whose children start with "id.") and for the data tables the reports are made from.
    /// </summary>
    public class CommonUtilities
    {
        public const string ItemNameSeparator = ":";
        public const string TotalLabel = "Total";

        public static string GetItemFullName(string groupName, string itemName)
        {
            return groupName + ItemNameSeparator + itemName;
        }

        /// <summary>Splits a full name at its first separator into (group, name); a name without one has an empty group.</summary>
        public static Tuple<string, string> SplitItemFullName(string itemFullName)
        {
            int index = itemFullName.IndexOf(ItemNameSeparator, StringComparison.Ordinal);
            if (index < 0)
            {
                return new Tuple<string, string>(string.Empty, itemFullName);
            }
            return new Tuple<string, string>(itemFullName.Substring(0, index), itemFullName.Substring(index + ItemNameSeparator.Length));
        }

        /// <summary>The item's own name, without its group.</summary>
        public static string GetYAxisItemName(string yAxisItemFullName)
        {
            return SplitItemFullName(yAxisItemFullName).Item2;
        }

        /// <summary>The key of a lookup list: the list's kind and the cost object (or type) it is for.</summary>
        public static string GetNameKey(string kind, string key)
        {
            return kind + ItemNameSeparator + key;
        }

        /// <summary>The start of the ids of a WBS item's descendants: "1.2" gives "1.2.".</summary>
        public static string GetStartWithString(string itemId)
        {
            return itemId + ".";
        }

        /// <summary>Months from start to end: Jan to Mar gives 2, or 3 when both ends count.</summary>
        public static int NumberOfMonths(DateTime startDate, DateTime endDate, bool inclusive)
        {
            int months = (endDate.Year - startDate.Year) * 12 + endDate.Month - startDate.Month;
            return inclusive ? months + 1 : months;
        }

        /// <summary>
        /// Keeps only the columns the map names, in the map's order, each renamed to its caption.
        /// </summary>
        public static void AdjustColumns(DataTable dataTable, Dictionary<string, string> columnNameToColumnRenameDict)
        {
            foreach (DataColumn column in dataTable.Columns.Cast<DataColumn>().ToList())
            {
                if (!columnNameToColumnRenameDict.ContainsKey(column.ColumnName))
                {
                    dataTable.Columns.Remove(column);
                }
            }
            int ordinal = 0;
            foreach (KeyValuePair<string, string> kvp in columnNameToColumnRenameDict)
            {
                if (dataTable.Columns.Contains(kvp.Key))
                {
                    DataColumn column = dataTable.Columns[kvp.Key];
                    column.SetOrdinal(ordinal++);
                    column.ColumnName = kvp.Value;
                }
            }
        }

        /// <summary>A row labelled Total in labelColumnName, with the sum of every numeric column.</summary>
        public static DataRow CreateBottomTotalRow(DataTable dataTable, string labelColumnName)
        {
            DataRow totalRow = dataTable.NewRow();
            foreach (DataColumn column in dataTable.Columns)
            {
                if (column.ColumnName == labelColumnName)
                {
                    totalRow[column] = TotalLabel;
                }
                else if (column.DataType == typeof(double) || column.DataType == typeof(int) || column.DataType == typeof(decimal))
                {
                    totalRow[column] = Convert.ChangeType(dataTable.AsEnumerable().Where(r => r[column] != DBNull.Value).Sum(r => Convert.ToDouble(r[column])), column.DataType);
                }
            }
            return totalRow;
        }

        public static void AddBottomTotalRow(DataTable dataTable, string labelColumnName)
        {
            dataTable.Rows.Add(CreateBottomTotalRow(dataTable, labelColumnName));
        }
    }
}
