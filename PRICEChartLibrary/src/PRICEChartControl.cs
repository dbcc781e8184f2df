/*
 * Reads one chart's XML and saves it as a PNG scatter plot. Axis titles, the series name and the
 * points come from the first Chart element, and points that fail to parse are dropped. A trend
 * line is fitted only when the XML enables it and there are at least two points. Drawing then runs
 * in order: white background, plot frame, titles, then the points, trend line and equation, all
 * scaled into the frame by one mapping.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Trendline;

namespace PRICEChartLibrary
{
    /// <summary>
    /// Draws the suite's CER charts from their chart XML (Charts/Chart with AxisX and AxisY titles
    /// and a DataSeries of DataPoint XValue/YValue elements, with an optional trend line of the
    /// type named in TrendLines/Type) and saves the picture.
    /// </summary>
    public class PRICEChartControl
    {
        /// <summary>Draws the chart of chartXml as a width x height PNG image into fileName.</summary>
        public void ExportChartImage(string chartXml, string fileName, int width, int height)
        {
            // First throws when the XML has no Chart element, so such input fails here before any
            // file is written.
            XElement chart = XDocument.Parse(chartXml).Descendants("Chart").First();
            string xTitle = (string)chart.Element("AxisX")?.Element("Title") ?? string.Empty;
            string yTitle = (string)chart.Element("AxisY")?.Element("Title") ?? string.Empty;
            XElement series = chart.Descendants("DataSeries").FirstOrDefault();
            string seriesName = (string)series?.Attribute("SeriesName") ?? string.Empty;
            // A missing or non-numeric XValue or YValue becomes NaN through ToFloat, and the Where
            // drops that point.
            List<PointF> points = (series == null ? Enumerable.Empty<XElement>() : series.Descendants("DataPoint"))
                .Select(p => new PointF(ToFloat((string)p.Attribute("XValue")), ToFloat((string)p.Attribute("YValue"))))
                .Where(p => !float.IsNaN(p.X) && !float.IsNaN(p.Y))
                .ToList();
            XElement trendLines = series?.Element("TrendLines");
            TrendLineClass trendline = null;
            // All four must hold: Enabled reads "True" in any case, there are two or more points,
            // and Type names a TrendLineType member in any case.
            if (trendLines != null && string.Equals((string)trendLines.Element("Enabled"), "True", StringComparison.OrdinalIgnoreCase) && points.Count > 1
                && Enum.TryParse((string)trendLines.Element("Type"), true, out TrendLineType type))
            {
                trendline = TrendlineEngine.CalculateTrendline(points.Select(p => (double?)p.X).ToList(), points.Select(p => (double?)p.Y).ToList(), 4);
                if (trendline != null)
                {
                    // The type named in the XML is written onto the fitted result.
                    trendline.TrendLineType = type;
                }
            }

            using (var bitmap = new Bitmap(width, height))
            using (Graphics g = Graphics.FromImage(bitmap))
            using (var font = new Font(FontFamily.GenericSansSerif, 10f))
            {
                g.Clear(Color.White);
                // Margins are 60 left, 40 top, 20 right and 60 bottom; a 600x400 image gives a
                // frame at (60,40) sized 520x300.
                var plot = new RectangleF(60, 40, width - 80, height - 100);
                g.DrawRectangle(Pens.Black, plot.X, plot.Y, plot.Width, plot.Height);
                g.DrawString(seriesName, font, Brushes.Black, plot.X, 10);
                g.DrawString(xTitle, font, Brushes.Black, plot.X + plot.Width / 2 - 40, plot.Bottom + 30);
                g.DrawString(yTitle, font, Brushes.Black, 5, plot.Y - 20);

                if (points.Count > 0)
                {
                    float minX = points.Min(p => p.X), maxX = points.Max(p => p.X);
                    // The y range always includes zero, so Y values from 5 to 20 are plotted on 0
                    // to 20.
                    float minY = Math.Min(0, points.Min(p => p.Y)), maxY = points.Max(p => p.Y);
                    // Equal bounds are widened by 1 to avoid dividing by zero; a lone point at X=3
                    // gets range 3 to 4 and sits on the left edge.
                    if (maxX == minX) { maxX = minX + 1; }
                    if (maxY == minY) { maxY = minY + 1; }
                    // Y is inverted because pixel rows grow downward; with X from 0 to 10, x=5
                    // maps to 60 + 0.5 × 520 = 320.
                    Func<double, double, PointF> toPlot = (x, y) => new PointF(
                        plot.X + (float)((x - minX) / (maxX - minX)) * plot.Width,
                        plot.Bottom - (float)((y - minY) / (maxY - minY)) * plot.Height);

                    g.DrawString(minX.ToString("G4", CultureInfo.InvariantCulture), font, Brushes.Black, plot.X, plot.Bottom + 5);
                    g.DrawString(maxX.ToString("G4", CultureInfo.InvariantCulture), font, Brushes.Black, plot.Right - 40, plot.Bottom + 5);
                    g.DrawString(maxY.ToString("G4", CultureInfo.InvariantCulture), font, Brushes.Black, 5, plot.Y);
                    foreach (PointF p in points)
                    {
                        PointF at = toPlot(p.X, p.Y);
                        g.FillEllipse(Brushes.RoyalBlue, at.X - 4, at.Y - 4, 8, 8);
                    }
                    if (trendline != null && !string.IsNullOrEmpty(trendline.EquationForm))
                    {
                        // Takes 51 evenly spaced x values from minX to maxX. NaN or infinite y
                        // values are skipped, and the rest are clamped to the y range so the line
                        // stays inside the frame.
                        var line = Enumerable.Range(0, 51).Select(i => minX + (maxX - minX) * i / 50.0)
                            .Select(x => new { x, y = trendline.SolveForYValue(x) })
                            .Where(p => !double.IsNaN(p.y) && !double.IsInfinity(p.y))
                            .Select(p => toPlot(p.x, Math.Max(minY, Math.Min(maxY, p.y)))).ToArray();
                        // DrawLines needs at least two points.
                        if (line.Length > 1)
                        {
                            g.DrawLines(Pens.Firebrick, line);
                        }
                        g.DrawString(trendline.EquationForm + "   R² = " + trendline.R2.ToString("F4", CultureInfo.InvariantCulture), font, Brushes.Firebrick, plot.X + 5, plot.Y + 5);
                    }
                }
                // The image is saved even with no points, showing only the frame and titles.
                bitmap.Save(fileName, ImageFormat.Png);
            }
        }

        /// <summary>
        /// Invariant culture reads "1.5" the same on any machine; null or unparseable text yields
        /// NaN.
        /// </summary>
        private static float ToFloat(string text)
        {
            return float.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out float value) ? value : float.NaN;
        }
    }
}
