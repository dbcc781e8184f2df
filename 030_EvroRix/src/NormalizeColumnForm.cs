/*
 * A dialog that lets the user pick a destination data type, unit, country, economic base year
 * (EBY) and kind for one project column, and stores those picks in the project's ColumnDstnUNC.
 * The caller sets ColumnName and then calls ShowDialog, which reloads the controls from the
 * column's stored unit conversion, now held in ColumnSrcUNC. Picking a data type refills the unit,
 * denominator and country controls. Picking a country locks the unit to that country's currency
 * symbol. Picking a kind checks the column name's suffix and may disable OK. OK runs CloseLogic,
 * which writes ColumnDstnUNC, raises OnClosedForm and then resets the shared source and
 * destination state.
 */
using System;
using System.Collections.Generic;
using ComponentFactory.Krypton.Toolkit;
using System.Windows.Forms;

namespace EvroRix
{
    public partial class NormalizeColumnForm : KryptonForm
    {
        public delegate void ClosedFormEventHandler(object sender, EventArgs e);
        /// <summary>
        /// CloseLogic raises this after ColumnDstnUNC and ApplyConversion are filled and before
        /// they are reset, so handlers must read those values during the call.
        /// </summary>
        public event ClosedFormEventHandler OnClosedForm;
        /// <summary>
        /// An empty name means no column is chosen, and SetDefaultValues then only clears the
        /// controls; CloseLogic sets it back to "" after each OK, so ColumnName must be set again
        /// before every showing.
        /// </summary>
        private string m_columnName = "";

        public string ColumnName { get => m_columnName; set => m_columnName = value; }


        /// <summary>
        /// These accessors give outside code the form's controls; setting SelectedItem on the type,
        /// country or kind combo through them still fires the handlers below.
        /// </summary>
        public KryptonTextBox GetNameTextBox()
        {
            return kryptonTextBoxColumnName;
        }
        public KryptonComboBox GetTypeComboBox()
        {
            return kryptonComboBoxDataType;
        }
        public KryptonComboBox GetUnitComboBox()
        {
            return kryptonComboBoxUnit;
        }
        public KryptonLabel GetSlashLabel()
        {
            return kryptonLabelSlash;
        }
        public KryptonComboBox GetDenoUnitComboBox()
        {
            return kryptonComboBoxDenoUnit;
        }
        public KryptonComboBox GetCountryComboBox()
        {
            return kryptonComboBoxCountry;
        }
        public KryptonDateTimePicker GetEBYDateTimePicker()
        {
            return kryptonDateTimePickerEBY;
        }
        public KryptonComboBox GetKindComboBox()
        {
            return kryptonComboBoxKind;
        }
        public KryptonCheckBox GetApplyCheckBox()
        {
            return kryptonCheckBoxApply;
        }

        public KryptonButton GetOKButton()
        {
            return kryptonButtonOK;
        }
        public KryptonButton GetCancelButton()
        {
            return kryptonButtonCancel;
        }

        /// <summary>
        /// With m_columnName still empty here, SetDefaultValues only clears the controls and sets
        /// the date range.
        /// </summary>
        public NormalizeColumnForm()
        {
            InitializeComponent();
            SetDefaultValues();
        }

        /// <summary>
        /// The controls are reloaded on every showing because CloseLogic clears them. When
        /// standalone the form is modal; otherwise it is only made visible, so this returns at once
        /// and OK or Cancel just hide it.
        /// </summary>
        public void ShowDialog()
        {
            SetDefaultValues();
            // If StandAlone
            if (ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRix)
            {
                base.ShowDialog();
            }
            else // If Inside MSExcel
            {
                Visible = true;
            }
        }

        public void SetDefaultValues()
        {
            ClearControls();
            FormBorderStyle = FormBorderStyle.FixedSingle;
            // EBY
            kryptonDateTimePickerEBY.MinDate = new DateTime(GlobalDefinitions.ValidEBY.Min, 1, 1);
            kryptonDateTimePickerEBY.MaxDate = new DateTime(GlobalDefinitions.ValidEBY.Max, 12, 31);
            // if user didn't select any column, return
            if (m_columnName == "")
            {
                return;
            }
            if (ApplicationSpace.Workspace == null || ApplicationSpace.Workspace.Project == null)
            {
                return;
            }
            // Both are reset before loading so that values from the previously edited column don't
            // carry over; a column with no stored conversion keeps these defaults.
            ApplicationSpace.Workspace.Project.ColumnSrcUNC.SetDefaultValues();
            ApplicationSpace.Workspace.Project.ColumnDstnUNC.SetDefaultValues();
            // if the column has unit conversion, set it as the source.
            if (ApplicationSpace.Workspace.Project.GetUnitConversionByColumnName(m_columnName) != null)
            {
                ApplicationSpace.Workspace.Project.ColumnSrcUNC = ApplicationSpace.Workspace.Project.GetUnitConversionByColumnName(m_columnName).Copy();
            }
            kryptonTextBoxColumnName.Text = m_columnName;
            // Order matters: setting the type's SelectedItem fires the type handler, which fills
            // the unit, denominator and country combos from ColumnSrcUNC before the kind list is
            // built.
            UpdateDataTypeComboBox();
            UpdateKindComboBox();
        }

        /// <summary>
        /// Only texts and item lists are cleared; enabled and visible states and the apply checkbox
        /// are set later by the update methods and handlers.
        /// </summary>
        private void ClearControls()
        {
            kryptonTextBoxColumnName.Text = "";
            kryptonComboBoxDataType.Items.Clear();
            kryptonComboBoxUnit.Items.Clear();
            kryptonComboBoxDenoUnit.Items.Clear();
            kryptonComboBoxCountry.Items.Clear();
            kryptonDateTimePickerEBY.Value = DateTime.Now;
            kryptonComboBoxKind.Items.Clear();
        }

        private void UpdateDataTypeComboBox()
        {
            foreach (DataType dataType in ApplicationSpace.Workspace.DataTypes.GetDataTypes())
            {
                // The handler fired by setting SelectedItem below has already loaded units and
                // countries before the enable checks that follow run.
                kryptonComboBoxDataType.Items.Add(dataType.ShortName);
            }
            kryptonComboBoxDataType.SelectedItem = ApplicationSpace.Workspace.Project.ColumnSrcUNC.ValueTypeShortName;
            // A non-numeric source type locks both the type and unit combos, so such a column
            // can't be switched to another type.
            if (ApplicationSpace.Workspace.DataTypes.IsNumericType(ApplicationSpace.Workspace.Project.ColumnSrcUNC.ValueTypeShortName))
            {
                kryptonComboBoxDataType.Enabled = true;
                kryptonComboBoxUnit.Enabled = true;
            }
            else
            {
                kryptonComboBoxDataType.Enabled = false;
                kryptonComboBoxUnit.Enabled = false;
            }

            // if the source data type needs conversion, enable unit combobox and check the apply conversion checkbox
            DataType dType = ApplicationSpace.Workspace.DataTypes.GetDataType(ApplicationSpace.Workspace.Project.ColumnSrcUNC.ValueTypeShortName);
            if (dType != null && dType.NeedsConversion)
            {
                // A currency's unit stays locked because it is the selected country's currency
                // symbol, which the country handler puts in place.
                if (ApplicationSpace.Workspace.DataTypes.IsCurrency(ApplicationSpace.Workspace.Project.ColumnSrcUNC.ValueTypeShortName))
                {
                    kryptonComboBoxUnit.Enabled = false;
                }
                else
                {
                    kryptonComboBoxUnit.Enabled = true;
                }
                kryptonCheckBoxApply.Checked = true;
            }
            else // if source data type doesn't need conversion, disable unit combobox and uncheck the apply conversion checkbox
            {
                kryptonComboBoxUnit.Enabled = false;
                kryptonCheckBoxApply.Checked = false;
            }
            // update denominator if data type is a rate, e.g. $/ton
            if (ApplicationSpace.Workspace.DataTypes.IsRate(ApplicationSpace.Workspace.Project.ColumnSrcUNC.ValueTypeShortName))
            {
                // For a rate, the denominator part of the source unit is selected only if the type
                // handler already listed it; otherwise the handler's earlier choice stays.
                string denominator = GlobalDefinitions.GetDenominator(ApplicationSpace.Workspace.Project.ColumnSrcUNC.Unit);
                if (kryptonComboBoxDenoUnit.Items.Contains(denominator))
                {
                    kryptonComboBoxDenoUnit.SelectedItem = denominator;
                }
            }
        }

        // Update Normalization Kind Combo Box
        private void UpdateKindComboBox()
        {
            // Every Kind except Undefined and CalibratedInput is offered. The boxed enum values
            // compare equal to the source Kind, so setting SelectedItem fires the kind handler,
            // which can disable OK as soon as the form opens.
            foreach (GlobalDefinitions.Kind kind in Enum.GetValues(typeof(GlobalDefinitions.Kind)))
            {
                if (kind != GlobalDefinitions.Kind.Undefined && kind != GlobalDefinitions.Kind.CalibratedInput)
                    kryptonComboBoxKind.Items.Add(kind);
            }
            kryptonComboBoxKind.SelectedItem = ApplicationSpace.Workspace.Project.ColumnSrcUNC.Kind;
        }

        public void CloseLogic()
        {
            // The finally block resets the shared state even when a step throws, for example when
            // a combo has no selection; the exception still reaches the caller, but only after the
            // reset.
            try
            {
                // dstn data type
                ApplicationSpace.Workspace.Project.ColumnDstnUNC.ValueTypeShortName = kryptonComboBoxDataType.SelectedItem.ToString();
                // dstn unit
                ApplicationSpace.Workspace.Project.ColumnDstnUNC.Unit = GetDstnUnitString();
                // if currency, update country and eby
                if (ApplicationSpace.Workspace.DataTypes.IsCurrency(ApplicationSpace.Workspace.Project.ColumnDstnUNC.ValueTypeShortName))
                {
                    // The combo holds display names, so the country code is looked up by name.
                    ApplicationSpace.Workspace.Project.ColumnDstnUNC.CountryCode = ApplicationSpace.Workspace.Countries.GetCountryByName(kryptonComboBoxCountry.SelectedItem.ToString()).CountryCode;
                    ApplicationSpace.Workspace.Project.ColumnDstnUNC.EconomicBaseYear = kryptonDateTimePickerEBY.Value;
                }
                // apply conversion?
                ApplicationSpace.Workspace.Project.ApplyConversion = kryptonCheckBoxApply.Checked;
                // A source kind the combo doesn't offer (Undefined, CalibratedInput) leaves it with
                // no selection, and the column keeps that kind.
                ApplicationSpace.Workspace.Project.ColumnDstnUNC.Kind = kryptonComboBoxKind.SelectedItem == null ? ApplicationSpace.Workspace.Project.ColumnSrcUNC.Kind : (GlobalDefinitions.Kind)kryptonComboBoxKind.SelectedItem;
                // since we have updated column name in project, need to refeed EvroRix child table
                ApplicationSpace.SearchUserControl.GetMyTreeViewWithButtonControl().FromNormalize = true;
                if (OnClosedForm != null)
                {
                    OnClosedForm(this, EventArgs.Empty);
                }
                ApplicationSpace.SearchUserControl.GetMyTreeViewWithButtonControl().FromNormalize = false;
            }
            finally
            {
                // Reset to defaults so the next showing starts clean and other code doesn't see
                // this column's values afterwards.
                ApplicationSpace.Workspace.Project.ColumnSrcUNC.SetDefaultValues();
                ApplicationSpace.Workspace.Project.ColumnDstnUNC.SetDefaultValues();
                ApplicationSpace.Workspace.Project.ApplyConversion = false;
                m_columnName = "";
                ClearControls();
            }
        }
        // get destination unit based on data type, will be called in CloseLogic() member function
        private string GetDstnUnitString()
        {
            // The condition reduces to "unit combo enabled, or the type is a currency"; a
            // currency's combo is disabled but still holds the currency symbol. Any other case
            // returns "". For a rate the parts are joined with a slash, e.g. "kg" and "m3" give
            // "kg/m3".
            string dstnUnit = "";
            string dataTypeName = kryptonComboBoxDataType.SelectedItem.ToString();
            if (kryptonComboBoxUnit.Enabled || (!kryptonComboBoxUnit.Enabled && ApplicationSpace.Workspace.DataTypes.IsCurrency(dataTypeName)))
            {
                if (ApplicationSpace.Workspace.DataTypes.IsRate(dataTypeName))
                {
                    dstnUnit = kryptonComboBoxUnit.SelectedItem.ToString() + "/" + kryptonComboBoxDenoUnit.SelectedItem.ToString();
                }
                else
                {
                    dstnUnit = kryptonComboBoxUnit.SelectedItem.ToString();
                }
            }
            return dstnUnit;
        }
        private void kryptonComboBoxDataType_SelectedIndexChanged(object sender, EventArgs e)
        {
            string selectedDataTypeName = kryptonComboBoxDataType.SelectedItem.ToString();
            // The numeric value type drives the rate check and the unit lookups below; the short
            // name still drives the currency and conversion checks.
            int selectedValueType = ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict[selectedDataTypeName];
            if (ApplicationSpace.Workspace.DataTypes.GetDataType(selectedDataTypeName).NeedsConversion)
            {
                kryptonComboBoxUnit.Enabled = true;
            }
            else
            {
                kryptonComboBoxUnit.Enabled = false;
            }
            // A rate type fills the unit combo from its numerator type and the denominator combo
            // from its denominator type; other types fill only the unit combo.
            if (ApplicationSpace.Workspace.DataTypes.IsRate(selectedValueType))
            {
                kryptonLabelSlash.Visible = true;
                kryptonComboBoxDenoUnit.Visible = true;
                DataType dt = ApplicationSpace.Workspace.DataTypes.GetDataType(selectedValueType);
                UpdateUnitComboBox(kryptonComboBoxUnit, dt.Numerator);
                UpdateUnitComboBox(kryptonComboBoxDenoUnit, dt.Denominator.Value);
            }
            else
            {
                kryptonLabelSlash.Visible = false;
                kryptonComboBoxDenoUnit.Visible = false;
                UpdateUnitComboBox(kryptonComboBoxUnit, selectedValueType);
            }
            if (ApplicationSpace.Workspace.DataTypes.IsCurrency(selectedDataTypeName))
            {
                kryptonComboBoxCountry.Enabled = true;
                kryptonDateTimePickerEBY.Enabled = true;
                // Filling the country combo and setting its SelectedItem fires the country
                // handler, which replaces the unit list just built with the currency symbol.
                UpdateCountryComboBox();
                if (ApplicationSpace.Workspace.Project.ColumnSrcUNC.EconomicBaseYear >= kryptonDateTimePickerEBY.MinDate || ApplicationSpace.Workspace.Project.ColumnSrcUNC.EconomicBaseYear <= kryptonDateTimePickerEBY.MaxDate)
                {
                    // DateTime.MinValue means no base year is stored, so today's date is shown
                    // instead.
                    if (ApplicationSpace.Workspace.Project.ColumnSrcUNC.EconomicBaseYear == DateTime.MinValue)
                    {
                        kryptonDateTimePickerEBY.Value = DateTime.Now;
                    }
                    else
                    {
                        kryptonDateTimePickerEBY.Value = ApplicationSpace.Workspace.Project.ColumnSrcUNC.EconomicBaseYear;
                    }
                }
            }
            else
            {
                kryptonComboBoxCountry.Items.Clear();
                kryptonComboBoxCountry.Enabled = false;
                kryptonDateTimePickerEBY.Enabled = false;
            }
            // Apply is enabled and checked only when the chosen type needs conversion and matches
            // the source type; choosing any other type turns conversion off and locks the
            // checkbox.
            if (!ApplicationSpace.Workspace.DataTypes.GetDataType(selectedDataTypeName).NeedsConversion || ApplicationSpace.Workspace.Project.ColumnSrcUNC.ValueTypeShortName != selectedDataTypeName )
            {
                kryptonCheckBoxApply.Checked = false;
                kryptonCheckBoxApply.Enabled = false;
            }
            else
            {
                kryptonCheckBoxApply.Checked = true;
                kryptonCheckBoxApply.Enabled = true;
            }
        }
        // Unit ComboBox or Denominator ComboBox, both methods share this function
        private void UpdateUnitComboBox(KryptonComboBox comboBox, int valueType)
        {
            // if passed in combobox is NULL, return
            if (comboBox == null)
                return;
            // If the unit combo is a currency and a country is selected, only that country's
            // symbol is listed. Otherwise every unit for the value type is listed, and the source
            // unit is selected if present; if not, the first item is. A currency whose selected
            // name matches no country leaves the combo empty.
            comboBox.Items.Clear();
            List<DataUnitConversion> list = ApplicationSpace.Workspace.DataUnitConversions.GetDataUnitConversions(valueType);
            if (comboBox == kryptonComboBoxUnit && ApplicationSpace.Workspace.DataTypes.IsCurrency(valueType) && kryptonComboBoxCountry.SelectedItem != null)
            {
                Country country = ApplicationSpace.Workspace.Countries.GetCountryByName(kryptonComboBoxCountry.SelectedItem.ToString());
                if (country != null)
                {
                    comboBox.Items.Add(country.CurrencySymbol);
                    comboBox.SelectedIndex = 0;
                    return;
                }
            }
            else
            {
                string unitString = "";
                foreach (DataUnitConversion dataUnitConversion in list)
                {
                    // if it's not currency, select the source unit after updating combobox
                    if (String.Compare(dataUnitConversion.DataUnit, ApplicationSpace.Workspace.Project.ColumnSrcUNC.Unit, true) == 0)
                    {
                        unitString = dataUnitConversion.DataUnit;
                    }
                    comboBox.Items.Add(dataUnitConversion.DataUnit);
                }
                if (unitString != "")
                {
                    comboBox.SelectedItem = unitString;
                    return;
                }
            }

            // This is the fallback when no source unit matched; an empty list leaves nothing
            // selected.
            if (comboBox.Items.Count > 0)
            {
                comboBox.SelectedIndex = 0;
            }
        }
        // Update Country ComboBox
        private void UpdateCountryComboBox()
        {
            // The combo is Sorted, so the names show in alphabetical order whatever order
            // GetCountries returns.
            foreach (Country country in ApplicationSpace.Workspace.Countries.GetCountries())
            {
                kryptonComboBoxCountry.Items.Add(country.CountryName);
            }

            // The source column's country is preferred, then the project default; if neither
            // resolves, the combo has no selection and the unit list stays as UpdateUnitComboBox
            // left it.
            if (ApplicationSpace.Workspace.Countries.GetCountry(ApplicationSpace.Workspace.Project.ColumnSrcUNC.CountryCode) != null)
            {
                kryptonComboBoxCountry.SelectedItem = ApplicationSpace.Workspace.Countries.GetCountry(ApplicationSpace.Workspace.Project.ColumnSrcUNC.CountryCode).CountryName;
            }
            else
            {
                Country country = ApplicationSpace.Workspace.Countries.GetCountry(ApplicationSpace.Workspace.Project.DefaultCountryCode);
                if (country != null)
                {
                    kryptonComboBoxCountry.SelectedItem = country.CountryName;
                }
            }
        }
        private void kryptonComboBoxCountry_SelectedIndexChanged(object sender, EventArgs e)
        {
            // A name that matches no country leaves the unit combo unchanged.
            Country country = ApplicationSpace.Workspace.Countries.GetCountryByName(kryptonComboBoxCountry.SelectedItem.ToString());
            if (country != null)
            {
                kryptonComboBoxUnit.Items.Clear();
                kryptonComboBoxUnit.Items.Add(country.CurrencySymbol);
                kryptonComboBoxUnit.SelectedIndex = 0;
                kryptonComboBoxUnit.Enabled = false;
            }
        }
        /// <summary>
        /// CloseLogic runs before the form closes or hides, so OnClosedForm handlers see the chosen
        /// values.
        /// </summary>
        public void kryptonButtonOK_Click(System.Object sender, System.EventArgs e)
        {
            CloseLogic();
            // If StandAlone
            if (ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRix)
            {
                Close();
            }
            else // If Inside MSExcel
            {
                Visible = false;
            }
        }
        /// <summary>
        /// Cancel skips CloseLogic, so ColumnSrcUNC, ColumnDstnUNC and the column name keep what
        /// SetDefaultValues loaded until the next showing reloads them.
        /// </summary>
        public void kryptonButtonCancel_Click(System.Object sender, System.EventArgs e)
        {
            // If StandAlone
            if (ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRix)
            {
                Close();
            }
            else // If Inside MSExcel
            {
                Visible = false;
            }
        }
        // On Normalization Kind Combo Box Selected Index Changed
        private void kryptonComboBoxKind_SelectedIndexChanged(object sender, EventArgs e)
        {
            GlobalDefinitions.Kind selectedKind = (GlobalDefinitions.Kind) kryptonComboBoxKind.SelectedItem;
            string warnStr = "";
            // The column name is a user-defined column name, user can select any kind but shown warning
            if (kryptonTextBoxColumnName.Text.EndsWith("_input"))
            {
                // if this is an input, should not change this to Metric or Attribute
                if (selectedKind == GlobalDefinitions.Kind.Metric || selectedKind == GlobalDefinitions.Kind.Attribute)
                    warnStr = "An input which name ends with \"_input\" is not allowed to change to either Metric or Attribute.";
                
            }
            else if (kryptonTextBoxColumnName.Text.EndsWith("_metric"))
            {
                // if this is an metric, should not change this to Input or Attribute
                if (selectedKind == GlobalDefinitions.Kind.Input || selectedKind == GlobalDefinitions.Kind.Attribute)
                    warnStr = "A metric which name ends with \"_metric\" is not allowed to change to either Input or Attribute.";
                    
            }
            else if (kryptonTextBoxColumnName.Text.EndsWith("_attribute"))
            {
                // if this is an attribute, should not change this to Input or Metric
                if (selectedKind == GlobalDefinitions.Kind.Input || selectedKind == GlobalDefinitions.Kind.Metric)
                    warnStr = "An attribute which name ends with \"_attribute\" is not allowed to change to either Input or Metric.";
            }
            else
            {
                // For an unsuffixed name the suffixed form must not clash: column "gdp" with
                // Metric gives "gdp_metric", and if the query table already has that column the
                // change is refused.
                string columnNameCandidate = "";
                if (selectedKind == GlobalDefinitions.Kind.Input)
                {
                    columnNameCandidate = kryptonTextBoxColumnName.Text + "_input";
                }
                else if (selectedKind == GlobalDefinitions.Kind.Metric)
                {
                    columnNameCandidate = kryptonTextBoxColumnName.Text + "_metric";
                }
                else if (selectedKind == GlobalDefinitions.Kind.Attribute)
                {
                    columnNameCandidate = kryptonTextBoxColumnName.Text + "_attribute";
                }

                if ((ApplicationSpace.Workspace != null)
                    && (ApplicationSpace.Workspace.EvroRixQueryDataTable != null)
                    && (ApplicationSpace.Workspace.EvroRixQueryDataTable.Columns.Contains(columnNameCandidate))
                    )
                {
                    warnStr = "Can't change this column to \"" + selectedKind.ToString() + "\" because there is another column with name: " + columnNameCandidate;
                }
            }
            // OK stays disabled while a warning stands, and picking a permitted kind enables it
            // again, so an invalid kind can't be saved.
            if (warnStr != "")
            {
                kryptonButtonOK.Enabled = false;
                ApplicationSpace.EvroRixMessageBox.Show(warnStr, "Invalid Kind", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            else
            {
                kryptonButtonOK.Enabled = true;
            }
        }
    }
}
