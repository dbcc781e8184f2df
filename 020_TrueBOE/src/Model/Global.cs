/*
 * Holds shared static state and helpers for the application. These include the application and
 * license information built at type initialization, enums for project and resource types, and file
 * helpers that delete files or refuse while a report file is open. There is also date and number
 * math, Excel number formats, Word text styles and a chart XML template with placeholders. It
 * defines small holder classes for table rows, mapped JSON objects and report row ranges. All
 * fields are public and static and can be changed, so any value set here is seen by every caller
 * in the process.
 */
using LicenseManager;
using Microsoft.Office.Interop.Word;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Reflection;
using AldaVio;

namespace TrueBOE.Model
{
    public class Global
    {
        #region Application information
        /// <summary>
        /// Static field initializers run in the order they appear in the text. This field must stay
        /// above LicenseInfo, which reads ApplicationInfo.CountryCode; if the two were swapped,
        /// ApplicationInfo would still be null at that point and type initialization would throw.
        /// </summary>
        public static ApplicationInfo ApplicationInfo = new ApplicationInfo(Assembly.GetExecutingAssembly());
        public static LicenseInfo LicenseInfo = new LicenseInfo(CPLicenseManager.FRAMEWORK_ENTITY_TYPE_BOEEXPRESS_M, ApplicationInfo.CountryCode);
        #endregion
        /// <summary>
        /// UNKNOWN is pinned to -1, so the members after it count up from zero: TPPRJ is 0, TPPRT
        /// is 1 and DATABASE is 2.
        /// </summary>
        public enum ProjectTypes
        {
            UNKNOWN = -1,
            TPPRJ,
            TPPRT,
            DATABASE,
        }

        /// <summary>
        /// Each value is set explicitly, so casts to and from int keep working if members are
        /// reordered.
        /// </summary>
        public enum ResourceType
        {
            Labor = 0,
            Material = 1,
            OtherCost = 2,
            Unknown = 3,
            Direct = 4,
        }
        /// <summary>
        /// Matches case-insensitively, so "MATERIAL" and "material" both give Material; labor is
        /// matched against NameDefinition.Labor. Null, empty and any text not listed give Unknown.
        /// The method never returns Direct.
        /// </summary>
        public static ResourceType GetResourceType(string resourceTypeString)
        {
            if (string.IsNullOrEmpty(resourceTypeString))
            {
                return ResourceType.Unknown;
            }
            else if (string.Compare(resourceTypeString, NameDefinition.Labor, true) == 0)
            {
                return ResourceType.Labor;
            }
            else if (string.Compare(resourceTypeString, "Material", true) == 0)
            {
                return ResourceType.Material;
            }
            else if (string.Compare(resourceTypeString, "Other Cost", true) == 0)
            {
                return ResourceType.OtherCost;
            }
            else
            {
                return ResourceType.Unknown;
            }
        }

        #region Common Methods
        public static void DeleteFiles(string path, string extensionName)
        {
            // The search pattern is "*" followed by the extension, so a call with ".tmp" deletes
            // every file in the top folder whose name ends that way. Subfolders are not searched.
            string[] cur_files = Directory.GetFiles(path, "*" + extensionName);
            foreach (string cur_file in cur_files)
            {
                File.Delete(cur_file);
            }
        }

        /// <summary>
        /// Only the year and month parts are used; days are ignored. For a start in month 3 of one
        /// year and an end in month 11 of the year before, the total is 12 × 1 + (3 − 11) = 4.
        /// Math.Abs makes the result the same whichever date is passed first.
        /// </summary>
        public static int GetMonthDifference(DateTime startDate, DateTime endDate)
        {
            int yearDifference = startDate.Year - endDate.Year;
            int monthDifference = startDate.Month - endDate.Month;
            int total = (12 * yearDifference) + monthDifference;//this total may be negative.
            return Math.Abs(total);
        }

        public static string DateTimeFormat = "MMM/yyyy";

        /// <summary>
        /// Clean up all reports with same name.
        /// </summary>
        /// <param name="folerPath">The folder path</param>
        /// <param name="fileName">The report name</param>
        public static string DeleteAllReportFiles(string folerPath, string fileName)
        {
            DirectoryInfo di = new DirectoryInfo(folerPath);
            foreach (FileInfo fi in di.GetFiles())
            {
                // Checks only exact, case-sensitive matches of the report name plus the Word or
                // the Excel extension, so other files in the folder are left alone.
                if (fi.Name == fileName + NameDefinition.ExtensionDOCX ||
                    fi.Name == fileName + NameDefinition.ExtensionExcel)
                {
                    if (IsFileLocked(fi.FullName))
                    {
                        // Stops at the first locked file and returns a message for the user.
                        // Matching files met before it in the listing have already been deleted.
                        // An empty string is the only sign that every match was removed.
                        return "File \"" + fi.FullName + "\" is in use. " +
                            "Please close it first, then click \"OK\" button to continue.";
                    }
                    fi.Delete();
                }
            }
            return "";
        }

        public static bool IsFileLocked(string filename)
        {
            FileStream stream = null;
            bool isLocked = false;
            try
            {
                // FileShare.None makes the open fail with an IOException if any other process has
                // the file open, and that failure is read as "locked". Exceptions of other types
                // are not caught here and reach the caller.
                stream = File.Open(filename, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None);
            }
            catch (IOException)
            {
                isLocked = true;
            }
            finally
            {
                if (stream != null)
                {
                    stream.Close();
                }
            }
            return isLocked;
        }

        public static double RoundToSignificantDigits(double d, int sigDigits)
        {
            // Zero is returned early because Math.Log10(0) is negative infinity and would spoil
            // the scale.
            if (d == 0)
            {
                return 0;
            }

            // The scale is the power of ten just above the magnitude of the number, which moves
            // the value into the range [0.1, 1) before rounding. For d = 1234.5 and sigDigits = 2:
            // Log10 is about 3.09, floor plus one is 4, so scale is 10000. Then 0.12345 rounds to
            // 0.12, and the result is 1200. The sign stays in d / scale, so negative numbers round
            // the same way.
            double scale = Math.Pow(10, Math.Floor(Math.Log10(Math.Abs(d))) + 1);
            return scale * Math.Round(d / scale, sigDigits);
        }

        public static int Precision = 15;
        public static uint TrendlineEquationDecimals = 15;
        #endregion

        #region Excel Parameters

        #region Excel Font type and size
        /// <summary>
        /// These are Excel number format codes: whole dollars with thousands separators, a
        /// percentage with two decimals, and "@" to make a cell hold text.
        /// </summary>
        public static string CurrencyFormat = "$#,##0";
        public static string PercentageFormat = "#0.00%";
        public static string TextFormat = "@";
        #endregion

        #region WorkSheet Name
        /// <summary>
        /// Matches Excel's 31-character limit on worksheet tab names; longer names must be
        /// shortened before they are used as sheet names.
        /// </summary>
        public static int MaxWorksheetTabNamelength = 31;
        #endregion
        #endregion 

        #region Print to Word
        /// <summary>
        /// Each Word text style pairs two numbers with a Word style name and left paragraph
        /// alignment.
        /// </summary>
        public static TextConfiguration TitleStyle = new TextConfiguration(18, 1, "Normal", WdParagraphAlignment.wdAlignParagraphLeft);
        public static TextConfiguration Heading1Style = new TextConfiguration(16, 1, "Heading 1",WdParagraphAlignment.wdAlignParagraphLeft);
        public static TextConfiguration Heading2Style = new TextConfiguration(16, 0, "Heading 2", WdParagraphAlignment.wdAlignParagraphLeft);
         public static TextConfiguration Heading3Style = new TextConfiguration(16, 0, "Heading 3",WdParagraphAlignment.wdAlignParagraphLeft);
         public static TextConfiguration Heading4Style = new TextConfiguration(16, 0, "Heading 4",WdParagraphAlignment.wdAlignParagraphLeft);
        public static TextConfiguration ParagraphHeaderStyle = new TextConfiguration(16, 0, "Normal",WdParagraphAlignment.wdAlignParagraphLeft);
        public static TextConfiguration NormalStyle = new TextConfiguration(12, 0, "Normal",WdParagraphAlignment.wdAlignParagraphLeft);
        #endregion

        #region Constants
        public static string FTEConstant = "160";
        #endregion

        #region Chart Parameters & File Paths

        #region Chart xml template
        /// <summary>
        /// The template marks the spots to fill as ~!~NAME~!~ tokens: axis titles, sub-chart type,
        /// input name, data points, trendline type, finding data, statistics points and chart
        /// configuration. These must be replaced before the XML is used. The chart configuration
        /// token sits inside a JSON object under the key chartConfiguration, so it must be filled
        /// with valid JSON.
        /// </summary>
        public static string ChartXMLTemplateString = "<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?>\r\n          <Charts>\r\n          \t<Chart>\r\n          \t\t<GlobalSetting>\r\n          \t\t\t<GradientDegree>0.3</GradientDegree>\r\n          \t\t\t<GradientStyle>2</GradientStyle>\r\n          \t\t\t<GradientVariant>4</GradientVariant>\r\n          \t\t</GlobalSetting>\r\n          \t\t<AxisX>\r\n          \t\t\t<Title>~!~XAXISTITLE~!~</Title>\r\n          \t\t\t<GroupingType>None</GroupingType>\r\n          \t\t\t<HasMajorGridLines>True</HasMajorGridLines>\r\n          \t\t\t<CategoryType>String</CategoryType>\r\n          \t\t\t<Decimals>4</Decimals>\r\n          \t\t\t<Scale>\r\n          \t\t\t\t<AutoMaximum>True</AutoMaximum>\r\n          \t\t\t\t<AutoMinimum>True</AutoMinimum>\r\n          \t\t\t\t<Maximum>100</Maximum>\r\n          \t\t\t\t<Minimum>0</Minimum>\r\n          \t\t\t</Scale>\r\n          \t\t</AxisX>\r\n          \t\t<AxisY>\r\n          \t\t\t<Title>~!~YAXISTITLE~!~</Title>\r\n          \t\t\t<Type>Primary</Type>\r\n          \t\t\t<GroupingType>None</GroupingType>\r\n          \t\t\t<DataType>Number</DataType>\r\n          \t\t\t<Scale>\r\n          \t\t\t\t<AutoMaximum>True</AutoMaximum>\r\n          \t\t\t\t<AutoMinimum>True</AutoMinimum>\r\n          \t\t\t\t<Maximum>100</Maximum>\r\n          \t\t\t\t<Minimum>0</Minimum>\r\n          \t\t\t</Scale>\r\n          \t\t</AxisY>\r\n          \t\t<Series>\r\n          \t\t\t<DataSeries RenderAs=\"XY(Scatter)\" SubChartType=\"~!~SUBCHARTTYPE~!~\" SeriesName=\"~!~INPUTNAME~!~\" DataType=\"String\" YearData=\"false\">\r\n          \t\t\t\t<DataPoints>~!~DATAPOINTS~!~</DataPoints>\r\n          \t\t\t\t<TrendLines>\r\n          \t\t\t\t\t<Enabled>True</Enabled>\r\n          \t\t\t\t\t<Type>~!~TRENDLINETYPE~!~</Type>\r\n          \t\t\t\t\t<ShowEquation>True</ShowEquation>\r\n          \t\t\t\t\t<ShowR2>True</ShowR2>\r\n          \t\t\t\t\t<Decimals>4</Decimals>\r\n          \t\t\t\t</TrendLines>\r\n          \t\t\t\t<Marker>\r\n          \t\t\t\t\t<Size>0</Size>\r\n          \t\t\t\t</Marker>\r\n          \t\t\t</DataSeries>\r\n          \t\t</Series>\r\n          \t\t<Legend>\r\n          \t\t\t<Enabled>True</Enabled>\r\n          \t\t</Legend>\r\n               <FindingData>\r\n                    ~!~FINDINGDATA~!~\r\n               </FindingData>\r\n               <StatisticsPoints>\r\n                     ~!~STATISTICSPOINTS~!~\r\n               </StatisticsPoints >\r\n          \t\t<ChartConfiguration>\r\n          \t\t\t{\"chartConfiguration\":~!~CHARTCONFIGURATION~!~}\r\n          \t\t</ChartConfiguration>\r\n          \t</Chart>\r\n          </Charts>";
        #endregion

        /// <summary>
        /// The trendline equation names are kept as plain strings, so any comparison with them
        /// depends on exact spelling.
        /// </summary>
        public static class EquationType
        {
            public static string BestR2 = "Best R2";
            public static string Exponential = "Exponential";
            public static string Linear = "Linear";
            public static string Logarithmic = "Logarithmic";
            public static string Polynomial = "Polynomial";
            public static string Power = "Power";
        }

        #endregion

        #region parameter
        /// <summary>
        /// Shared by the whole process and never cleared here, so whoever fills it must reset it
        /// before a new run, or the old entries stay.
        /// </summary>
        public static List<String> FirstLevels = new List<string>();//This parameter is used to keep the results of the first loop of the BOE database.
        #endregion 

        #region defined only for TPApp update test project model.

        /// <summary>
        /// Pairs a JSON object with a Type, so a reader can tell what type the object's data should
        /// be read as.
        /// </summary>
        public class MappedObject//this class is to keep mapped database json object & its date type.
        {
            public JObject MappedJObject { get; set; }
            public Type DataType { get; set; }
            public MappedObject(JObject mappedJObject, Type dataType)
            {
                this.MappedJObject = mappedJObject;
                this.DataType = dataType;
            }
        }

        /// <summary>
        /// Pairs a column's position with its name, so a column can be looked up either way.
        /// </summary>
        public class ColumnIndexName//in database table read out need;
        {
            public int Index { get; set; }
            public string Name { get; set; }
            public ColumnIndexName(int index, string name)
            {
                this.Index = index;
                this.Name = name;
            }
        }

        /// <summary>
        /// This is used when calcType is WBS, 
        /// ---In set calculation type, it can help to find a WBS row index among the table
        /// ---In prepare for the whole report generation, it can help to find the activityForTheWBS or resource for the activity.
        /// </summary>
        public class WBSActResRows
        {
            /// <summary>
            /// Groups one activity row with the resource rows under it. ActRow stays null and
            /// ResRows stays empty until they are filled.
            /// </summary>
            public DataRow ActRow { get; set; }
            public List<DataRow> ResRows { get; set; }
            public WBSActResRows()
            {
                this.ActRow = null;
                this.ResRows = new List<DataRow>();
            }
        }

        public class ActivityMappingReportRowData//in generate sub report for the mapped & unmapped resoure (cost, no labor)
        {
            /// <summary>
            /// Keeps labor and cost values as parallel lists, with the mapping item name and
            /// activity name to go with them.
            /// </summary>
            public List<double> Labors { get; set; }
            public List<double> Costs { get; set; }
            public string MappingItemName { get; set; }
            public string ActivityName { get; set; }
            public ActivityMappingReportRowData()
            {
                this.Labors = new List<double>();
                this.Costs = new List<double>();
            }
        }

        public enum WBSReportLevelEnum
        {
            Activity = 0,
            Resource = 1,
        }

        public class StartEndRow//in activity - resource mappaing report, set up cells inside the cell.
        {
            /// <summary>
            /// StartRow and EndRow start at -1 to mean "not set yet", and TotalCost starts at zero
            /// so it can be added to directly.
            /// </summary>
            public int StartRow { get; set; }
            public int EndRow { get; set; }
            public double TotalCost { get; set; }
            public StartEndRow()
            {
                this.StartRow = -1;
                this.EndRow = -1;
                this.TotalCost = 0.0;
            }
        }
        #endregion
    }
}
