using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PRICEChartLibrary;
using Trendline;

namespace TrueBOE.Model
{
    /// <summary>
    /// One cost object's sensitivity from TruePlanning: how each Y item (an activity, or an
    /// activity:resource pair) changes as the X item (an input) steps through its values. Calculate
    /// fits the CER of each Y item and keeps it in XItemYItemToBytesDict.
    /// </summary>
    public class Sensitivity
    {
        [JsonProperty(PropertyName = "findingContentId")]
        public string findingContentId { get; set; } = string.Empty;
        [JsonProperty(PropertyName = "inputName")]
        public string InputName { get; set; } = string.Empty;
        [JsonProperty(PropertyName = "inputDescription")]
        public string InputDescription { get; set; } = string.Empty;
        [JsonProperty(PropertyName = "inputNotes")]
        public string InputNotes { get; set; } = string.Empty;
        [JsonProperty(PropertyName = "defaultValue")]
        public double DefaultValue { get; set; }
        [JsonProperty(PropertyName = "currentValue")]
        public SensitivityPoint CurrentValue { get; set; } = new SensitivityPoint();
        [JsonProperty(PropertyName = "xAxisItemName")]
        public string XAxisItemName { get; set; } = string.Empty;
        [JsonProperty(PropertyName = "xAxisItemShortName")]
        public string XAxisItemShortName { get; set; } = string.Empty;
        [JsonProperty(PropertyName = "yAxisItemName")]
        public string YAxisItemName { get; set; } = string.Empty;
        [JsonProperty(PropertyName = "yAxisItemShortName")]
        public string YAxisItemShortName { get; set; } = string.Empty;
        /// <summary>The steps of the X item, each with the value of every Y item.</summary>
        [JsonProperty(PropertyName = "points")]
        public List<SensitivityPoint> Points { get; set; } = new List<SensitivityPoint>();

        /// <summary>(X item name, Y item name) to the CER fitted for that pair.</summary>
        [JsonIgnore]
        public Dictionary<Tuple<string, string>, SensitivityResult> XItemYItemToBytesDict { get; } = new Dictionary<Tuple<string, string>, SensitivityResult>();

        public static Sensitivity FromJson(string json)
        {
            return JsonConvert.DeserializeObject<Sensitivity>(json);
        }

        /// <summary>
        /// Fits the equation of the chosen type to each Y item's points, solves it at the current X
        /// value, compares it with the historical data of findingData (a JSON array of rows of name,
        /// X value and Y value) and, when charts are shown, draws the chart.
        /// </summary>
        public void Calculate(string findingData, Options options, PRICEChartControl chartControl)
        {
            XItemYItemToBytesDict.Clear();
            List<string> yItems = Points.SelectMany(p => p.YValues.Keys).Distinct().ToList();
            foreach (string yItem in yItems)
            {
                List<SensitivityPoint> points = Points.Where(p => p.YValues.ContainsKey(yItem)).ToList();
                var result = new SensitivityResult();
                result.XValue = CurrentValue.XAxisValue;
                TrendLineClass trendline = TrendlineEngine.CalculateTrendline(
                    points.Select(p => (double?)p.XAxisValue).ToList(), points.Select(p => (double?)p.YValues[yItem]).ToList(), Global.TrendlineEquationDecimals);
                if (trendline != null)
                {
                    trendline.TrendLineType = GetTrendLineType(options.EquationType, trendline);
                    result.LiteralEquation = GetLiteralEquation(trendline);
                    result.Equation = trendline.TrendLineType + " : " + trendline.EquationForm;
                    result.CalculatedYValue = trendline.SolveForYValue(result.XValue);
                }
                result.HistoricalData = GetHistoricalData(findingData, yItem);
                if (result.HistoricalData != null && trendline != null)
                {
                    result.ExpectedYValue = result.HistoricalData.AsEnumerable().Select(r => trendline.SolveForYValue(r.Field<double>(1))).ToList();
                }
                if (options.ShowChart && chartControl != null)
                {
                    result.Bytes = DrawChart(chartControl, yItem, points, trendline, options);
                }
                XItemYItemToBytesDict[new Tuple<string, string>(XAxisItemName, yItem)] = result;
            }
        }

        private static TrendLineType GetTrendLineType(string equationType, TrendLineClass trendline)
        {
            if (equationType == Global.EquationType.Exponential) return TrendLineType.Exponential;
            if (equationType == Global.EquationType.Logarithmic) return TrendLineType.Log;
            if (equationType == Global.EquationType.Polynomial) return TrendLineType.Polynomial2;
            if (equationType == Global.EquationType.Power) return TrendLineType.Power;
            if (equationType == Global.EquationType.Linear) return TrendLineType.Linear;
            string best = trendline.GetBestShownR2TrendlineTypeName();
            return best == string.Empty ? TrendLineType.Linear : (TrendLineType)Enum.Parse(typeof(TrendLineType), best);
        }

        /// <summary>The fitted equation with explicit operators, as a worksheet formula takes it: "y = 10*x + 5".</summary>
        private static string GetLiteralEquation(TrendLineClass trendline)
        {
            string[] c = trendline.Coefficients.Select(v => v.ToString("R", CultureInfo.InvariantCulture)).ToArray();
            if (c.Length == 0)
            {
                return string.Empty;
            }
            switch (trendline.TrendLineType)
            {
                case TrendLineType.Linear: return $"y = {c[0]}*x + {c[1]}";
                case TrendLineType.Log: return $"y = {c[0]}*LN(x) + {c[1]}";
                case TrendLineType.Exponential: return $"y = {c[0]}*EXP({c[1]}*x)";
                case TrendLineType.Power: return $"y = {c[0]}*x^{c[1]}";
                case TrendLineType.Polynomial2: return $"y = {c[0]}*x^2 + {c[1]}*x + {c[2]}";
                case TrendLineType.Polynomial3: return $"y = {c[0]}*x^3 + {c[1]}*x^2 + {c[2]}*x + {c[3]}";
                default: return $"y = {c[0]} + {c[1]}*x^{c[2]}";
            }
        }

        private DataTable GetHistoricalData(string findingData, string yItem)
        {
            if (string.IsNullOrWhiteSpace(findingData))
            {
                return null;
            }
            var table = new DataTable();
            table.Columns.Add(NameDefinition.Name, typeof(string));
            table.Columns.Add(XAxisItemName, typeof(double));
            table.Columns.Add(yItem, typeof(double));
            foreach (JArray row in JArray.Parse(findingData).OfType<JArray>())
            {
                table.Rows.Add(row[0].ToString(), row[1].ToObject<double>(), row[2].ToObject<double>());
            }
            return table;
        }

        private byte[] DrawChart(PRICEChartControl chartControl, string yItem, List<SensitivityPoint> points, TrendLineClass trendline, Options options)
        {
            string dataPoints = string.Concat(points.Select(p => string.Format(CultureInfo.InvariantCulture,
                "<DataPoint XValue=\"{0}\" YValue=\"{1}\" AxisLable=\"{0}\"/>", p.XAxisValue, p.YValues[yItem])));
            string xml = Global.ChartXMLTemplateString
                .Replace("~!~XAXISTITLE~!~", SecurityElement.Escape(XAxisItemName))
                .Replace("~!~YAXISTITLE~!~", SecurityElement.Escape(yItem))
                .Replace("~!~SUBCHARTTYPE~!~", string.Empty)
                .Replace("~!~INPUTNAME~!~", SecurityElement.Escape(InputName))
                .Replace("~!~DATAPOINTS~!~", dataPoints)
                .Replace("~!~TRENDLINETYPE~!~", options.ShowCEREquation && trendline != null ? trendline.TrendLineType.ToString() : string.Empty)
                .Replace("~!~FINDINGDATA~!~", string.Empty)
                .Replace("~!~STATISTICSPOINTS~!~", string.Empty)
                .Replace("~!~CHARTCONFIGURATION~!~", "{}");
            string fileName = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".png");
            try
            {
                chartControl.ExportChartImage(xml, fileName, 800, 600);
                return File.ReadAllBytes(fileName);
            }
            finally
            {
                File.Delete(fileName);
            }
        }
    }

    /// <summary>One step of a sensitivity: the X value and the value of each Y item there.</summary>
    public class SensitivityPoint
    {
        [JsonProperty(PropertyName = "xAxisValue")]
        public double XAxisValue { get; set; }
        [JsonProperty(PropertyName = "yValues")]
        public Dictionary<string, double> YValues { get; set; } = new Dictionary<string, double>();
    }

    /// <summary>The CER fitted for one X item and Y item, solved at the current X value.</summary>
    public class SensitivityResult
    {
        public string LiteralEquation { get; set; } = string.Empty;
        public string Equation { get; set; } = string.Empty;
        public double XValue { get; set; }
        public double CalculatedYValue { get; set; }
        /// <summary>The chart picture (PNG), or null when charts are not shown.</summary>
        public byte[] Bytes { get; set; }
        /// <summary>Historical data: name, X value and Y value.</summary>
        public DataTable HistoricalData { get; set; }
        /// <summary>The equation's Y value at each historical X value.</summary>
        public List<double> ExpectedYValue { get; set; } = new List<double>();

        public bool HasValidEquation()
        {
            return !string.IsNullOrEmpty(LiteralEquation);
        }
    }
}
