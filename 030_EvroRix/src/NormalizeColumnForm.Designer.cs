namespace EvroRix
{
    partial class NormalizeColumnForm
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NormalizeColumnForm));
            this.kryptonLabelColumnName = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonLabelDataType = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonComboBoxDataType = new ComponentFactory.Krypton.Toolkit.KryptonComboBox();
            this.kryptonLabelCountry = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonComboBoxCountry = new ComponentFactory.Krypton.Toolkit.KryptonComboBox();
            this.kryptonLabelEconomicBaseYear = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonTextBoxColumnName = new ComponentFactory.Krypton.Toolkit.KryptonTextBox();
            this.kryptonDateTimePickerEBY = new ComponentFactory.Krypton.Toolkit.KryptonDateTimePicker();
            this.kryptonLabelUnit = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonComboBoxUnit = new ComponentFactory.Krypton.Toolkit.KryptonComboBox();
            this.kryptonLabelSlash = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonComboBoxDenoUnit = new ComponentFactory.Krypton.Toolkit.KryptonComboBox();
            this.kryptonCheckBoxApply = new ComponentFactory.Krypton.Toolkit.KryptonCheckBox();
            this.kryptonButtonOK = new ComponentFactory.Krypton.Toolkit.KryptonButton();
            this.kryptonButtonCancel = new ComponentFactory.Krypton.Toolkit.KryptonButton();
            this.kryptonLabelKind = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonComboBoxKind = new ComponentFactory.Krypton.Toolkit.KryptonComboBox();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonComboBoxDataType)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonComboBoxCountry)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonComboBoxUnit)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonComboBoxDenoUnit)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonComboBoxKind)).BeginInit();
            this.SuspendLayout();
            // 
            // kryptonLabelColumnName
            // 
            this.kryptonLabelColumnName.Location = new System.Drawing.Point(4, 16);
            this.kryptonLabelColumnName.Name = "kryptonLabelColumnName";
            this.kryptonLabelColumnName.Size = new System.Drawing.Size(46, 20);
            this.kryptonLabelColumnName.TabIndex = 0;
            this.kryptonLabelColumnName.Values.Text = "Name:";
            // 
            // kryptonLabelDataType
            // 
            this.kryptonLabelDataType.Location = new System.Drawing.Point(4, 58);
            this.kryptonLabelDataType.Name = "kryptonLabelDataType";
            this.kryptonLabelDataType.Size = new System.Drawing.Size(39, 20);
            this.kryptonLabelDataType.TabIndex = 1;
            this.kryptonLabelDataType.Values.Text = "Type:";
            // 
            // kryptonComboBoxDataType
            // 
            this.kryptonComboBoxDataType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.kryptonComboBoxDataType.DropDownWidth = 121;
            this.kryptonComboBoxDataType.Location = new System.Drawing.Point(66, 58);
            this.kryptonComboBoxDataType.Name = "kryptonComboBoxDataType";
            this.kryptonComboBoxDataType.Size = new System.Drawing.Size(189, 21);
            this.kryptonComboBoxDataType.TabIndex = 2;
            this.kryptonComboBoxDataType.SelectedIndexChanged += new System.EventHandler(this.kryptonComboBoxDataType_SelectedIndexChanged);
            // 
            // kryptonLabelCountry
            // 
            this.kryptonLabelCountry.Location = new System.Drawing.Point(4, 141);
            this.kryptonLabelCountry.Name = "kryptonLabelCountry";
            this.kryptonLabelCountry.Size = new System.Drawing.Size(57, 20);
            this.kryptonLabelCountry.TabIndex = 3;
            this.kryptonLabelCountry.Values.Text = "Country:";
            // 
            // kryptonComboBoxCountry
            // 
            this.kryptonComboBoxCountry.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.kryptonComboBoxCountry.DropDownWidth = 121;
            this.kryptonComboBoxCountry.Enabled = false;
            this.kryptonComboBoxCountry.Location = new System.Drawing.Point(66, 140);
            this.kryptonComboBoxCountry.Name = "kryptonComboBoxCountry";
            this.kryptonComboBoxCountry.Size = new System.Drawing.Size(121, 21);
            this.kryptonComboBoxCountry.Sorted = true;
            this.kryptonComboBoxCountry.TabIndex = 4;
            this.kryptonComboBoxCountry.SelectedIndexChanged += new System.EventHandler(this.kryptonComboBoxCountry_SelectedIndexChanged);
            // 
            // kryptonLabelEconomicBaseYear
            // 
            this.kryptonLabelEconomicBaseYear.Location = new System.Drawing.Point(4, 183);
            this.kryptonLabelEconomicBaseYear.Name = "kryptonLabelEconomicBaseYear";
            this.kryptonLabelEconomicBaseYear.Size = new System.Drawing.Size(33, 20);
            this.kryptonLabelEconomicBaseYear.TabIndex = 5;
            this.kryptonLabelEconomicBaseYear.Values.Text = "EBY:";
            // 
            // kryptonTextBoxColumnName
            // 
            this.kryptonTextBoxColumnName.Enabled = false;
            this.kryptonTextBoxColumnName.Location = new System.Drawing.Point(66, 18);
            this.kryptonTextBoxColumnName.Name = "kryptonTextBoxColumnName";
            this.kryptonTextBoxColumnName.ReadOnly = true;
            this.kryptonTextBoxColumnName.Size = new System.Drawing.Size(345, 23);
            this.kryptonTextBoxColumnName.TabIndex = 8;
            // 
            // kryptonDateTimePickerEBY
            // 
            this.kryptonDateTimePickerEBY.CustomFormat = "yyyy";
            this.kryptonDateTimePickerEBY.Enabled = false;
            this.kryptonDateTimePickerEBY.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
            this.kryptonDateTimePickerEBY.Location = new System.Drawing.Point(66, 181);
            this.kryptonDateTimePickerEBY.MaxDate = new System.DateTime(2200, 12, 31, 0, 0, 0, 0);
            this.kryptonDateTimePickerEBY.MinDate = new System.DateTime(1900, 1, 1, 0, 0, 0, 0);
            this.kryptonDateTimePickerEBY.Name = "kryptonDateTimePickerEBY";
            this.kryptonDateTimePickerEBY.Size = new System.Drawing.Size(121, 21);
            this.kryptonDateTimePickerEBY.TabIndex = 12;
            // 
            // kryptonLabelUnit
            // 
            this.kryptonLabelUnit.Location = new System.Drawing.Point(4, 100);
            this.kryptonLabelUnit.Name = "kryptonLabelUnit";
            this.kryptonLabelUnit.Size = new System.Drawing.Size(36, 20);
            this.kryptonLabelUnit.TabIndex = 13;
            this.kryptonLabelUnit.Values.Text = "Unit:";
            // 
            // kryptonComboBoxUnit
            // 
            this.kryptonComboBoxUnit.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.kryptonComboBoxUnit.DropDownWidth = 121;
            this.kryptonComboBoxUnit.Location = new System.Drawing.Point(66, 99);
            this.kryptonComboBoxUnit.Name = "kryptonComboBoxUnit";
            this.kryptonComboBoxUnit.Size = new System.Drawing.Size(121, 21);
            this.kryptonComboBoxUnit.TabIndex = 14;
            // 
            // kryptonLabelSlash
            // 
            this.kryptonLabelSlash.Location = new System.Drawing.Point(191, 100);
            this.kryptonLabelSlash.Name = "kryptonLabelSlash";
            this.kryptonLabelSlash.Size = new System.Drawing.Size(15, 20);
            this.kryptonLabelSlash.TabIndex = 15;
            this.kryptonLabelSlash.Values.Text = "/";
            this.kryptonLabelSlash.Visible = false;
            // 
            // kryptonComboBoxDenoUnit
            // 
            this.kryptonComboBoxDenoUnit.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.kryptonComboBoxDenoUnit.DropDownWidth = 121;
            this.kryptonComboBoxDenoUnit.Location = new System.Drawing.Point(209, 99);
            this.kryptonComboBoxDenoUnit.Name = "kryptonComboBoxDenoUnit";
            this.kryptonComboBoxDenoUnit.Size = new System.Drawing.Size(121, 21);
            this.kryptonComboBoxDenoUnit.TabIndex = 16;
            this.kryptonComboBoxDenoUnit.Visible = false;
            // 
            // kryptonCheckBoxApply
            // 
            this.kryptonCheckBoxApply.Location = new System.Drawing.Point(12, 260);
            this.kryptonCheckBoxApply.Name = "kryptonCheckBoxApply";
            this.kryptonCheckBoxApply.Size = new System.Drawing.Size(338, 20);
            this.kryptonCheckBoxApply.TabIndex = 17;
            this.kryptonCheckBoxApply.Values.Text = "Apply Conversion ( Which will change the original values )";
            // 
            // kryptonButtonOK
            // 
            this.kryptonButtonOK.Location = new System.Drawing.Point(209, 295);
            this.kryptonButtonOK.Name = "kryptonButtonOK";
            this.kryptonButtonOK.Size = new System.Drawing.Size(90, 25);
            this.kryptonButtonOK.TabIndex = 18;
            this.kryptonButtonOK.Values.Text = "OK";
            this.kryptonButtonOK.Click += new System.EventHandler(this.kryptonButtonOK_Click);
            // 
            // kryptonButtonCancel
            // 
            this.kryptonButtonCancel.Location = new System.Drawing.Point(318, 295);
            this.kryptonButtonCancel.Name = "kryptonButtonCancel";
            this.kryptonButtonCancel.Size = new System.Drawing.Size(90, 25);
            this.kryptonButtonCancel.TabIndex = 19;
            this.kryptonButtonCancel.Values.Text = "Cancel";
            this.kryptonButtonCancel.Click += new System.EventHandler(this.kryptonButtonCancel_Click);
            // 
            // kryptonLabelKind
            // 
            this.kryptonLabelKind.Location = new System.Drawing.Point(4, 222);
            this.kryptonLabelKind.Name = "kryptonLabelKind";
            this.kryptonLabelKind.Size = new System.Drawing.Size(38, 20);
            this.kryptonLabelKind.TabIndex = 20;
            this.kryptonLabelKind.Values.Text = "Kind:";
            // 
            // kryptonComboBoxKind
            // 
            this.kryptonComboBoxKind.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.kryptonComboBoxKind.DropDownWidth = 121;
            this.kryptonComboBoxKind.Location = new System.Drawing.Point(66, 222);
            this.kryptonComboBoxKind.Name = "kryptonComboBoxKind";
            this.kryptonComboBoxKind.Size = new System.Drawing.Size(121, 21);
            this.kryptonComboBoxKind.TabIndex = 21;
            this.kryptonComboBoxKind.SelectedIndexChanged += new System.EventHandler(this.kryptonComboBoxKind_SelectedIndexChanged);
            // 
            // NormalizeColumnForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(429, 338);
            this.Controls.Add(this.kryptonComboBoxKind);
            this.Controls.Add(this.kryptonLabelKind);
            this.Controls.Add(this.kryptonButtonCancel);
            this.Controls.Add(this.kryptonButtonOK);
            this.Controls.Add(this.kryptonCheckBoxApply);
            this.Controls.Add(this.kryptonComboBoxDenoUnit);
            this.Controls.Add(this.kryptonLabelSlash);
            this.Controls.Add(this.kryptonComboBoxUnit);
            this.Controls.Add(this.kryptonLabelUnit);
            this.Controls.Add(this.kryptonDateTimePickerEBY);
            this.Controls.Add(this.kryptonTextBoxColumnName);
            this.Controls.Add(this.kryptonLabelEconomicBaseYear);
            this.Controls.Add(this.kryptonComboBoxCountry);
            this.Controls.Add(this.kryptonLabelCountry);
            this.Controls.Add(this.kryptonComboBoxDataType);
            this.Controls.Add(this.kryptonLabelDataType);
            this.Controls.Add(this.kryptonLabelColumnName);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "NormalizeColumnForm";
            this.Text = "Normalize Column";
            ((System.ComponentModel.ISupportInitialize)(this.kryptonComboBoxDataType)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonComboBoxCountry)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonComboBoxUnit)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonComboBoxDenoUnit)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonComboBoxKind)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelColumnName;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelDataType;
        private ComponentFactory.Krypton.Toolkit.KryptonComboBox kryptonComboBoxDataType;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelCountry;
        private ComponentFactory.Krypton.Toolkit.KryptonComboBox kryptonComboBoxCountry;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelEconomicBaseYear;
        private ComponentFactory.Krypton.Toolkit.KryptonTextBox kryptonTextBoxColumnName;
        private ComponentFactory.Krypton.Toolkit.KryptonDateTimePicker kryptonDateTimePickerEBY;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelUnit;
        private ComponentFactory.Krypton.Toolkit.KryptonComboBox kryptonComboBoxUnit;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelSlash;
        private ComponentFactory.Krypton.Toolkit.KryptonComboBox kryptonComboBoxDenoUnit;
        private ComponentFactory.Krypton.Toolkit.KryptonCheckBox kryptonCheckBoxApply;
        private ComponentFactory.Krypton.Toolkit.KryptonButton kryptonButtonOK;
        private ComponentFactory.Krypton.Toolkit.KryptonButton kryptonButtonCancel;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelKind;
        private ComponentFactory.Krypton.Toolkit.KryptonComboBox kryptonComboBoxKind;
    }
}
