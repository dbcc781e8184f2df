/*
 * Converts the grids of a TruePlanning data set into a System.Data.DataSet, one DataTable per
 * grid, reading grids by index until the API has no more. Each grid's column descriptor names the
 * columns, and every column is typed object. The row descriptor sets how many empty rows are
 * created. Each entry of the value grid is a (row, column, value) tuple written into that cell.
 */
using System;
using System.Data;

namespace TPApiSupport_16_2
{
    /// <summary>
    /// Reads TruePlanning 16.2 grid data into a System.Data.DataSet: one table a grid, with the
    /// columns the column descriptor names and the rows the grid's (row, column, value) tuples
    /// fill. A grid of one column is named after that column.
    /// </summary>
    public class TPApiSupport
    {
        public DataSet GetDataSet(TruePlanningApi_16_2.Application application, TruePlanningApi_16_2.GridOptions gridOptions)
        {
            TruePlanningApi_16_2.DataSet tpDataSet = application.GetDataSet(gridOptions);
            // When the API returns no data set, the result is null rather than an empty DataSet.
            if (tpDataSet == null)
            {
                return null;
            }
            var dataSet = new DataSet();
            // The loop has no condition. It ends only when a descriptor call throws one of the two
            // caught exceptions or returns no column descriptor.
            for (int gridIndex = 0; ; gridIndex++)
            {
                object[,] columns;
                object[,] rows;
                object[,] values;
                try
                {
                    columns = (object[,])tpDataSet.GetColumnDescriptor(gridIndex);
                    rows = (object[,])tpDataSet.GetRowDescriptor(gridIndex);
                    values = (object[,])tpDataSet.GetGrid(gridIndex);
                }
                catch (ArgumentException)
                {
                    // An index beyond the last grid ends the reading, and the tables read so far
                    // are returned.
                    break;
                }
                catch (IndexOutOfRangeException)
                {
                    break;
                }
                if (columns == null)
                {
                    break;
                }
                DataTable table = dataSet.Tables.Add();
                for (int c = 0; c < columns.GetLength(0); c++)
                {
                    // The first element of each descriptor row is the column's name. A null
                    // becomes an empty name, which DataTable replaces with a default such as
                    // Column1, and a repeated name makes Columns.Add throw.
                    table.Columns.Add(Convert.ToString(columns[c, 0]), typeof(object));
                }
                // A table with a single column is named after that column. The other tables keep
                // the default names DataTable gives them.
                if (table.Columns.Count == 1)
                {
                    table.TableName = table.Columns[0].ColumnName;
                }
                // A missing row descriptor means no rows are created in advance; the tuples below
                // then add the rows they need.
                int rowCount = rows == null ? 0 : rows.GetLength(0);
                for (int r = 0; r < rowCount; r++)
                {
                    table.Rows.Add(table.NewRow());
                }
                for (int i = 0; values != null && i < values.GetLength(0); i++)
                {
                    // The tuples' rows and columns count from 0.
                    int r = Convert.ToInt32(values[i, 0]);
                    int c = Convert.ToInt32(values[i, 1]);
                    // The table grows to hold the tuple's row. A tuple for row 5 in a table of 3
                    // rows first adds rows 3, 4 and 5.
                    while (table.Rows.Count <= r)
                    {
                        table.Rows.Add(table.NewRow());
                    }
                    // A null value is stored as DBNull, the DataTable's empty-cell marker.
                    table.Rows[r][c] = values[i, 2] ?? DBNull.Value;
                }
            }
            return dataSet;
        }
    }
}
