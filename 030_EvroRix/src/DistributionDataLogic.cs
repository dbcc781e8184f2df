/*
 * Loads one numeric column of the workspace data table and prepares it for histogram and
 * distribution work. UpdateMemberVariables reads the selected column, skipping empty cells, into Y
 * values with matching row names and 1-based X positions. It keeps a sorted copy, then computes
 * the bin count and min/max. GetHistogramIntervalWidth and GetDataPointsInBucket split the
 * min-to-max range into buckets and count sorted values in each. TestYValues lets a caller supply
 * values directly in place of the table.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.Linq;

namespace EvroRix
{
    public class DistributionDataLogic
    {
        /// <summary>
        /// The numeric values match the ints that the BinsOption setter casts from.
        /// </summary>
        private enum BinOption
        {
            Custom = 0,
            SquareRoot = 1,
            SturgesFormula = 2,
            RiceRule = 3,
        }

        /// <summary>
        /// Y values keep table row order; the sorted copy is what bucket counting scans.
        /// </summary>
        private double[] m_yValues;
        private double[] m_sortedYValues;
        private double[] m_testYValues;
        private double[] m_xValues;
        private int m_binsCount;

        public DistributionDataLogic()
        {
        }

        public int PointCount
        {
            get
            {
                if(m_yValues != null)
                {
                    return m_yValues.Count();
                }
                return 0;
            }
        }

        public double MinValue
        {
            get
            {
                return m_minValue;
            }
        }

        public double MaxValue
        {
            get
            {
                return m_maxValue;
            }
        }

        public string ColumnName
        {
            get
            {
                return m_columnName;
            }
        }

        public double[] YValues
        {
            get
            {
                return m_yValues;
            }
        }

        /// <summary>
        /// True when every Y value equals the first; then max equals min and
        /// GetHistogramIntervalWidth returns 0.
        /// </summary>
        public bool SameValuePoints
        {
            get
            {
                int count = m_yValues.Count();
                double value = m_yValues[0];
                for(int i = 1; i < count; i++)
                {
                    if (value != m_yValues[i])
                        return false;
                }
                return true;
            }
        }

        public double[] SortedYValues
        {
            get
            {
                return m_sortedYValues;
            }
        }
		
		/// <summary>
		/// Also replaces the Y values, so PointCount and the bin rules see them;
		/// GetDataPointsInBucket sorts them only when no sorted array exists yet.
		/// </summary>
		public double[] TestYValues
        {
            set
            {
                m_testYValues = value;
				m_yValues = value;
            }
        }
		
        public double[] XValues
        {
            get
            {
                return m_xValues;
            }
        }

        public List<string> RowNames
        {
            get
            {
                return m_rowNameList;
            }
        }
        private Type m_dataType = typeof(string);
        private List<string> m_rowNameList = new List<string>();
        private string m_columnName = "";
        /// <summary>
        /// Before data is loaded these hold the widest extremes; FindMinMaxValue narrows them to
        /// the data.
        /// </summary>
        private double m_minValue = double.MinValue;
        private double m_maxValue = double.MaxValue;
        private BinOption m_binsOption = BinOption.SquareRoot;
        public int BinsCount
        {
            set
            {
                m_binsCount = value;
            }

            get
            {
                return m_binsCount;
            }
        }
        /// <summary>
        /// Setting the option recomputes the bin count at once when Y values exist; Custom keeps
        /// whatever BinsCount was last set to.
        /// </summary>
        public int BinsOption
        {
            set
            {
                m_binsOption = (BinOption)value;
                CalculateBinsCount();
            }
        }
        private void CalculateBinsCount()
        {
            if (m_binsOption == BinOption.Custom)
            {
                return;
            }

            if (m_yValues == null)
                return;

            if (m_binsOption == BinOption.SquareRoot)
            {
                // Square-root rule: 50 points give ceil(7.07) = 8 bins.
                m_binsCount = (int)Math.Ceiling(Math.Sqrt(this.YValues.Count()));
            }
            else if (m_binsOption == BinOption.SturgesFormula)
            {
                // Sturges' formula: 50 points give ceil(log2(50) + 1) = ceil(6.64) = 7 bins.
                m_binsCount = (int)Math.Ceiling(Math.Log(this.YValues.Count(), 2) + 1);
            }
            else if (m_binsOption == BinOption.RiceRule)
            {
                // Rice rule, truncated: 50 points give (int)(2 × 3.68) = 7 bins.
                m_binsCount = (int)(2.0 * Math.Pow(this.YValues.Count(), 1.0 / 3));
            }
        }

        /// <summary>
        /// Returns loaded data to the constructor state; the bin option, bin count and test values
        /// are left as they are.
        /// </summary>
        public void ResetMemberVariables()
        {
            m_yValues = null;
            m_xValues = null;
            m_sortedYValues = null;
            m_dataType = typeof (string);
            m_rowNameList = new List<string>();
            m_columnName = "";
            m_minValue = double.MinValue;
            m_maxValue = double.MaxValue;
        }

        public bool IsTextColumn()
        {
            // An empty column name means nothing is loaded, and Name holds the row labels, so both
            // are treated as text.
            if (m_columnName == "" || m_columnName == "Name" || GlobalDefinitions.IsTextType(m_dataType))
            {
                return true;
            }
            return false;
        }

        public bool IsValidYData()
        {
            if(m_yValues == null || m_yValues.Count() == 0)
            {
                return false;
            }
            return true;
        }

        public void UpdateMemberVariables()
        {
            // Returns without changing anything when there is no table, the selected column is
            // missing, or it is not double-typed, so earlier data stays in place.
            DataTable table = ApplicationSpace.Workspace.DataGridDataTable;
            if (table == null)
                return;

            int columnIndex = table.Columns.IndexOf(ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName);
            if (columnIndex < 0)
                return;

            var column = table.Columns[columnIndex];
            if (column.DataType != typeof(double))
                return;

            m_columnName = column.ColumnName;
            m_dataType = column.DataType;

            string[] requiredColumns = { "Name", m_columnName };
            // DefaultView applies the view's current sort and filter, so points follow the rows as
            // shown; only Name and the selected column are copied.
            DataTable tableCopy = table.DefaultView.ToTable(false, requiredColumns);

            List<double> originalYValues = new List<double>();
            List<double> xValues = new List<double>();

            double x = 1.0;
            string name;
            foreach (DataRow row in tableCopy.Rows)
            {
                // Empty cells, including DBNull which converts to an empty string, are skipped; x
                // counts only kept rows, so X runs 1, 2, 3 with no gaps.
                if (row[m_columnName].ToString().Length == 0)
                {
                    continue;
                }

                name = row["Name"].ToString();

                m_rowNameList.Add(name);
                originalYValues.Add((double)row[m_columnName]);
                xValues.Add(x++);
            }

            m_yValues = originalYValues.ToArray();
			m_xValues = xValues.ToArray();
            // The Y array is taken before the list is sorted in place, so Y keeps row order while
            // the sorted copy is separate.
            originalYValues.Sort();
            m_sortedYValues = originalYValues.ToArray();
            CalculateBinsCount();
            FindMinMaxValue();
        }

        public void FindMinMaxValue()
        {
            // Starting min at MaxValue and max at MinValue lets the first value set both.
            m_minValue = double.MaxValue;
            m_maxValue = double.MinValue;
            foreach (double val in m_yValues)
            {
                if (val > m_maxValue)
                {
                    m_maxValue = val;
                }
                if (val < m_minValue)
                {
                    m_minValue = val;
                }
            }
        }

        /// <summary>
        /// Splits the min-to-max range evenly; e.g. min 10, max 30 and 8 bins give 2.5.
        /// </summary>
        public double GetHistogramIntervalWidth(int bins)
        {
            double min = MinValue;
            return (MaxValue - min) / bins;
        }

        public double StandardNormalDistribution(double value)
        {
            // Standard normal density e^(−v²/2)/√(2π); at 0 it is about 0.3989.
            double exponent = Math.Pow(Math.E, -0.5 * Math.Pow(value, 2));
            double divisor = Math.Sqrt(2 * Math.PI);
            return exponent / divisor;
        }

        /// <summary>
        /// Counts values in [currentPosition, currentPosition + intervalWidth); the last bucket
        /// also includes the maximum itself.
        /// </summary>
        public int GetDataPointsInBucket(double currentPosition, double intervalWidth)
        {
            int count = 0;

            if(m_sortedYValues == null)
            {
                var list = new List<double>();
				if ( m_testYValues != null )
				{
					list = m_testYValues.ToList();
				}
				else
				{
					list = m_yValues.ToList();
				}
                list.Sort();
                m_sortedYValues = list.ToArray();
            }

            double end = currentPosition + intervalWidth;
            // When the next bucket would pass the maximum, this one is stretched to end at it;
            // e.g. min 0, max 10, width 3: the bucket at 6 ends at 10 instead of 9, and 10 is
            // counted.
            if(end < m_maxValue && end + intervalWidth > m_maxValue)
            {
                end = m_maxValue;
            }

            foreach (double val in m_sortedYValues)
            {
                // Values are sorted, so the first value past the end stops the scan.
                if (val > end)
                    break;

                if (val >= currentPosition && val < end)
                {
                    count++;
                }
                else if (end >= m_maxValue && val >= currentPosition && val <= end)
                {
                    count++;
                }
            }
            return count;
        }

        public double CumulativeNormalDistribution(double mean, double std, double value)
        {
            return 0.0;
        }
    }
}
