/*
 * Holds the report-generation settings edited in an Xceed WPF PropertyGrid, where category, order,
 * description and read-only attributes decide how each property appears. The setters of ShowChart,
 * ShowHistoricalData and WBSActRes lock or unlock dependent properties by rewriting the private
 * flag of their ReadOnlyAttribute through TypeDescriptor and reflection, and they clear dependents
 * that are switched off. RefreshProperties.All on those trigger properties asks the grid to
 * re-read every property after a change. Because these setters cascade, the order of assignments
 * in Clear, Clone and Copy matters. EquationTypeConverter limits EquationType to a fixed dropdown
 * list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Xceed.Wpf.Toolkit.PropertyGrid;
using Xceed.Wpf.Toolkit.PropertyGrid.Attributes;


using System.ComponentModel;

namespace TrueBOE.Model
{
    using EquationType = Global.EquationType;


    /// <summary>
    /// Fixes the order in which the grid lists the categories, from CER Chart first to Experimental
    /// Features seventh.
    /// </summary>
    [CategoryOrder("CER Chart", 1)]
    [CategoryOrder("Historical Data", 2)]
    [CategoryOrder("Input Diff", 3)]
    [CategoryOrder("Report Contents", 4)]
    [CategoryOrder("Report Level", 5)]
    [CategoryOrder("Table of Contents", 6)]
    [CategoryOrder("Experimental Features", 7)]
    public class Options
    {
        #region Properties
        #region CER Chart

        [Category("CER Chart")]
        [DisplayName("Show Chart")]
        [PropertyOrder(1)]
        [Description("This option controls whether charts are shown in the report.")]
        [RefreshProperties(RefreshProperties.All)]
        public bool ShowChart
        {
            get
            {
                return _showChart;
            }

            set
            {
                _showChart = value;
                // Looks up ShowCEREquation's descriptor, takes its ReadOnlyAttribute and sets the
                // non-public field named by ReadOnlyFieldName, so the property is read-only
                // exactly when the chart is off. The name must match a property exactly, or the
                // lookup yields null and the next line throws. The attribute is looked up through
                // the type, not the instance.
                var property = TypeDescriptor.GetProperties(GetType())["ShowCEREquation"];
                var attribute = (ReadOnlyAttribute)property.Attributes[typeof(ReadOnlyAttribute)];
                var isReadOnly = attribute.GetType().GetField(ReadOnlyFieldName,
                System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
                isReadOnly.SetValue(attribute, !_showChart);

                // Same lock for ShowHistoricalData, tied to the same chart flag.
                property = TypeDescriptor.GetProperties(GetType())["ShowHistoricalData"];
                attribute = (ReadOnlyAttribute)property.Attributes[typeof(ReadOnlyAttribute)];
                isReadOnly = attribute.GetType().GetField(ReadOnlyFieldName,
                System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
                isReadOnly.SetValue(attribute, !_showChart);

                // Switching the chart off also clears both dependents, and ShowHistoricalData =
                // false runs its own setter, which clears and locks ShowHistoricalDataStatistics
                // too. Example: ShowChart = false leaves all three false and read-only. Switching
                // the chart back on only unlocks ShowCEREquation and ShowHistoricalData and
                // restores no values, so the statistics flag stays locked.
                if (_showChart == false)
                {
                    ShowCEREquation = false;
                    ShowHistoricalData = false;
                }
            }
        }

        private bool _showChart;

        /// <summary>
        /// The private field behind ReadOnlyAttribute.IsReadOnly: "isReadOnly" in the .NET
        /// Framework, the property's backing field under Mono.
        /// </summary>
        private static readonly string ReadOnlyFieldName =
            typeof(ReadOnlyAttribute).GetField("isReadOnly", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance) != null
                ? "isReadOnly" : "<IsReadOnly>k__BackingField";

        /// <summary>
        /// Starts read-only by attribute; the ShowChart setter unlocks it, which already happens in
        /// the constructor because Clear sets ShowChart to true.
        /// </summary>
        [Category("CER Chart")]
        [DisplayName("Show CER Equation")]
        [PropertyOrder(2)]
        [Description("This option controls whether equations are shown on the charts.")]
        [ReadOnly(true)]
        public bool ShowCEREquation
        {
            get; set;
        }

        /// <summary>
        /// It is both a dependent of ShowChart and a trigger for ShowHistoricalDataStatistics, so
        /// it carries RefreshProperties.All as well as ReadOnly(true).
        /// </summary>
        [Category("CER Chart")]
        [DisplayName("Show Historical Data")]
        [PropertyOrder(3)]
        [Description("This option controls whether applicable, historical data is shown on the charts.")]
        [ReadOnly(true)]
        [RefreshProperties(RefreshProperties.All)]
        public bool ShowHistoricalData
        {
            get
            {
                return _showHistoricalData;
            }

            set
            {
                _showHistoricalData = value;
                // Unlocks ShowHistoricalDataStatistics only while historical data is shown.
                var property = TypeDescriptor.GetProperties(GetType())["ShowHistoricalDataStatistics"];
                var attribute = (ReadOnlyAttribute)property.Attributes[typeof(ReadOnlyAttribute)];
                var isReadOnly = attribute.GetType().GetField(ReadOnlyFieldName,
                System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
                isReadOnly.SetValue(attribute, !_showHistoricalData);

                // Turning historical data off clears the statistics flag; turning it on leaves
                // that flag as it was.
                if (_showHistoricalData == false)
                {
                    ShowHistoricalDataStatistics = false;
                }
            }
        }

        private bool _showHistoricalData;

        /// <summary>
        /// Editable only while ShowHistoricalData is true; Clear leaves it locked because it sets
        /// ShowHistoricalData to false.
        /// </summary>
        [Category("CER Chart")]
        [DisplayName("Show Historical Data Statistics")]
        [PropertyOrder(4)]
        [Description("This option controls whether statistics, associated with the historical data, are shown on the charts.")]
        [ReadOnly(true)]
        public bool ShowHistoricalDataStatistics
        {
            get; set;
        }
        #endregion CER Chart

        #region Historical Data
        [Category("Historical Data")]
        [DisplayName("Show Data Table")]
        [Description("This option controls whether a table with data points from the historical data is included in the report.")]
        public bool ShowHistoricalDataTable
        {
            get; set;
        }
        #endregion Historical Data

        #region Input Diff
        [Category("Input Diff")]
        [DisplayName("Include Input Diff")]
        [Description("This option controls whether a table with inputs, whose values differ from the model defaults, is included in the report.")]
        public bool IncludeInputDiff
        {
            get; set;
        }

        #endregion Input Diff

        #region Report Contents
        [Category("Report Contents")]
        [DisplayName("Executable Excel")]
        [Description("This option controls whether the generated Excel file contains executable equations for each resource row's labor. " +
                     "Turning this off will generate each row's labor as static values but will decrease the time to complete the report generation.")]
        public bool ExecutableExcel
        {
            get; set;
        } = true;

        /// <summary>
        /// Locked by its own attribute, and no setter in this class unlocks it; SetReadOnly with
        /// this property's name and false is the way to make it editable.
        /// </summary>
        [Category("Report Contents")]
        [DisplayName("WBS Activity/Resource")]
        [Description("This option controls whether WBS activities and resources are used in the report's contents. " +
                     "This option requires all mappings to be performed at the lowest WBS level for an accurate report and contents will be displayed at the next level up.")]
        [ReadOnly(true)]
        [RefreshProperties(RefreshProperties.All)]
        public bool WBSActRes
        {
            get
            {
                return _WBSActRes;
            }

            set
            {
                _WBSActRes = value;
                // The polarity is the reverse of ShowChart's: turning WBS activities on forces
                // FirstLevel off and locks it, while turning them off unlocks FirstLevel without
                // restoring its old value. Example: FirstLevel true, then WBSActRes = true gives
                // FirstLevel false and read-only.
                if (_WBSActRes && FirstLevel)
                {
                    FirstLevel = false;
                }
                var property = TypeDescriptor.GetProperties(GetType())["FirstLevel"];
                var attribute = (ReadOnlyAttribute)property.Attributes[typeof(ReadOnlyAttribute)];
                var isReadOnly = attribute.GetType().GetField(ReadOnlyFieldName,
                System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
                isReadOnly.SetValue(attribute, _WBSActRes);
            }
        }

        private bool _WBSActRes;
        #endregion Report Contents

        #region Report Level
        /// <summary>
        /// Editable only while WBSActRes is false; the constructor unlocks it through Clear's
        /// WBSActRes = false.
        /// </summary>
        [Category("Report Level")]
        [DisplayName("First Level")]
        [Description("This option controls whether the WBS's first level is used for grouping in the report's contents.")]
        [ReadOnly(true)]
        public bool FirstLevel
        {
            get; set;
        }
        #endregion Report Level

        #region Table of Contents

        [Category("Table of Contents")]
        [DisplayName("Activity")]
        [Description("This option controls whether the table of contents includes entries at the mapped activity level as well.")]
        public bool ActivityTOC
        {
            get; set;
        }
        #endregion Table of Contents

        #region Experimental Features
        /// <summary>
        /// Locked by attribute and never unlocked by code in this class; SetReadOnly is the route
        /// to make it editable.
        /// </summary>
        [Category("Experimental Features")]
        [DisplayName("ProPricer Export")]
        [Description("This experimental feature generates 5 files (.tsk, .csv, .ddr, .bur, .xml) for use in ProPricer. It is only enabled if there is a mapping selected.")]
        [ReadOnly(true)]
        [RefreshProperties(RefreshProperties.All)]
        public bool ProPricerEnableExport
        {
            get;
            set;
        } = false;

        #endregion Experimental Features
        #region Equation Type
        /// <summary>
        /// Stored as a plain string; the converter restricts grid input to the six
        /// Global.EquationType values.
        /// </summary>
        [Category("Equation Type")]
        [DisplayName("Equation Type")]
        [Description("Please select the type of equation.")]
        [TypeConverter(typeof(EquationTypeConverter))]
        public string EquationType
        {
            get;
            set;
        }
        #endregion Equation Type

        #region Miscellaneous
        /// <summary>
        /// Controls the display of the resource row so we can globally control the report
        /// </summary>
        [Browsable(false)]
        [Category("Miscellaneous")]
        [DisplayName("Include Resource By Year")]
        [Description("Select to include resource by year section or not.")]
        public bool IncludeResourceByYear { get; set; }

        /// <summary>
        /// Like IncludeResourceByYear, hidden from the grid by Browsable(false) but still reset,
        /// cloned and copied with the other settings.
        /// </summary>
        [Browsable(false)]
        [Category("Miscellaneous")]
        [DisplayName("Show Labor Cost")]
        [Description("Select to show labor cost or not.")]
        public bool ShowLaborCost { get; set; }

        [Browsable(false)]
        [Category("Miscellaneous")]
        [DisplayName("Show Total Cost")]
        [Description("Select to show total cost or not.")]
        public bool ShowTotalCost { get; set; }

        #endregion Miscellaneous
        #endregion Properties

        #region Functions
        /// <summary>
        /// Runs every setter through Clear, so a new instance gets both default values and
        /// read-only flags: ShowCEREquation and ShowHistoricalData unlocked,
        /// ShowHistoricalDataStatistics locked and FirstLevel unlocked.
        /// </summary>
        public Options()
        {
            Clear();
        }
        /// <summary>
        /// ShowChart is set before ShowCEREquation, so the true assigned after the cascade stands.
        /// ShowHistoricalData = false both clears and locks the statistics flag before the next
        /// line sets it false explicitly.
        /// </summary>
        public void Clear()
        {
            ShowChart = true;
            ShowCEREquation = true;
            ShowHistoricalData = false;
            ShowHistoricalDataStatistics = false;
            ShowHistoricalDataTable = false;
            IncludeInputDiff = false;
            ActivityTOC = false;
            IncludeResourceByYear = false;
            ShowLaborCost = false;
            ShowTotalCost = false;
            FirstLevel = false;
            WBSActRes = false;
            ExecutableExcel = true;
            // Fully qualified because inside Options the simple name EquationType means the string
            // property, not the alias.
            EquationType = Global.EquationType.BestR2;
            ProPricerEnableExport = false;
        }

        // Implement a shallow copy here.
        public Options Clone()
        {
            // The parameterless constructor runs Clear first, and then the initializer assigns in
            // the listed order, so setter cascades replay on the new object and its dependents end
            // with the source's values. Every member is a bool or a string, so the copy shares
            // nothing mutable.
            return new Options
            {
                ShowChart = this.ShowChart,
                ShowCEREquation = this.ShowCEREquation,
                ShowHistoricalData = this.ShowHistoricalData,
                ShowHistoricalDataStatistics = this.ShowHistoricalDataStatistics,
                ShowHistoricalDataTable = this.ShowHistoricalDataTable,
                IncludeInputDiff = this.IncludeInputDiff,
                ActivityTOC = this.ActivityTOC,
                IncludeResourceByYear = this.IncludeResourceByYear,
                ShowLaborCost = this.ShowLaborCost,
                ShowTotalCost = this.ShowTotalCost,
                FirstLevel = this.FirstLevel,
                WBSActRes = this.WBSActRes,
                ExecutableExcel = this.ExecutableExcel,
                EquationType = this.EquationType,
                ProPricerEnableExport = ProPricerEnableExport,
            };
        }

        public void Copy(Options options)
        {
            // A null source is ignored and leaves the current values untouched.
            if (options == null) return;

            // ShowChart is assigned before its dependents, so a false that clears them is then
            // overwritten with the source's values. FirstLevel comes before WBSActRes, so a source
            // with both true yields FirstLevel false here.
            ShowChart = options.ShowChart;
            ShowCEREquation = options.ShowCEREquation;
            ShowHistoricalData = options.ShowHistoricalData;
            ShowHistoricalDataStatistics = options.ShowHistoricalDataStatistics;
            ShowHistoricalDataTable = options.ShowHistoricalDataTable;
            IncludeInputDiff = options.IncludeInputDiff;
            ActivityTOC = options.ActivityTOC;
            IncludeResourceByYear = options.IncludeResourceByYear;
            ShowLaborCost = options.ShowLaborCost;
            ShowTotalCost = options.ShowTotalCost;
            FirstLevel = options.FirstLevel;
            WBSActRes = options.WBSActRes;
            ExecutableExcel = options.ExecutableExcel;
            EquationType = options.EquationType;
            ProPricerEnableExport = options.ProPricerEnableExport;
        }

        /// <summary>
        /// The general form of the lock the setters use: it sets the ReadOnlyAttribute flag of the
        /// named property. An unknown name yields a null descriptor and throws on the next line.
        /// </summary>
        public void SetReadOnly(string propertyName, bool readOnly)
        {
            var property = TypeDescriptor.GetProperties(GetType())[propertyName];
            var attribute = (ReadOnlyAttribute)property.Attributes[typeof(ReadOnlyAttribute)];
            var isReadOnly = attribute.GetType().GetField(ReadOnlyFieldName,
                System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
            isReadOnly.SetValue(attribute, readOnly);
        }
        #endregion Functions
    }

    /// <summary>
    /// Makes the grid show EquationType as a dropdown: standard values are supported and exclusive,
    /// so only listed values can be chosen, not typed freely.
    /// </summary>
    public class EquationTypeConverter : StringConverter
    {
        public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
        {
            return true;
        }
        public override bool GetStandardValuesExclusive(ITypeDescriptorContext context)
        {
            return true;
        }
        public override TypeConverter.StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
        {
            // Builds a new list on each call from the six constants of Global.EquationType,
            // reached here through the alias declared in the namespace.
            return new StandardValuesCollection(new List<string>()
            {
                EquationType.BestR2,
                EquationType.Exponential,
                EquationType.Linear,
                EquationType.Logarithmic,
                EquationType.Polynomial,
                EquationType.Power,
            });
        }
    }
}
