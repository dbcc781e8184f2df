// Stand-in for Accord.NET's core types (Accord, Accord.Math, Accord.Controls): the range type, the conversions of
// tables and matrices that the statistics take, and the array view of a result matrix.
using System;
using System.Data;
using System.Globalization;
using System.Linq;

namespace Accord
{
    public struct DoubleRange
    {
        public DoubleRange(double min, double max) : this() { Min = min; Max = max; }
        public double Min { get; set; }
        public double Max { get; set; }
        public double Length { get { return Max - Min; } }
    }
}

namespace Accord.Math
{
    public static class Matrix
    {
        /// <summary>A cell as a number: empty cells are NaN, text is read in the current culture.</summary>
        private static double ToDouble(object value)
        {
            if (value == null || value is DBNull || value is string && ((string)value).Trim() == "") return double.NaN;
            return Convert.ToDouble(value, CultureInfo.CurrentCulture);
        }

        public static double[,] ToMatrix(this DataTable table)
        {
            string[] columnNames;
            return ToMatrix(table, out columnNames);
        }

        /// <summary>One row of the matrix for each table row, one column for each table column.</summary>
        public static double[,] ToMatrix(this DataTable table, out string[] columnNames)
        {
            columnNames = table.Columns.Cast<DataColumn>().Select(c => c.ColumnName).ToArray();
            var m = new double[table.Rows.Count, table.Columns.Count];
            for (int i = 0; i < table.Rows.Count; i++)
                for (int j = 0; j < table.Columns.Count; j++)
                    m[i, j] = ToDouble(table.Rows[i][j]);
            return m;
        }

        public static double[][] ToJagged(this DataTable table) { return ToJagged(ToMatrix(table)); }

        /// <summary>The rows of the matrix as arrays, or its columns when transposed.</summary>
        public static double[][] ToJagged(this double[,] matrix, bool transpose = false)
        {
            int rows = matrix.GetLength(0), cols = matrix.GetLength(1);
            return transpose
                ? Enumerable.Range(0, cols).Select(j => Enumerable.Range(0, rows).Select(i => matrix[i, j]).ToArray()).ToArray()
                : Enumerable.Range(0, rows).Select(i => Enumerable.Range(0, cols).Select(j => matrix[i, j]).ToArray()).ToArray();
        }

        public static double[] ToArray(this DataColumn column)
        {
            return column.Table.Rows.Cast<DataRow>().Select(r => ToDouble(r[column])).ToArray();
        }
    }
}

namespace Accord.Controls
{
    /// <summary>A two-dimensional array with names for its columns.</summary>
    public class ArrayDataView
    {
        public ArrayDataView(Array array, string[] columnNames) { ArrayData = array; ColumnNames = columnNames; }
        public Array ArrayData { get; private set; }
        public string[] ColumnNames { get; private set; }
        public int RowCount { get { return ArrayData.GetLength(0); } }
        public int ColumnsCount { get { return ArrayData.Rank > 1 ? ArrayData.GetLength(1) : 1; } }
    }
}
