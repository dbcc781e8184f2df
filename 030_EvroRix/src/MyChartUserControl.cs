/*
 * Chart controls for the distribution finder: a base class that holds a chart with one "Default"
 * area, legend and title, and two chart pages built on it. The histogram page reads the finder's
 * static DistributionDataLogic, enables each curve according to the data (valid numeric values,
 * more than one point, and all values positive for log-normal), and redraws after each check, bin
 * or context change. Its normal, log-normal and triangular curves come from the nested Fitted
 * class, which also supplies the values of the statistics table. The box plot computes its six
 * values through the workspace's DistributionEngine. UpdateContext has to run after the data
 * change so that the enabled flags are current before drawing.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Windows.Forms.DataVisualization.Charting;

namespace EvroRix
{
    /// <summary>
    /// A finder page's chart: one chart area filling the control, with axis labels in the
    /// program's decimal format.
    /// </summary>
    public class MyChartUserControl : EvroRixBaseControl
    {
        /// <summary>
        /// Protected so that subclasses can clear the chart and set its title and axes directly.
        /// </summary>
        protected readonly Chart m_chart = new Chart { Dock = DockStyle.Fill, BackColor = Color.White };

        public MyChartUserControl()
        {
            // AddSeries binds each series to this area and legend by the name "Default";
            // subclasses set the text of the title added next through Titles[0].
            m_chart.ChartAreas.Add(new ChartArea("Default"));
            m_chart.Legends.Add(new Legend("Default") { Docking = Docking.Bottom });
            m_chart.Titles.Add(new Title(""));
            // Only paints of chart areas are counted, not paints of other chart elements.
            m_chart.PostPaint += (sender, e) => { if (e.ChartElement is ChartArea) PostPaintCountOnChartElement++; };
            Controls.Add(m_chart);
        }

        /// <summary>How often a chart area was painted; the designer resets it to 0.</summary>
        public int PostPaintCountOnChartElement { get; set; }

        public Chart GetChart()
        {
            return m_chart;
        }

        public void SetChartAxisLabelStyle()
        {
            GlobalDefinitions.SetChartAxisDecimal(m_chart, ApplicationSpace.ApplicationOptions.Decimal, GlobalDefinitions.ChartAxisEnum.Both);
        }

        protected Series AddSeries(string name, SeriesChartType type, Color color)
        {
            // Draw clears the chart first, so a series name is added only once per drawing.
            Series series = new Series(name) { ChartType = type, Color = color, ChartArea = "Default", Legend = "Default" };
            m_chart.Series.Add(series);
            return series;
        }
    }

    /// <summary>
    /// Histogram or cumulative plot of the selected column, with the normal, log-normal and
    /// triangular distributions fitted to it. The data come from the distribution finder's
    /// DistributionDataLogic.
    /// </summary>
    public class MyHistogramChartUserControl : MyChartUserControl
    {
        public enum DistributionType
        {
            Histogram,
            CDFData,
            LogNormal,
            Normal,
            Triangular
        }

        /// <summary>
        /// A curve is sampled at 101 points, i from 0 to 100 inclusive.
        /// </summary>
        private const int m_curvePoints = 100;
        /// <summary>
        /// Both dictionaries get an entry for every DistributionType in SetDefaultValues, so the
        /// indexer lookups in the other methods find their key.
        /// </summary>
        private readonly Dictionary<DistributionType, bool> m_checked = new Dictionary<DistributionType, bool>();
        private readonly Dictionary<DistributionType, bool> m_enabled = new Dictionary<DistributionType, bool>();

        public MyHistogramChartUserControl()
        {
            SetDefaultValues();
        }

        /// <summary>
        /// Static and shared with the finder, so bins and data changed here are seen there too.
        /// </summary>
        private static DistributionDataLogic DataLogic
        {
            get { return DistributionFinderUserControl.m_dataLogic; }
        }

        public int Bins
        {
            get { return DataLogic.BinsCount; }
            set { DataLogic.BinsCount = value; }
        }

        /// <summary>At most one bin for each data point, and at least 2.</summary>
        public int BinsMax
        {
            // Example: with a single data point this returns 2.
            get { return Math.Max(2, DataLogic.PointCount); }
        }

        /// <summary>Index of the bin rule (custom, square root, Sturges, Rice); sets Bins.</summary>
        public int BinsOptions
        {
            set { DataLogic.BinsOption = value; }
        }

        public bool CDFMode { get; set; }

        /// <summary>Set when the selected column changed; the next UpdateContext reloads it.</summary>
        public bool DataChanged { get; set; }

        public void SetDefaultValues()
        {
            foreach (DistributionType type in Enum.GetValues(typeof(DistributionType)))
            {
                // Histogram and data CDF start checked and the curves unchecked; all of them stay
                // disabled until UpdateContext runs.
                m_checked[type] = type == DistributionType.Histogram || type == DistributionType.CDFData;
                m_enabled[type] = false;
            }
            GlobalDefinitions.ClearChart(m_chart, 0);
        }

        public bool GetCheckBoxChecked(DistributionType type)
        {
            return m_checked[type];
        }

        public bool GetCheckBoxEnabled(DistributionType type)
        {
            return m_enabled[type];
        }

        public void SetCheckBoxChecked(DistributionType type, bool value)
        {
            m_checked[type] = value;
            Draw();
        }

        public void OnBinsChanged()
        {
            Draw();
        }

        public void UpdateContext()
        {
            // The data are reloaded only after the column changed; otherwise only the enabled
            // flags are recomputed.
            if (DataChanged)
            {
                DataLogic.ResetMemberVariables();
                DataLogic.UpdateMemberVariables();
                DataChanged = false;
            }
            bool valid = DataLogic.IsValidYData() && !DataLogic.IsTextColumn();
            m_enabled[DistributionType.Histogram] = valid;
            m_enabled[DistributionType.CDFData] = valid;
            // The normal and triangular fits need at least two points, because the sample
            // deviation divides by n − 1.
            m_enabled[DistributionType.Normal] = valid && DataLogic.PointCount > 1;
            m_enabled[DistributionType.Triangular] = valid && DataLogic.PointCount > 1;
            // Log-normal also needs every value to be positive, because the fit takes the
            // logarithm of each value.
            m_enabled[DistributionType.LogNormal] = valid && DataLogic.PointCount > 1 && DataLogic.SortedYValues.All(v => v > 0);
            Draw();
        }

        /// <summary>
        /// Fills the LogNormal, Normal and Triangular columns of the statistics table with the
        /// fitted distributions' values of each row's statistic.
        /// </summary>
        public void PopulateGridData(ref DataTable dataTable)
        {
            // For each row, each distribution is fitted and asked for that row's statistic; a
            // disabled fit or an unknown statistic name gives NaN, which is stored as DBNull.
            foreach (DataRow row in dataTable.Rows)
            {
                string statistic = row["Statistics"].ToString();
                foreach (DistributionType type in new[] { DistributionType.LogNormal, DistributionType.Normal, DistributionType.Triangular })
                {
                    Fitted fitted = Fit(type);
                    double value = fitted == null ? double.NaN : fitted.Statistic(statistic);
                    row[type.ToString()] = double.IsNaN(value) ? (object)DBNull.Value : value;
                }
            }
        }

        private void Draw()
        {
            GlobalDefinitions.ClearChart(m_chart, 0);
            // Without valid numeric data nothing is drawn, not even the fitted curves.
            if (!m_enabled[DistributionType.Histogram])
            {
                return;
            }
            double[] sorted = DataLogic.SortedYValues;
            double min = DataLogic.MinValue, max = DataLogic.MaxValue;
            m_chart.Titles[0].Text = DataLogic.ColumnName;
            m_chart.ChartAreas[0].AxisX.Title = DataLogic.ColumnName;
            m_chart.ChartAreas[0].AxisY.Title = CDFMode ? "Cumulative Probability" : "Frequency";

            // The width is 0 when there are no bins or all values are equal; the bars are then
            // skipped and the density is scaled by 1.
            double width = Bins > 0 && max > min ? DataLogic.GetHistogramIntervalWidth(Bins) : 0;
            if (CDFMode && m_checked[DistributionType.CDFData])
            {
                Series data = AddSeries("Data", SeriesChartType.StepLine, Color.SteelBlue);
                for (int i = 0; i < sorted.Length; i++)
                {
                    // Empirical CDF: the i-th sorted value is plotted at (i+1)/n, so four values
                    // give 0.25, 0.5, 0.75 and 1.
                    data.Points.AddXY(sorted[i], (i + 1.0) / sorted.Length);
                }
            }
            else if (!CDFMode && m_checked[DistributionType.Histogram] && width > 0)
            {
                Series histogram = AddSeries("Histogram", SeriesChartType.Column, Color.SteelBlue);
                // A point width of 1 makes adjacent columns touch.
                histogram["PointWidth"] = "1";
                for (int bin = 0; bin < Bins; bin++)
                {
                    // Each bar is plotted at its bin's centre: with min 0 and width 2, bin 1
                    // starts at 2 and is plotted at 3.
                    double start = min + bin * width;
                    histogram.Points.AddXY(start + width / 2, DataLogic.GetDataPointsInBucket(start, width));
                }
            }

            foreach (DistributionType type in new[] { DistributionType.LogNormal, DistributionType.Normal, DistributionType.Triangular })
            {
                Fitted fitted = m_enabled[type] && m_checked[type] ? Fit(type) : null;
                if (fitted == null)
                {
                    continue;
                }
                Series curve = AddSeries(type.ToString(), SeriesChartType.Line, type == DistributionType.Normal ? Color.DarkGreen : type == DistributionType.LogNormal ? Color.DarkOrange : Color.DarkRed);
                // The x range covers both the data and the fitted range, so a wide curve is not
                // cut off at the data's ends.
                double from = Math.Min(min, fitted.Min), to = Math.Max(max, fitted.Max);
                for (int i = 0; i <= m_curvePoints; i++)
                {
                    // Example: from 0 to 10 gives x = 0, 0.1, …, 10.
                    double x = from + (to - from) * i / m_curvePoints;
                    // A density is scaled to the histogram's counts: points × bin width.
                    double y = CDFMode ? fitted.Cdf(x) : fitted.Pdf(x) * sorted.Length * (width > 0 ? width : 1);
                    // Points where a formula gives NaN or infinity are left out of the curve.
                    if (!double.IsNaN(y) && !double.IsInfinity(y))
                    {
                        curve.Points.AddXY(x, y);
                    }
                }
            }
            SetChartAxisLabelStyle();
        }

        private Fitted Fit(DistributionType type)
        {
            if (!m_enabled[type])
            {
                return null;
            }
            // The values are sorted, so First and Last are the minimum and maximum.
            double[] values = DataLogic.SortedYValues;
            switch (type)
            {
                case DistributionType.Normal:
                    return Fitted.Normal(values.Average(), StandardDeviation(values));
                case DistributionType.LogNormal:
                    double[] logs = values.Select(v => Math.Log(v)).ToArray();
                    return Fitted.LogNormal(logs.Average(), StandardDeviation(logs));
                default:
                    double a = values.First(), b = values.Last();
                    // The mode is solved from mean = (a+b+c)/3 and clamped to [a, b]: for the
                    // values 1, 2, 6 the mean is 3, so c = 9 − 1 − 6 = 2.
                    double c = Math.Min(b, Math.Max(a, 3 * values.Average() - a - b));
                    return Fitted.Triangular(a, c, b);
            }
        }

        private static double StandardDeviation(double[] values)
        {
            double mean = values.Average();
            // Sample deviation over n − 1: for {1, 3} the mean is 2, the sum of squares is 2, and
            // the result is √2.
            return Math.Sqrt(values.Sum(v => (v - mean) * (v - mean)) / (values.Length - 1));
        }

        /// <summary>One fitted distribution: its density, cumulative probability and statistics.</summary>
        private class Fitted
        {
            public Func<double, double> Pdf;
            public Func<double, double> Cdf;
            public Func<double, double> Quantile;
            public double Min, Max, Mean, Median, Mode, Deviation;

            /// <summary>
            /// Quantile adds or subtracts this multiple of the spread depending on the side of 0.5
            /// on which p lies.
            /// </summary>
            private const double Quartile = 0.674489750196082;

            public double Statistic(string name)
            {
                switch (name)
                {
                    case "Min": return Min;
                    case "Max": return Max;
                    // For the normal and log-normal fits, Quantile distinguishes only p below 0.5
                    // from p at or above it, which covers the two quartile rows.
                    case "25%": return Quantile(0.25);
                    case "75%": return Quantile(0.75);
                    case "Mean": return Mean;
                    case "Median": return Median;
                    case "Mode": return Mode;
                    case "Standard Deviation": return Deviation;
                    case "Coefficient of Variation": return GlobalDefinitions.GetCoefficientOfVariation(Deviation, Mean);
                    default: return double.NaN;
                }
            }

            public static Fitted Normal(double mean, double sd)
            {
                return new Fitted
                {
                    Pdf = x => Math.Exp(-0.5 * Math.Pow((x - mean) / sd, 2)) / (sd * Math.Sqrt(2 * Math.PI)),
                    Cdf = x => 0.5 * (1 + Erf((x - mean) / (sd * Math.Sqrt(2)))),
                    Quantile = p => mean + (p < 0.5 ? -Quartile : Quartile) * sd,
                    Min = mean - 3 * sd, Max = mean + 3 * sd, Mean = mean, Median = mean, Mode = mean, Deviation = sd
                };
            }

            public static Fitted LogNormal(double mu, double sigma)
            {
                // The log-normal mean is exp(μ + σ²/2), which also scales the deviation below.
                double mean = Math.Exp(mu + sigma * sigma / 2);
                return new Fitted
                {
                    Pdf = x => x <= 0 ? 0 : Math.Exp(-0.5 * Math.Pow((Math.Log(x) - mu) / sigma, 2)) / (x * sigma * Math.Sqrt(2 * Math.PI)),
                    Cdf = x => x <= 0 ? 0 : 0.5 * (1 + Erf((Math.Log(x) - mu) / (sigma * Math.Sqrt(2)))),
                    Quantile = p => Math.Exp(mu + (p < 0.5 ? -Quartile : Quartile) * sigma),
                    Min = Math.Exp(mu - 3 * sigma), Max = Math.Exp(mu + 3 * sigma),
                    Mean = mean, Median = Math.Exp(mu), Mode = Math.Exp(mu - sigma * sigma),
                    Deviation = mean * Math.Sqrt(Math.Exp(sigma * sigma) - 1)
                };
            }

            public static Fitted Triangular(double a, double c, double b)
            {
                // Piecewise triangular CDF: with a = 1, c = 2 and b = 6, x = 2 gives 1·1/(5·1) =
                // 0.2.
                Func<double, double> cdf = x => x <= a ? 0 : x >= b ? 1 : x <= c ? (x - a) * (x - a) / ((b - a) * (c - a)) : 1 - (b - x) * (b - x) / ((b - a) * (b - c));
                // Inverse of the CDF: below (c − a)/(b − a), here 0.2, the left branch is used;
                // the median is 6 − √(0.5·5·4) ≈ 2.84.
                Func<double, double> quantile = p => p < (c - a) / (b - a) ? a + Math.Sqrt(p * (b - a) * (c - a)) : b - Math.Sqrt((1 - p) * (b - a) * (b - c));
                return new Fitted
                {
                    Pdf = x => x < a || x > b ? 0 : x < c ? 2 * (x - a) / ((b - a) * (c - a)) : x > c ? 2 * (b - x) / ((b - a) * (b - c)) : 2 / (b - a),
                    Cdf = cdf,
                    Quantile = quantile,
                    Min = a, Max = b, Mean = (a + b + c) / 3, Median = quantile(0.5), Mode = c,
                    Deviation = Math.Sqrt((a * a + b * b + c * c - a * b - a * c - b * c) / 18)
                };
            }

            /// <summary>Error function, Abramowitz and Stegun 7.1.26 (error below 1.5e-7).</summary>
            private static double Erf(double x)
            {
                // Computed for |x| and given the sign of x afterwards, since erf is an odd
                // function.
                double t = 1 / (1 + 0.3275911 * Math.Abs(x));
                double y = 1 - (((((1.061405429 * t - 1.453152027) * t) + 1.421413741) * t - 0.284496736) * t + 0.254829592) * t * Math.Exp(-x * x);
                return x >= 0 ? y : -y;
            }
        }
    }

    /// <summary>
    /// Box plot of the selected column: box from the 25% to the 75% value with the median and
    /// mean; whiskers at the WhiskerPercentile and 100 - WhiskerPercentile values (0: min, max).
    /// </summary>
    public class MyBoxPlotUserControl : MyChartUserControl
    {
        /// <summary>
        /// A value of 0 puts the whiskers at the minimum and maximum instead of at percentiles.
        /// </summary>
        public int WhiskerPercentile { get; set; }

        public void UpdateContext()
        {
            UpdateStatChart();
        }

        public void UpdateStatChart()
        {
            GlobalDefinitions.ClearChart(m_chart, 0);
            DistributionDataLogic data = DistributionFinderUserControl.m_dataLogic;
            // Same validity test as the histogram: numeric values are required.
            if (!data.IsValidYData() || data.IsTextColumn())
            {
                return;
            }
            double[] sorted = data.SortedYValues;
            DistributionEngine engine = ApplicationSpace.Workspace.DistributionEngine;
            m_chart.Titles[0].Text = data.ColumnName;
            Series box = AddSeries(data.ColumnName, SeriesChartType.BoxPlot, Color.SteelBlue);
            box.IsVisibleInLegend = false;
            // A BoxPlot point takes six Y values in this order: lower whisker, upper whisker,
            // lower box, upper box, average and median.
            box.YValuesPerPoint = 6;
            // The single box is placed at x = 1.
            box.Points.Add(new DataPoint(1, new[]
            {
                WhiskerPercentile == 0 ? sorted.First() : engine.GetValueByPercentage(sorted, WhiskerPercentile / 100.0),
                WhiskerPercentile == 0 ? sorted.Last() : engine.GetValueByPercentage(sorted, 1 - WhiskerPercentile / 100.0),
                engine.GetValueByPercentage(sorted, 0.25),
                engine.GetValueByPercentage(sorted, 0.75),
                sorted.Average(),
                engine.GetValueByPercentage(sorted, 0.5)
            }));
            SetChartAxisLabelStyle();
        }
    }
}
