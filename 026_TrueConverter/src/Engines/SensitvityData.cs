/*
 * Turns a table of (x, y) rows into a scatter chart with a trend line, and finds the best-fitting
 * trend line equation for the same rows. The constructor builds one XML chart template with ~!~
 * placeholders and keeps it in xmlString. CreateChart passes the rows to UpdateXML, which fills a
 * copy of that template, and then hands the result to the chart control to render an image.
 * GetTrendLineEquation works on its own: it converts the rows to doubles, asks the trendline
 * engine for a fit and returns the chosen type name with its equation.
 */
using System;
using System.Collections.Generic;
using Trendline;
using CalmeBexApiBL;
using System.Windows;
using System.IO;

namespace TrueConverter.Engines
{
    public class SensitvityData : ISensitivityData
    {
        /// <summary>
        /// Chart template built once by BuildChartXML. UpdateXML only reads it, and string.Replace
        /// returns new strings, so the template keeps its placeholders and one instance can draw
        /// any number of charts.
        /// </summary>
        string xmlString;

        public SensitvityData ()
        {
            // The template must exist before CreateChart runs, because UpdateXML calls Replace on
            // xmlString and would fail on null.
            BuildChartXML();
        }
        /// <summary>
        /// data holds rows of (x, y). Writes an 800 by 800 image to fileName, then, where the
        /// folder C:\ChartOutput is, appends the filled XML and a separator comment to a dump file
        /// there that grows with every chart.
        /// </summary>
        public void CreateChart(object[,] data, String fileName, String inputName, String xAxisName, String yAxisName)
        {
            // update the XML and get the chart image

            string xml = UpdateXML(inputName, xAxisName, yAxisName, data); 
            new PRICEChartLibrary.PRICEChartControl().ExportChartImage(xml, fileName, 800, 800);

            if (!Directory.Exists(@"C:\ChartOutput")) return;
            // With append set to true, earlier dumps are kept and the file is created on the first
            // write; the separator comment below marks where each chart's XML ends.
            StreamWriter dump = new StreamWriter(@"C:\ChartOutput\xmlDump.xml", true);
            dump.WriteLine(xml);
            dump.WriteLine("<!--***************************************************-->");
            dump.Flush();
            dump.Close();
        }

        /// <summary>
        /// Returns an empty string when the engine gives no fit. Otherwise it returns the best
        /// type's name, " : " and the equation, so for a best type named T the result is "T : "
        /// followed by EquationForm.
        /// </summary>
        public string GetTrendLineEquation(object[,] data, int decimalPlaces)
        {
            List<double?> xData = new List<double?>();
            List<double?> yData = new List<double?>();

            for(int i = 0; i < data.GetLength(0); i++)
            {
                xData.Add(Convert.ToDouble(data[i,0]));
                yData.Add(Convert.ToDouble(data[i,1]));
            }

            string retString = String.Empty;
            // decimalPlaces is expected to be zero or more, since it is cast to uint for the
            // engine.
            TrendLineClass trendlineClass = TrendlineEngine.CalculateTrendline(xData, yData, (uint)decimalPlaces);
            if (trendlineClass != null)
            {
                // The best type comes back as a name string, so Enum.Parse maps it onto
                // TrendLineType. A name that is not a member of that enum makes Parse throw.
                String strRsq = trendlineClass.GetBestShownR2TrendlineTypeName();
                TrendLineType newType = (TrendLineType)System.Enum.Parse(typeof(TrendLineType), strRsq);
                trendlineClass.TrendLineType = newType;
                retString = strRsq + " : " + trendlineClass.EquationForm;
            }
            return retString;
        }

        /// <summary>
        /// Fills the template's placeholders. The three titles go through SecurityElement.Escape so
        /// that characters such as &lt; or &amp; cannot break the XML, and each row becomes one
        /// DataPoint element.
        /// </summary>
        private String UpdateXML(String inputName, String xaxisTitle, String yaxisTitle, object[,] data)
        {
            String retString = this.xmlString.Replace(@"~!~XAXISTITLE~!~", System.Security.SecurityElement.Escape(xaxisTitle));
            retString = retString.Replace(@"~!~YAXISTITLE~!~", System.Security.SecurityElement.Escape(yaxisTitle));
            retString = retString.Replace(@"~!~INPUTNAME~!~", System.Security.SecurityElement.Escape(inputName));
            String xmlDP = String.Empty;

            // Cell values are written in their ToString form and are not escaped; the x value is
            // used for both XValue and AxisLable. For example, the row (2, 5.5) gives <DataPoint
            // XValue="2" YValue="5.5" AxisLable="2"/>.
            for(int i = 0; i < data.GetLength(0); i++)
            {
                //<DataPoint XValue="0" YValue="86" AxisLable="0" />
                string datapoiint = String.Format("<DataPoint XValue=\"{0}\" YValue=\"{1}\" AxisLable=\"{2}\"/>", data[i, 0], data[i, 1], data[i, 0]);
                // Points are joined with no separator. An empty table leaves xmlDP empty, so the
                // DataPoints element ends up with no children.
                xmlDP = xmlDP + datapoiint;
            }

            retString = retString.Replace(@"~!~DATAPOINTS~!~", xmlDP);
            return retString;
        }

        /// <summary>
        /// Builds the fixed chart description by concatenation: gradient settings, X and Y axes
        /// with automatic scaling, one scatter-line series, trend line settings that show the
        /// equation and R², and a legend.
        /// </summary>
        private void BuildChartXML()
        {
            string xmlstring = $"";
            xmlstring = xmlstring + @"<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>";
            xmlstring = xmlstring + @"<Charts>";
            xmlstring = xmlstring + "\t" + @"<Chart>";
            xmlstring = xmlstring + "\t\t" + @"<GlobalSetting>";
            xmlstring = xmlstring + "\t\t\t" + @"<GradientDegree>0.3</GradientDegree>";
            xmlstring = xmlstring + "\t\t\t" + @"<GradientStyle>2</GradientStyle>";
            xmlstring = xmlstring + "\t\t\t" + @"<GradientVariant>4</GradientVariant>";
            xmlstring = xmlstring + "\t\t" + @"</GlobalSetting>";

            xmlstring = xmlstring + "\t\t" + @"<AxisX>";
            // Each ~!~NAME~!~ marker is a key that UpdateXML replaces. Renaming a marker here
            // means renaming the matching Replace call there, or the marker text shows up in the
            // chart.
            xmlstring = xmlstring + "\t\t\t" + @"<Title>~!~XAXISTITLE~!~</Title>";
            xmlstring = xmlstring + "\t\t\t" + @"<GroupingType>None</GroupingType>";
            xmlstring = xmlstring + "\t\t\t" + @"<HasMajorGridLines>True</HasMajorGridLines>";
            xmlstring = xmlstring + "\t\t\t" + @"<CategoryType>String</CategoryType>";
            xmlstring = xmlstring + "\t\t\t" + @"<Decimals>4</Decimals>";
            xmlstring = xmlstring + "\t\t\t" + @"<Scale>";
            xmlstring = xmlstring + "\t\t\t\t" + @"<AutoMaximum>True</AutoMaximum>";
            xmlstring = xmlstring + "\t\t\t\t" + @"<AutoMinimum>True</AutoMinimum>";
            xmlstring = xmlstring + "\t\t\t\t" + @"<Maximum>100</Maximum>";
            xmlstring = xmlstring + "\t\t\t\t" + @"<Minimum>0</Minimum>";
            xmlstring = xmlstring + "\t\t\t" + @"</Scale>";
            xmlstring = xmlstring + "\t\t" + @"</AxisX>";
            xmlstring = xmlstring + "\t\t" + @"<AxisY>";
            xmlstring = xmlstring + "\t\t\t" + @"<Title>~!~YAXISTITLE~!~</Title>";
            xmlstring = xmlstring + "\t\t\t" + @"<Type>Primary</Type>";
            xmlstring = xmlstring + "\t\t\t" + @"<GroupingType>None</GroupingType>";
            xmlstring = xmlstring + "\t\t\t" + @"<DataType>Number</DataType>";
            xmlstring = xmlstring + "\t\t\t" + @"<Scale>";
            xmlstring = xmlstring + "\t\t\t\t" + @"<AutoMaximum>True</AutoMaximum>";
            xmlstring = xmlstring + "\t\t\t\t" + @"<AutoMinimum>True</AutoMinimum>";
            xmlstring = xmlstring + "\t\t\t\t" + @"<Maximum>100</Maximum>";
            xmlstring = xmlstring + "\t\t\t\t" + @"<Minimum>0</Minimum>";
            xmlstring = xmlstring + "\t\t\t" + @"</Scale>";
            xmlstring = xmlstring + "\t\t" + @"</AxisY>";

            xmlstring = xmlstring + "\t\t" + @"<Series>";
            xmlstring = xmlstring + "\t\t\t" + @"<DataSeries RenderAs=""XY(Scatter)"" SubChartType=""Scatter Line with Markers"" SeriesName=""~!~INPUTNAME~!~"" DataType=""String"" YearData=""false"">";
            xmlstring = xmlstring + "\t\t\t\t" + @"<DataPoints>~!~DATAPOINTS~!~</DataPoints>";
            xmlstring = xmlstring + "\t\t\t\t" + @"<TrendLines>";
            xmlstring = xmlstring + "\t\t\t\t\t" + @"<Enabled>True</Enabled>";
            xmlstring = xmlstring + "\t\t\t\t\t" + @"<Type>Unknown</Type>";
            xmlstring = xmlstring + "\t\t\t\t\t" + @"<ShowEquation>True</ShowEquation>";
            xmlstring = xmlstring + "\t\t\t\t\t" + @"<ShowR2>True</ShowR2>";
            xmlstring = xmlstring + "\t\t\t\t\t" + @"<Decimals>4</Decimals>";
            // These three named trend line points carry fixed values and are written into every
            // chart, whatever data is passed in.
            xmlstring = xmlstring + "\t\t\t\t\t" + @"<TrendLinePoints Enabled=""1"">";
            xmlstring = xmlstring + "\t\t\t\t\t\t" + @"<TrendLinePoint Name=""Optimistic"" Value=""8""/>";
            xmlstring = xmlstring + "\t\t\t\t\t\t" + @"<TrendLinePoint Name=""Pessimistic"" Value=""14""/>";
            xmlstring = xmlstring + "\t\t\t\t\t\t" + @"<TrendLinePoint Name=""Current"" Value=""10""/>";
            xmlstring = xmlstring + "\t\t\t\t\t" + @"</TrendLinePoints>";
            xmlstring = xmlstring + "\t\t\t\t" + @"</TrendLines>";
            xmlstring = xmlstring + "\t\t\t\t" + @"<Marker>";
            xmlstring = xmlstring + "\t\t\t\t\t" + @"<Size>7</Size>";
            xmlstring = xmlstring + "\t\t\t\t" + @"</Marker>";
            xmlstring = xmlstring + "\t\t\t" + @"</DataSeries>";
            xmlstring = xmlstring + "\t\t" + @"</Series>";
            
            xmlstring = xmlstring + "\t\t" + @"<Legend>";
            xmlstring = xmlstring + "\t\t\t" + @"<Enabled>True</Enabled>";
            xmlstring = xmlstring + "\t\t" + @"</Legend>";

            xmlstring = xmlstring + "\t" + @"</Chart>";
            xmlstring = xmlstring + @"</Charts>";
            
            this.xmlString = xmlstring;
        }
    }
}
