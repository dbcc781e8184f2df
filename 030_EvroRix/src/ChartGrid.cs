/*
 * Builds a square matrix of scatter charts from a DataTable, and rebuilds it from scratch each
 * time the table is assigned. Every column except "Name" becomes one variable. Build gives each
 * variable an equal-percent row and column, puts a read-only name box on the diagonal and a point
 * chart in every other cell, and records each chart under its (x, y) names. HighlightChart walks
 * those recorded charts. A chart's click frames that chart first and then raises the event, so
 * listeners already see the new highlight.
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
    /// Scatter-plot matrix of the dependency finder: for the columns of ChartSourceDataTable
    /// (a "Name" column and the variables), cell (row i, column j) plots variable j on x against
    /// variable i on y, and the diagonal holds the variable's name. A click on a chart reports its
    /// axes through OnChartClicked.
    /// </summary>
    public class ChartGrid
    {
        /// <summary>
        /// Raised only after HighlightChart has framed the clicked chart, and carries that chart's
        /// x and y column names.
        /// </summary>
        public event EventHandler<MyEventArgs> OnChartClicked;
        public event EventHandler OnChartDoubleClicked;
        public event EventHandler OnDependentVariableTextBoxDoubleClicked;

        private readonly TableLayoutPanel m_tablePanel = new TableLayoutPanel { Dock = DockStyle.Fill, AutoScroll = true, BackColor = Color.White };
        /// <summary>
        /// Keyed by (x name, y name) and refilled by each Build. Only off-diagonal cells are
        /// stored, so n variables give n*(n-1) charts: for example, 3 variables give 6 charts
        /// beside 3 name boxes.
        /// </summary>
        private readonly Dictionary<Tuple<string, string>, Chart> m_charts = new Dictionary<Tuple<string, string>, Chart>();
        private DataTable m_chartSourceDataTable;

        public TableLayoutPanel TablePanel
        {
            get { return m_tablePanel; }
        }

        public DataTable ChartSourceDataTable
        {
            get { return m_chartSourceDataTable; }
            set
            {
                m_chartSourceDataTable = value;
                // Any assignment rebuilds, even of the same table, which also drops the current
                // highlight.
                Build();
            }
        }

        public void SetDefaultValues()
        {
            // A null table leaves no variables, so Build empties both the panel and the chart
            // dictionary.
            ChartSourceDataTable = null;
        }

        /// <summary>Frames the chart of x against y and no other.</summary>
        public void HighlightChart(string xName, string yName)
        {
            // Names that match no stored pair turn every chart gray with width 1, which clears the
            // highlight.
            foreach (KeyValuePair<Tuple<string, string>, Chart> pair in m_charts)
            {
                bool selected = pair.Key.Item1 == xName && pair.Key.Item2 == yName;
                pair.Value.BorderlineColor = selected ? Color.OrangeRed : Color.LightGray;
                pair.Value.BorderlineWidth = selected ? 3 : 1;
            }
        }

        private void Build()
        {
            // Suspending layout lets all n² cells be added in a single layout pass.
            m_tablePanel.SuspendLayout();
            m_tablePanel.Controls.Clear();
            m_charts.Clear();
            List<string> variables = m_chartSourceDataTable == null ? new List<string>() :
                m_chartSourceDataTable.Columns.Cast<DataColumn>().Select(c => c.ColumnName).Where(n => n != "Name").ToList();
            // Math.Max keeps the panel at least 1x1 when there are no variables; no styles are
            // added in that case.
            m_tablePanel.ColumnCount = Math.Max(1, variables.Count);
            m_tablePanel.RowCount = Math.Max(1, variables.Count);
            m_tablePanel.ColumnStyles.Clear();
            m_tablePanel.RowStyles.Clear();
            for (int i = 0; i < variables.Count; i++)
            {
                // Each track takes 100/n percent, so 4 variables give 25% per row and per column.
                m_tablePanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f / variables.Count));
                m_tablePanel.RowStyles.Add(new RowStyle(SizeType.Percent, 100f / variables.Count));
            }
            for (int row = 0; row < variables.Count; row++)
            {
                for (int column = 0; column < variables.Count; column++)
                {
                    // The column index picks x and the row index picks y. With variables A and B,
                    // cell (row 0, column 1) plots B on x against A on y.
                    Control cell = row == column ? NameBox(variables[row]) : (Control)ScatterChart(variables[column], variables[row]);
                    m_tablePanel.Controls.Add(cell, column, row);
                }
            }
            m_tablePanel.ResumeLayout();
        }

        private TextBox NameBox(string name)
        {
            TextBox box = new TextBox { Text = name, ReadOnly = true, Dock = DockStyle.Fill, TextAlign = HorizontalAlignment.Center };
            // The event does not carry which name box was double-clicked.
            box.DoubleClick += (sender, e) => OnDependentVariableTextBoxDoubleClicked?.Invoke(this, EventArgs.Empty);
            return box;
        }

        private Chart ScatterChart(string xName, string yName)
        {
            Chart chart = new Chart { Dock = DockStyle.Fill, BorderlineDashStyle = ChartDashStyle.Solid, BorderlineColor = Color.LightGray };
            ChartArea area = new ChartArea();
            area.AxisX.LabelStyle.Enabled = false;
            area.AxisY.LabelStyle.Enabled = false;
            area.AxisX.MajorGrid.Enabled = false;
            area.AxisY.MajorGrid.Enabled = false;
            chart.ChartAreas.Add(area);
            Series series = new Series { ChartType = SeriesChartType.Point, MarkerSize = 3, Color = Color.SteelBlue };
            foreach (DataRow dataRow in m_chartSourceDataTable.Rows)
            {
                // Rows whose cells are not boxed doubles (DBNull, or an int column) are skipped,
                // so a chart can end up with no points.
                if (dataRow[xName] is double && dataRow[yName] is double)
                {
                    series.Points.AddXY((double)dataRow[xName], (double)dataRow[yName]);
                }
            }
            chart.Series.Add(series);
            chart.Click += (sender, e) =>
            {
                // The lambda captures this chart's names, so the highlight and the event refer to
                // the clicked cell.
                HighlightChart(xName, yName);
                OnChartClicked?.Invoke(this, new MyEventArgs(new MyDataStruct { XAxisName = xName, YAxisName = yName }));
            };
            chart.DoubleClick += (sender, e) => OnChartDoubleClicked?.Invoke(this, EventArgs.Empty);
            // DataTable column names are unique, so each (x, y) pair is stored once.
            m_charts[Tuple.Create(xName, yName)] = chart;
            return chart;
        }
    }
}
