/*
 * Filters a source DataTable with FilterConditions and summarises the result as property rows.
 * GetFilterQueryResultAsDataSet calls GenerateDataGridDataTable, which turns the conditions into a
 * DataTable.Select expression through GetDataGridQuery and copies the matching rows.
 * GeneratePropertyDataTable then lists each text column's distinct values with their counts, plus
 * one row for each date or double column. When a category is selected, only that category's
 * property rows are returned. The constructor supplies the conditions and source table shared by
 * all instance methods, and lookups also read ApplicationSpace.Workspace.DataTypes and
 * ApplicationSpace.ApplicationOptions.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;

namespace EvroRix
{
    class LinqQuery
    {
        private GlobalDefinitions.FilterConditions m_filterConditions = null;

        private DataTable m_sourceDataTable = null;

        public LinqQuery(GlobalDefinitions.FilterConditions filterCondition, DataTable sourceDataTable)
        {
            this.m_filterConditions = filterCondition;

            this.m_sourceDataTable = sourceDataTable;
        }

        /// <summary>
        /// With a selected category the set holds one table, the property rows named after it.
        /// Otherwise it holds PropertyDataTable and then the DataGrid table. It returns null when
        /// nothing matches or when any step throws, including CopyToDataTable throwing because no
        /// property row has the selected name.
        /// </summary>
        public DataSet GetFilterQueryResultAsDataSet()
        {
            DataSet dataSet = new DataSet();

            try
            {
                DataTable dataGridDataTable = GenerateDataGridDataTable();
                if (dataGridDataTable != null)
                {
                    DataTable sortedPropertyDataTable = GeneratePropertyDataTable(dataGridDataTable, m_filterConditions);

                    if (m_filterConditions.SelectedCategory != string.Empty)
                    {
                        DataTable selectedTextPropertyDataTable = GenerateSelectedTextPropertyDataTable(sortedPropertyDataTable);

                        dataSet.Tables.Add(selectedTextPropertyDataTable);
                    }
                    else
                    {
                        dataSet.Tables.Add(sortedPropertyDataTable);

                        dataSet.Tables.Add(dataGridDataTable);
                    }
                }
                else
                {
                    dataSet = null;
                }

            }
            catch (Exception)
            {
                dataSet = null;
            }

            return dataSet;
        }

        /// <summary>
        /// Builds a DataColumn filter expression: a parenthesised search group, in which any string
        /// column LIKE any search term, AND-ed with one clause per filter condition. For example,
        /// term "ab" over string columns A and B gives "([A] LIKE '%ab%' OR [B] LIKE '%ab%')". An
        /// empty result makes Select return every row.
        /// </summary>
        private string GetDataGridQuery()
        {
            string DataGridQuery = "";

            if (m_filterConditions.SearchStringList.Count > 0)
            {
                List<string> upperQueryList = new List<string>();

                for (int k = 0; k < m_sourceDataTable.Columns.Count; k++)
                {
                    DataColumn column = m_sourceDataTable.Columns[k];

                    // Only string-typed columns take part in the free-text search; other columns
                    // are ignored for it.
                    if (column.DataType == typeof(String))
                    {
                        List<string> searchQueryList = new List<string>();

                        foreach (var searchString in m_filterConditions.SearchStringList)
                        {
                            string searchQuery = "[" + GlobalDefinitions.EscapeSpecialCharacters(column.ColumnName) + "] LIKE '%" + EscapeLikeValue(searchString) + "%'";

                            searchQueryList.Add(searchQuery);
                        }

                        //merge all searchQuerys in list
                        if (searchQueryList.Count > 0)
                        {
                            string searchQuerys = string.Join(" OR ", searchQueryList.ToArray());

                            upperQueryList.Add(searchQuerys);
                        }
                    }//data type
                }//foreach m_sourceDataTable

                //merge all of the conditions into a conditioin string
                if (upperQueryList.Count > 0)
                {
                    string upperQuerys = string.Join(" OR ", upperQueryList.ToArray());

                    DataGridQuery += upperQuerys;

                    DataGridQuery = "(" + DataGridQuery + ")";
                }//if querylist
            }

            string andChildQuery;
            List<string> andChildQueryList = new List<string>();

            KeyValuePair<GlobalDefinitions.ParentItem, GlobalDefinitions.ChildItem> parentChild;

            for(int i = 0; i < m_filterConditions.Conditions.Count; i++)
            {
                parentChild = m_filterConditions.Conditions.ElementAt(i);

                var parentName = parentChild.Key.Name;
                int dataType = parentChild.Key.ValueType;

                // The selected category's own condition is left out, so rows are not narrowed by
                // that category and all of its values stay visible in the property summary.
                if (m_filterConditions.SelectedCategory == parentName)
                {
                    continue;
                }

                string columnName = GlobalDefinitions.EscapeSpecialCharacters(parentName);

                // The dictionary indexer throws KeyNotFoundException for an unknown value type;
                // only GetFilterQueryResultAsDataSet catches it.
                GlobalDefinitions.IntrinsicTypeEnum intrinsicType = ApplicationSpace.Workspace.DataTypes.ValueTypeToIntrinsicTypeDict[dataType];

                if (intrinsicType == GlobalDefinitions.IntrinsicTypeEnum.String)
                {
                    List<string> OrQuery1List = new List<string>();

                    foreach (var childName in parentChild.Value.NameList)
                    {
                        string singleQuery = "";

                        // The EmptyValue marker selects missing values through IS NULL. Other
                        // names become equality tests with single quotes doubled, so O'Neil gives
                        // [Col] = 'O''Neil'.
                        if (childName == GlobalDefinitions.EmptyValue)
                        {
                            singleQuery = "[" + columnName + "]" + " IS NULL";
                        }
                        else
                        {
                            singleQuery = "[" + columnName + "]" + " = " + "'" + childName.Replace("'", "''") + "'";
                        }

                        OrQuery1List.Add(singleQuery);
                    }

                    andChildQuery = "";

                    if (OrQuery1List.Count > 0)
                    {
                        andChildQuery = string.Join(" OR ", OrQuery1List.ToArray());
                    }

                    // A condition with an empty NameList adds no clause, so it does not restrict
                    // rows at all.
                    if (andChildQuery.Length > 0)
                    {
                        andChildQuery = "(" + andChildQuery + ")";

                        andChildQueryList.Add(andChildQuery);
                    }

                }//if intrinsicType == GlobalDefinitions.IntrinsicTypeEnum.String
                else if (intrinsicType == GlobalDefinitions.IntrinsicTypeEnum.Date)
                {
                    // Dates are formatted with the invariant culture and wrapped in # delimiters.
                    // A missing bound gives a one-sided test, and with both bounds missing no
                    // clause is added.
                    string startDate = GlobalDefinitions.ConvertNullableDateTimeToString(parentChild.Value.StartDate, CultureInfo.InvariantCulture);

                    string endDate = GlobalDefinitions.ConvertNullableDateTimeToString(parentChild.Value.EndDate, CultureInfo.InvariantCulture);

                    string dateQuery = "";

                    if (startDate.Length > 0 && endDate.Length > 0)
                    {
                        dateQuery += " ([" + columnName + "] >= #" + startDate;
                        dateQuery += "# AND [" + columnName + "] <= #" + endDate + "#)";
                    }
                    else if (startDate.Length > 0 && endDate.Length == 0)
                    {
                        dateQuery += " [" + columnName + "] >= #" + startDate + "#";
                    }
                    else if (startDate.Length == 0 && endDate.Length > 0)
                    {
                        dateQuery += " [" + columnName + "] <= #" + endDate + "#";
                    }

                    if (dateQuery.Length > 0)
                    {
                        andChildQueryList.Add(dateQuery);
                    }

                }//if intrinsicType == GlobalDefinitions.IntrinsicTypeEnum.Date

                else if (intrinsicType == GlobalDefinitions.IntrinsicTypeEnum.Double ||
                            intrinsicType == GlobalDefinitions.IntrinsicTypeEnum.Long)
                {
                    //for compatibility of intl versions
                    string minValue = GlobalDefinitions.ConvertNullableDoubleToString(parentChild.Value.Min, "R", CultureInfo.InvariantCulture);

                    // Bounds are wrapped in single quotes; a null Min or Max comes back as "" and
                    // stays empty, which picks the one-sided branch below. For example, Min 2.5
                    // with no Max gives " [Col] >= '2.5'".
                    if (minValue != "")
                    {
                        minValue = "'" + minValue + "'";
                    }

                    string maxValue = GlobalDefinitions.ConvertNullableDoubleToString(parentChild.Value.Max, "R", CultureInfo.InvariantCulture);

                    if (maxValue != "")
                    {
                        maxValue = "'" + maxValue + "'";
                    }

                    string numberQuery = "";

                    if (minValue.Length > 0 && maxValue.Length > 0)
                    {
                        numberQuery += " ([" + columnName + "] >= " + minValue;
                        numberQuery += " AND [" + columnName + "] <= " + maxValue + ")";
                    }
                    else if (minValue.Length > 0 && maxValue.Length == 0)
                    {
                        numberQuery += " [" + columnName + "] >= " + minValue;
                    }
                    else if (minValue.Length == 0 && maxValue.Length > 0)
                    {
                        numberQuery += " [" + columnName + "] <= " + maxValue;
                    }

                    if (numberQuery.Length > 0)
                    {
                        andChildQueryList.Add(numberQuery);
                    }

                }//if intrinsicType == GlobalDefinitions.IntrinsicTypeEnum.Double or Long

            }//foreach

            //merge all of the conditions into a conditioin string
            if (andChildQueryList.Count > 0)
            {
                // Condition clauses are joined with AND and follow the search group, for example
                // "(search) AND (A = 'x') AND  [D] >= #...#". Intrinsic types other than String,
                // Date, Double and Long add no clause.
                string andChildQuerys = string.Join(" AND ", andChildQueryList.ToArray());

                if (DataGridQuery.Length > 0)
                {
                    DataGridQuery += " AND ";
                }
                DataGridQuery += andChildQuerys;
            }

            return DataGridQuery;
        }

        /// <summary>
        /// Returns null rather than an empty table when there is no source or when no row matches,
        /// and callers treat null as no result.
        /// </summary>
        public DataTable GenerateDataGridDataTable()
        {
            DataTable dataGridDataTable = null;

            if (m_sourceDataTable == null)
            {
                return dataGridDataTable;
            }

            string searchQuery = GetDataGridQuery();
            searchQuery = searchQuery.Replace("\r\n", "\n");

            DataRow[] foundRows = m_sourceDataTable.Select(searchQuery);

            if (foundRows.Count() > 0)
            {
                List<int> rowIndexList = new List<int>();

                foreach (DataRow dr in foundRows)
                { 
                    // Rows are located by position and the positions are sorted, so the copy keeps
                    // the source table's row order whatever order Select returned them in.
                    int rowIndex = m_sourceDataTable.Rows.IndexOf(dr);

                    rowIndexList.Add(rowIndex);
                }

                int[] rowIndexArray = rowIndexList.ToArray();
                Array.Sort(rowIndexArray);

                //adding found rows into the dataGridDataTable
                dataGridDataTable = m_sourceDataTable.Clone();
                dataGridDataTable.TableName = "DataGrid";

                foreach (var index in rowIndexArray)
                {
                    dataGridDataTable.ImportRow(m_sourceDataTable.Rows[index]);

                }//foreach reult rows

                //get rid of empty column
                if (ApplicationSpace.ApplicationOptions.HideEmptyColumns == true)
                {
                    // Keeps only the columns that hold at least one non-null value among the
                    // filtered rows. ToTable with distinct=false builds a new table with just
                    // those columns and keeps duplicate rows.
                    var nonEmptyColumns = new List<String>();

                    foreach (DataColumn col in dataGridDataTable.Columns)
                    {
                        // Argh...a lampda function that only works on rows that are of type DataRow
                        bool allNull = dataGridDataTable.Rows.OfType<DataRow>().All(r => r.IsNull(col));
                        if (allNull == false)
                        {
                            nonEmptyColumns.Add(col.ColumnName);
                        }
                    }

                    dataGridDataTable = dataGridDataTable.DefaultView.ToTable(false, nonEmptyColumns.ToArray());
                }
            }//if found rows

            return dataGridDataTable;
        }


        /// <summary>
        /// Each output row has the form Name, GroupName, GroupNumber, Value, ValueType, DataUnit,
        /// ItemCount. Text columns give one row per distinct value, and date or double columns give
        /// one row carrying the column's non-null count. Returns null for a null or empty grid or
        /// for null conditions.
        /// </summary>
        public static DataTable GeneratePropertyDataTable(DataTable dataGridTable, GlobalDefinitions.FilterConditions filterConditions)
        {
            if (dataGridTable == null || dataGridTable.Rows.Count == 0 || filterConditions == null)
            {
                return null;
            }

            DataTable propertyDataTable = new DataTable();
            propertyDataTable.TableName = "PropertyDataTable";

            DataTable textPriorityDataTable = new DataTable();
            DataTable textDataTable = new DataTable();
            DataTable dateDataTable = new DataTable();
            DataTable doubleDataTable = new DataTable();

            AddColumns(propertyDataTable);
            AddColumns(textPriorityDataTable);
            AddColumns(textDataTable);
            AddColumns(dateDataTable);
            AddColumns(doubleDataTable);

            string columnName;
            int dataType;
            string groupName;
            int groupNumber;
            string value;
            int itemCount;

            // Holds the names of every condition, so columns already filtered by a condition can
            // be skipped, unless that column is the selected category.
            var rowParentList = new List<string>();

            for (int i = 0; i < filterConditions.Conditions.Count; i++)
            {
                KeyValuePair<GlobalDefinitions.ParentItem, GlobalDefinitions.ChildItem> parentChild = filterConditions.Conditions.ElementAt(i);

                var parentName = parentChild.Key.Name;

                rowParentList.Add(parentName);
            }

            for (int i = 0; i < dataGridTable.Columns.Count; i++)
            {
                DataColumn column = dataGridTable.Columns[i];

                columnName = column.ColumnName;

                // Id, Name and Level columns never produce property rows.
                if (columnName == "Id" || 
                    columnName == "Name" || 
                    columnName == "Level")
                {
                    continue;
                }

                if (rowParentList.Contains(columnName))
                {
                    if (columnName != filterConditions.SelectedCategory)
                    {
                        continue;
                    }
                }

                if (column.DataType == typeof(string))
                {
                    var groupedData = from row in dataGridTable.AsEnumerable()
                                      group row by new { V1 = row.Field<string>(columnName) } into grp
                                      select new
                                      {
                                          Key = grp.Key,
                                          Count = grp.Count()
                                      };

                    DataTable dtTextPriority = textPriorityDataTable.Clone();
                    DataTable dtText = textDataTable.Clone();

                    foreach (var gd in groupedData)
                    {
                        // Null cells group under a null key, which is reported as
                        // GlobalDefinitions.EmptyValue so it matches the IS NULL clause in
                        // GetDataGridQuery.
                        if (gd.Key.V1 == null)
                            value = GlobalDefinitions.EmptyValue;
                        else
                            value = gd.Key.V1.ToString();

                        dataType = ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict["Text"];
                        itemCount = gd.Count;
                        groupNumber = 1;
                        groupName = "Characteristics";

                        if (itemCount != 0)
                        {
                            // Columns named in PriorityList go to group "Priority" with number 0.
                            // All other text columns go to "Characteristics" with number 1.
                            if (filterConditions.PriorityList.Contains(columnName))
                            {
                                groupNumber = 0;
                                groupName = "Priority";
                                // Positional values must follow the column order set by
                                // AddColumns.
                                dtTextPriority.Rows.Add(columnName, groupName, groupNumber, value, dataType, "", itemCount);
                            }
                            else
                                dtText.Rows.Add(columnName, groupName, groupNumber, value, dataType, "", itemCount);
                        }
                    }

                    if (dtTextPriority.Rows.Count > 0)
                    {
                        // Each column's values are sorted on their own before being appended, so
                        // blocks stay in grid column order with sorted values inside each block.
                        dtTextPriority = GlobalDefinitions.SortDataTable(dtTextPriority, "Value", "ASC");

                        foreach (DataRow row in dtTextPriority.Rows)
                        {
                            textPriorityDataTable.ImportRow(row);
                        }
                    }

                    if (dtText.Rows.Count > 0)
                    {
                        dtText = GlobalDefinitions.SortDataTable(dtText, "Value", "ASC");

                        foreach (DataRow row in dtText.Rows)
                        {
                            textDataTable.ImportRow(row);
                        }
                    }
                }//if column.DataType == string
                else
                {
                    //here it is datetime and double
                    value = null;

                    string searchQuery = "[" + GlobalDefinitions.EscapeSpecialCharacters(columnName) + "] IS NOT NULL";

                    // A date or double column with no non-null value produces no row. Columns of
                    // any other non-string type produce no row either.
                    itemCount = dataGridTable.Select(searchQuery).Length;

                    if (itemCount != 0)
                    {
                        groupNumber = 1;

                        if (column.DataType == typeof(DateTime))
                        {
                            dataType = ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict["Date"];
                            groupName = "Date";

                            dateDataTable.Rows.Add(columnName, groupName, groupNumber, value, dataType, "", itemCount);
                        }
                        else if (column.DataType == typeof(double))
                        {
                            dataType = ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict["Number"];
                            groupName = "Performance";

                            doubleDataTable.Rows.Add(columnName, groupName, groupNumber, value, dataType, "", itemCount);
                        }
                    }//if found	


                }//if column.DataType == datetime or double					

            }//foreach column

            // Final row order is priority text, other text, dates, then numbers.
            AddRows(textPriorityDataTable, propertyDataTable);

            AddRows(textDataTable, propertyDataTable);

            AddRows(dateDataTable, propertyDataTable);

            AddRows(doubleDataTable, propertyDataTable);

            return propertyDataTable;
        }

        private DataTable GenerateSelectedTextPropertyDataTable(DataTable propertyDataTable)
        {
            if (propertyDataTable == null)
            {
                return null;
            }

            // Single quotes in the category are doubled so the name can sit inside a quoted Select
            // literal.
            string selectedText = m_filterConditions.SelectedCategory.Replace("'", "''");
            string filterQuery = "Name" + " = " + "'" + selectedText + "'";

            // CopyToDataTable throws InvalidOperationException when no row matches. Through
            // GetFilterQueryResultAsDataSet this ends in a null result.
            DataTable selectedTextPropertyDataTable = propertyDataTable.Select(filterQuery).CopyToDataTable();

            return selectedTextPropertyDataTable;
        }

        /// <summary>
        /// Every intermediate table gets this same schema, which the positional Rows.Add calls and
        /// ImportRow between the tables rely on.
        /// </summary>
        private static void AddColumns(DataTable dt)
        {
            dt.Columns.Add("Name", typeof(string));

            dt.Columns.Add("GroupName", typeof(string));

            dt.Columns.Add("GroupNumber", typeof(int));

            dt.Columns.Add("Value", typeof(string));

            dt.Columns.Add("ValueType", typeof(int));

            dt.Columns.Add("DataUnit", typeof(string));

            dt.Columns.Add("ItemCount", typeof(int));
        }

        /// <summary>
        /// Wraps *, %, [ and ] in brackets so LIKE treats them literally, and doubles single quotes
        /// for the quoted literal. For example, 50% becomes 50[%] and a'b becomes a''b.
        /// </summary>
        private static string EscapeLikeValue(string value)
        {
            var sb = new System.Text.StringBuilder(value.Length);
            foreach (char c in value)
            {
                if (c == '*' || c == '%' || c == '[' || c == ']')
                    sb.Append('[').Append(c).Append(']');
                else if (c == '\'')
                    sb.Append("''");
                else
                    sb.Append(c);
            }
            return sb.ToString();
        }

        /// <summary>
        /// Rows are copied with ImportRow, and a null table on either side makes this do nothing.
        /// </summary>
        private static void AddRows(DataTable src, DataTable des)
        {
            if (src == null || des == null)
            {
                return;
            }

            foreach (DataRow row in src.Rows)
            {
                des.ImportRow(row);
            }

        }
    }
}
