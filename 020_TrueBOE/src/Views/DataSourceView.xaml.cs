/*
 * Lets the user pick a project or template file as the report's data source and choose one of its
 * mappings. The constructor fills the controls from the report configuration. Browse opens the
 * file through the data engine, keeps the returned project id and reloads the mapping list. OK
 * writes the chosen source and mapping back into the configuration and calls FillCER. Cancel
 * closes the project opened here. The prompt text in DataSourceControl doubles as the "no source
 * chosen" marker that EnableDisableControls tests, so a failed open puts the prompt back.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Input;
using TrueBOE.Model;

namespace TrueBOE.Views
{
    /// <summary>
    /// Interaction logic for DataSourceView.xaml
    /// </summary>
    public partial class DataSourceView : Window
    {
        /// <summary>
        /// Id returned by OpenProject for the file picked in this dialog; it stays empty until an
        /// open succeeds and is the project OK keeps and Cancel closes.
        /// </summary>
        private string _projectId;
        private ReportConfiguration _reportConfiguration;
        private DataEngine _dataEngine;

        /// <summary>
        /// Name without folder of the last file opened successfully; Cancel empties it, so
        /// ProjectFileName reads empty after a cancel.
        /// </summary>
        private string _projectFileName;
        public string ProjectFileName
        {
            get { return _projectFileName; }
            set { _projectFileName = value; }
        }

        /// <summary>
        /// The configuration passed in is changed only when OK is pressed; SetControlValues must
        /// run before EnableDisableControls, which reads the text and error fields it sets.
        /// </summary>
        public DataSourceView(DataEngine dataEngine, ReportConfiguration reportConfiguration)
        {
            InitializeComponent();
            _projectId = String.Empty;
            _projectFileName = String.Empty;
            _dataEngine = dataEngine;
            _reportConfiguration = reportConfiguration;

            SetControlValues();
            EnableDisableControls();
        }

        private void SetControlValues()
        {
            if (_reportConfiguration.DataSource == "")
            {
                DataSourceControl.Text = NameDefinition.PromptSelectDataSource;
            }
            else
            {
                DataSourceControl.Text = _reportConfiguration.DataSource;
            }

            Error.Text = String.Empty;
            SetMappingControlValues(_reportConfiguration.MappingNames, _reportConfiguration.SelectMappingName);
        }

        private void EnableDisableControls()
        {
            // Comparing with the prompt string is the only test for whether a source is chosen;
            // without one, OK and the mapping list stay disabled.
            if (DataSourceControl.Text == NameDefinition.PromptSelectDataSource)
            {
                OK.IsEnabled = false;
                MappingControl.IsEnabled = false;
            }
            else
            {
                OK.IsEnabled = true;
                MappingControl.IsEnabled = true;
            }
            if (Error.Text == String.Empty)
            {
                // Hidden keeps the error's layout space reserved, so the dialog does not shift
                // when a message appears.
                Error.Visibility = Visibility.Hidden;
            }
            else
            {
                Error.Visibility = Visibility.Visible;
            }
        }

        private void UpdateMappingNames()
        {
            // Names come from the newly opened project, but the mapping name already stored in the
            // configuration is preselected if that project has one with the same name.
            List<string> mappingNames = _dataEngine.GetMappingNames(_projectId);
            SetMappingControlValues(mappingNames, _reportConfiguration.SelectMappingName);
        }

        private void UpdateDataSource()
        {
            // Projects opened by earlier Browse clicks in this dialog are closed here, leaving
            // only the chosen one loaded.
            _dataEngine.CloseAllProjectsButThisOne(_projectId);

            // User settings and the old mapping list are cleared before rebuilding, so a new
            // source never keeps the previous source's settings.
            _reportConfiguration.UserConfiguration.Clear();
            _reportConfiguration.MappingNames.Clear();
            _reportConfiguration.SelectMappingName = "";

            _reportConfiguration.DataSource = DataSourceControl.Text;
            foreach (var name in MappingControl.Items)
            {
                // Skips the prompt entry that SetMappingControlValues puts first.
                if (name.ToString() != NameDefinition.PromptSelectMapping)
                {
                    _reportConfiguration.MappingNames.Add(name.ToString());
                }
            }
            if (MappingControl.SelectedItem != null && MappingControl.SelectedItem.ToString() != NameDefinition.PromptSelectMapping)
            {
                _reportConfiguration.SelectMappingName = MappingControl.SelectedItem.ToString();
            }
            // When no real mapping is selected, SelectMappingName stays empty and FillCER receives
            // the empty string.
            _dataEngine.FillCER(_reportConfiguration.SelectMappingName);
        }

        /// <summary>
        /// Puts the prompt at index 0, then the names in order, and selects the prompt unless a
        /// name equals defaultMappingName exactly. Example: names ["A","B"] with default "B" give
        /// items [prompt,"A","B"] and selected index 2. A null or empty list leaves the control
        /// with no items and no prompt.
        /// </summary>
        private void SetMappingControlValues(List<string> mappingNames, string defaultMappingName)
        {
            MappingControl.Items.Clear();

            if (mappingNames == null || mappingNames.Count == 0)
            {
                return;
            }

            int defaultMappingIndex = MappingControl.Items.Add(NameDefinition.PromptSelectMapping);
            foreach (string name in mappingNames)
            {
                int index = MappingControl.Items.Add(name);
                if (name == defaultMappingName)
                {
                    // If a name appears twice, the later index wins.
                    defaultMappingIndex = index;
                }
            }

            MappingControl.SelectedIndex = defaultMappingIndex;
        }

        private void BrowseControl_Click(object sender, RoutedEventArgs e)
        {
            OpenFileDialog dlg = new OpenFileDialog();
            dlg.FileName = NameDefinition.FileNameUntitled + NameDefinition.ExtensionTPPRJ;
            dlg.Filter = NameDefinition.ExtensionTPPROJECTFILES + "|*" + NameDefinition.ExtensionTPPRJ + "|" +
                         NameDefinition.ExtensionTPTEMPLATEFILES + "|*" + NameDefinition.ExtensionTPPRT + "|" +
                         NameDefinition.ExtensionALLFILES + " (*.*)|*.*";
            dlg.CheckFileExists = true;

            bool? result = dlg.ShowDialog();

            if (result == true)
            {
                // Picking the file already shown does nothing, so the same project is not opened
                // twice.
                if (dlg.FileName.Length > 0 && dlg.FileName != DataSourceControl.Text)
                {
                    // The finally block restores the cursor and refreshes the controls even if
                    // OpenProject throws.
                    Mouse.OverrideCursor = Cursors.Wait;
                    try
                    {
                        DataSourceControl.Text = dlg.FileName;
                        Tuple<string, string> results = _dataEngine.OpenProject(DataSourceControl.Text);
                        // OpenProject returns the project id and an error message; an empty id
                        // means failure, shown in Error with the full message as its tooltip.
                        if (results.Item1 != String.Empty)
                        {
                            _projectId = results.Item1;
                            _projectFileName = Path.GetFileName(DataSourceControl.Text);
                            Error.Text = String.Empty;
                            Error.ToolTip = String.Empty;
                            UpdateMappingNames();
                        }
                        else
                        {
                            Error.Text = NameDefinition.ErrorCantOpenProject + " " + results.Item2;
                            Error.ToolTip = results.Item2;                          
                            DataSourceControl.Text = NameDefinition.PromptSelectDataSource;
                        }
                    }
                    finally
                    {
                        Mouse.OverrideCursor = null;
                        EnableDisableControls();
                    }
                }
            }
        }

        private void OK_Click(object sender, RoutedEventArgs e)
        {
            // The configuration is updated before the dialog closes with a true result.
            UpdateDataSource();
            this.DialogResult = true;
            this.Close();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            // Only the project opened in this dialog is closed; the configuration is untouched
            // because UpdateDataSource runs only on OK.
            _dataEngine.CloseProject(_projectId);
            _projectFileName = String.Empty;
            this.DialogResult = false;
            this.Close();
        }
    }
}
