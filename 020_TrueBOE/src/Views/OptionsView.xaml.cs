/*
 * Edits a clone of the user options in a property grid, so Cancel needs no undo. OK copies the
 * edited values back, flags the report for a rerun when chart settings changed, and rebuilds the
 * engine's WBSActRes data when that option is on. Editing the historical min and max setting
 * raises the rerun flag as soon as it changes.
 */
using System.Windows;
using Xceed.Wpf.Toolkit.PropertyGrid;
using TrueBOE.Model;

namespace TrueBOE.Views
{
    /// <summary>
    /// Interaction logic for OptionsView.xaml
    /// </summary>
    public partial class OptionsView : Window
    {        
        private DataEngine _dataEngine;

        public OptionsView(DataEngine dataEngine)
        {
            InitializeComponent();

            _dataEngine = dataEngine;            
            // WBSActRes and ProPricerEnableExport are made read-only when the configuration has no
            // mapping.
            OptionsControl.SelectedObject = _dataEngine.ReportConfiguration.UserConfiguration.Options.Clone();
            ((Options)OptionsControl.SelectedObject).SetReadOnly("WBSActRes", !_dataEngine.ReportConfiguration.UserConfiguration.HasMapping());
            ((Options)OptionsControl.SelectedObject).SetReadOnly("ProPricerEnableExport", !_dataEngine.ReportConfiguration.UserConfiguration.HasMapping());
            // This Horrible hack is here to force the properties to set read only!
            OptionsControl.SelectedObject = _dataEngine.ReportConfiguration.UserConfiguration.Options.Clone();
        }
            
        private void OK_Click(object sender, RoutedEventArgs e)
        {
            Options tmpOptions = (Options)OptionsControl.SelectedObject;
            Options originalOptions = _dataEngine.ReportConfiguration.UserConfiguration.Options;

            // Only these four options force a rerun; other changes are copied without one, and
            // Rerun is never reset to false here.
            if ((originalOptions.ShowCEREquation != tmpOptions.ShowCEREquation) ||
                (originalOptions.ShowHistoricalData != tmpOptions.ShowHistoricalData) ||
                (originalOptions.ShowHistoricalDataStatistics != tmpOptions.ShowHistoricalDataStatistics) ||
                (originalOptions.EquationType != tmpOptions.EquationType))
            {
                _dataEngine.ReportConfiguration.Rerun = true;
            }

            // Copying before the WBSActRes check lets the check see the newly edited value.
            originalOptions.Copy(tmpOptions);
            if (originalOptions.WBSActRes)
            {
                _dataEngine.BuildWBSActToResDict();
                _dataEngine.UpdateWBSCERSelectionJalvelinForCostObjects();
            }

            // The column dictionary is rebuilt on every OK, whether or not anything changed.
            _dataEngine.ReportConfiguration.CreateReportTableResourcesColumnDict();
            this.DialogResult = true;
            this.Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
            this.Close();
        }

        private void OptionsControl_PropertyValueChanged(object sender, PropertyValueChangedEventArgs e)
        {
            PropertyItem propertyItem = (PropertyItem)e.OriginalSource;
            // Matched by category and display name text; the flag is set during editing and stays
            // set even if the dialog is then cancelled.
            if (propertyItem.Category == "CER Chart" && propertyItem.DisplayName == "Use Historical Data Min and Max")
            {
                _dataEngine.ReportConfiguration.Rerun = true;
            }
        }
    }
}
