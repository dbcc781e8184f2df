using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using ComponentFactory.Krypton.Toolkit;

namespace EvroRix
{
    partial class MultiCurveFinderUserControl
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MultiCurveFinderUserControl));
            this.kryptonPanelMultiCuverFinder = new ComponentFactory.Krypton.Toolkit.KryptonPanel();
            this.mySplitContainerMultiCurveFinder = new MySplitContainer();
            this.kryptonHeaderGroupRegression = new ComponentFactory.Krypton.Toolkit.KryptonHeaderGroup();
            this.buttonSpecHeaderRegression = new ComponentFactory.Krypton.Toolkit.ButtonSpecHeaderGroup();
            this.kryptonPanelRegression = new ComponentFactory.Krypton.Toolkit.KryptonPanel();
            this.tableLayoutPanelLeft = new System.Windows.Forms.TableLayoutPanel();
            this.kryptonLabelYValue = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.checkedListBoxRegressionIndependent = new ComponentFactory.Krypton.Toolkit.KryptonCheckedListBox();
            this.kryptonLabelSelectedXValues = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.comboBoxRegressionDependent = new ComponentFactory.Krypton.Toolkit.KryptonComboBox();
            this.mySplitContainerMultiCurveChartAndStatistics = new MySplitContainer();
            this.multiCurveChartInMultiCurveFinder = new MultiCurveChartUserControl();
            this.kryptonHeaderGroupMultiCurveStatistics = new ComponentFactory.Krypton.Toolkit.KryptonHeaderGroup();
            this.buttonSpecHeaderGroupMultiCurveStatistics = new ComponentFactory.Krypton.Toolkit.ButtonSpecHeaderGroup();
            this.tableLayoutPanelRight = new System.Windows.Forms.TableLayoutPanel();
            this.kryptonLabelRegressionTable = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonDataGridViewRegressionTable = new ComponentFactory.Krypton.Toolkit.KryptonDataGridView();
            this.kryptonLabelCoefficientsTable = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonLabelAnovaTable = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonaGridViewAnovaTable = new ComponentFactory.Krypton.Toolkit.KryptonDataGridView();
            this.kryptonDataGridViewCoefficientsTable = new ComponentFactory.Krypton.Toolkit.KryptonDataGridView();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonPanelMultiCuverFinder)).BeginInit();
            this.kryptonPanelMultiCuverFinder.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.mySplitContainerMultiCurveFinder)).BeginInit();
            this.mySplitContainerMultiCurveFinder.Panel1.SuspendLayout();
            this.mySplitContainerMultiCurveFinder.Panel2.SuspendLayout();
            this.mySplitContainerMultiCurveFinder.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupRegression)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupRegression.Panel)).BeginInit();
            this.kryptonHeaderGroupRegression.Panel.SuspendLayout();
            this.kryptonHeaderGroupRegression.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonPanelRegression)).BeginInit();
            this.kryptonPanelRegression.SuspendLayout();
            this.tableLayoutPanelLeft.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.comboBoxRegressionDependent)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.mySplitContainerMultiCurveChartAndStatistics)).BeginInit();
            this.mySplitContainerMultiCurveChartAndStatistics.Panel1.SuspendLayout();
            this.mySplitContainerMultiCurveChartAndStatistics.Panel2.SuspendLayout();
            this.mySplitContainerMultiCurveChartAndStatistics.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupMultiCurveStatistics)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupMultiCurveStatistics.Panel)).BeginInit();
            this.kryptonHeaderGroupMultiCurveStatistics.Panel.SuspendLayout();
            this.kryptonHeaderGroupMultiCurveStatistics.SuspendLayout();
            this.tableLayoutPanelRight.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonDataGridViewRegressionTable)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonaGridViewAnovaTable)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonDataGridViewCoefficientsTable)).BeginInit();
            this.SuspendLayout();
            // 
            // kryptonPanelMultiCuverFinder
            // 
            this.kryptonPanelMultiCuverFinder.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonPanelMultiCuverFinder.Controls.Add(this.mySplitContainerMultiCurveFinder);
            this.kryptonPanelMultiCuverFinder.Location = new System.Drawing.Point(0, 0);
            this.kryptonPanelMultiCuverFinder.Name = "kryptonPanelMultiCuverFinder";
            this.kryptonPanelMultiCuverFinder.Size = new System.Drawing.Size(834, 557);
            this.kryptonPanelMultiCuverFinder.TabIndex = 0;
            // 
            // mySplitContainerMultiCurveFinder
            // 
            this.mySplitContainerMultiCurveFinder.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.mySplitContainerMultiCurveFinder.Cursor = System.Windows.Forms.Cursors.Default;
            this.mySplitContainerMultiCurveFinder.Location = new System.Drawing.Point(0, 0);
            this.mySplitContainerMultiCurveFinder.Name = "mySplitContainerMultiCurveFinder";
            // 
            // mySplitContainerMultiCurveFinder.Panel1
            // 
            this.mySplitContainerMultiCurveFinder.Panel1.Controls.Add(this.kryptonHeaderGroupRegression);
            // 
            // mySplitContainerMultiCurveFinder.Panel2
            // 
            this.mySplitContainerMultiCurveFinder.Panel2.AutoScroll = true;
            this.mySplitContainerMultiCurveFinder.Panel2.AutoScrollMargin = new System.Drawing.Size(3, 3);
            this.mySplitContainerMultiCurveFinder.Panel2.Controls.Add(this.mySplitContainerMultiCurveChartAndStatistics);
            this.mySplitContainerMultiCurveFinder.Size = new System.Drawing.Size(834, 557);
            this.mySplitContainerMultiCurveFinder.SplitterDistance = 259;
            this.mySplitContainerMultiCurveFinder.TabIndex = 0;
            // 
            // kryptonHeaderGroupRegression
            // 
            this.kryptonHeaderGroupRegression.ButtonSpecs.AddRange(new ComponentFactory.Krypton.Toolkit.ButtonSpecHeaderGroup[] {
            this.buttonSpecHeaderRegression});
            this.kryptonHeaderGroupRegression.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonHeaderGroupRegression.HeaderVisibleSecondary = false;
            this.kryptonHeaderGroupRegression.Location = new System.Drawing.Point(0, 0);
            this.kryptonHeaderGroupRegression.Name = "kryptonHeaderGroupRegression";
            // 
            // kryptonHeaderGroupRegression.Panel
            // 
            this.kryptonHeaderGroupRegression.Panel.Controls.Add(this.kryptonPanelRegression);
            this.kryptonHeaderGroupRegression.Size = new System.Drawing.Size(259, 557);
            this.kryptonHeaderGroupRegression.StateCommon.HeaderPrimary.Content.ShortText.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.kryptonHeaderGroupRegression.TabIndex = 0;
            this.kryptonHeaderGroupRegression.ValuesPrimary.Heading = "Regression";
            this.kryptonHeaderGroupRegression.ValuesPrimary.Image = null;
            // 
            // buttonSpecHeaderRegression
            // 
            this.buttonSpecHeaderRegression.Type = ComponentFactory.Krypton.Toolkit.PaletteButtonSpecStyle.ArrowLeft;
            this.buttonSpecHeaderRegression.UniqueName = "FC0031C0B2B74F822081CFD3A7978886";
            // 
            // kryptonPanelRegression
            // 
            this.kryptonPanelRegression.Controls.Add(this.tableLayoutPanelLeft);
            this.kryptonPanelRegression.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonPanelRegression.Location = new System.Drawing.Point(0, 0);
            this.kryptonPanelRegression.Name = "kryptonPanelRegression";
            this.kryptonPanelRegression.Size = new System.Drawing.Size(257, 535);
            this.kryptonPanelRegression.TabIndex = 0;
            // 
            // tableLayoutPanelLeft
            // 
            this.tableLayoutPanelLeft.BackColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanelLeft.ColumnCount = 2;
            this.tableLayoutPanelLeft.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 40F));
            this.tableLayoutPanelLeft.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 60F));
            this.tableLayoutPanelLeft.Controls.Add(this.kryptonLabelYValue, 0, 0);
            this.tableLayoutPanelLeft.Controls.Add(this.checkedListBoxRegressionIndependent, 0, 2);
            this.tableLayoutPanelLeft.Controls.Add(this.kryptonLabelSelectedXValues, 0, 1);
            this.tableLayoutPanelLeft.Controls.Add(this.comboBoxRegressionDependent, 1, 0);
            this.tableLayoutPanelLeft.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelLeft.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanelLeft.Name = "tableLayoutPanelLeft";
            this.tableLayoutPanelLeft.RowCount = 3;
            this.tableLayoutPanelLeft.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelLeft.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelLeft.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelLeft.Size = new System.Drawing.Size(257, 535);
            this.tableLayoutPanelLeft.TabIndex = 4;
            // 
            // kryptonLabelYValue
            // 
            this.kryptonLabelYValue.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonLabelYValue.Location = new System.Drawing.Point(0, 0);
            this.kryptonLabelYValue.Margin = new System.Windows.Forms.Padding(0);
            this.kryptonLabelYValue.Name = "kryptonLabelYValue";
            this.kryptonLabelYValue.Size = new System.Drawing.Size(102, 21);
            this.kryptonLabelYValue.StateCommon.ShortText.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.kryptonLabelYValue.TabIndex = 2;
            this.kryptonLabelYValue.Values.Text = "Dependent Variable:";
            // 
            // checkedListBoxRegressionIndependent
            // 
            this.checkedListBoxRegressionIndependent.CheckOnClick = true;
            this.tableLayoutPanelLeft.SetColumnSpan(this.checkedListBoxRegressionIndependent, 2);
            this.checkedListBoxRegressionIndependent.Dock = System.Windows.Forms.DockStyle.Fill;
            this.checkedListBoxRegressionIndependent.Enabled = false;
            this.checkedListBoxRegressionIndependent.Location = new System.Drawing.Point(0, 37);
            this.checkedListBoxRegressionIndependent.Margin = new System.Windows.Forms.Padding(0);
            this.checkedListBoxRegressionIndependent.Name = "checkedListBoxRegressionIndependent";
            this.checkedListBoxRegressionIndependent.Size = new System.Drawing.Size(257, 498);
            this.checkedListBoxRegressionIndependent.TabIndex = 1;
            this.checkedListBoxRegressionIndependent.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.checkedListBoxRegressionIndependent_ItemCheck);
            // 
            // kryptonLabelSelectedXValues
            // 
            this.tableLayoutPanelLeft.SetColumnSpan(this.kryptonLabelSelectedXValues, 2);
            this.kryptonLabelSelectedXValues.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonLabelSelectedXValues.Location = new System.Drawing.Point(0, 21);
            this.kryptonLabelSelectedXValues.Margin = new System.Windows.Forms.Padding(0);
            this.kryptonLabelSelectedXValues.Name = "kryptonLabelSelectedXValues";
            this.kryptonLabelSelectedXValues.Size = new System.Drawing.Size(257, 16);
            this.kryptonLabelSelectedXValues.StateCommon.ShortText.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.kryptonLabelSelectedXValues.TabIndex = 3;
            this.kryptonLabelSelectedXValues.Values.Text = "Selected Independent Variables:";
            // 
            // comboBoxRegressionDependent
            // 
            this.comboBoxRegressionDependent.Dock = System.Windows.Forms.DockStyle.Fill;
            this.comboBoxRegressionDependent.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxRegressionDependent.DropDownWidth = 202;
            this.comboBoxRegressionDependent.Enabled = false;
            this.comboBoxRegressionDependent.Location = new System.Drawing.Point(102, 0);
            this.comboBoxRegressionDependent.Margin = new System.Windows.Forms.Padding(0);
            this.comboBoxRegressionDependent.Name = "comboBoxRegressionDependent";
            this.comboBoxRegressionDependent.Size = new System.Drawing.Size(155, 21);
            this.comboBoxRegressionDependent.TabIndex = 0;
            this.comboBoxRegressionDependent.SelectedIndexChanged += new System.EventHandler(this.comboBoxRegressionDependent_SelectedIndexChanged);
            this.comboBoxRegressionDependent.SelectionChangeCommitted += new System.EventHandler(this.comboBoxRegressionDependent_SelectionChangeCommitted);
            // 
            // mySplitContainerMultiCurveChartAndStatistics
            // 
            this.mySplitContainerMultiCurveChartAndStatistics.Cursor = System.Windows.Forms.Cursors.Default;
            this.mySplitContainerMultiCurveChartAndStatistics.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mySplitContainerMultiCurveChartAndStatistics.Location = new System.Drawing.Point(0, 0);
            this.mySplitContainerMultiCurveChartAndStatistics.Name = "mySplitContainerMultiCurveChartAndStatistics";
            // 
            // mySplitContainerMultiCurveChartAndStatistics.Panel1
            // 
            this.mySplitContainerMultiCurveChartAndStatistics.Panel1.Controls.Add(this.multiCurveChartInMultiCurveFinder);
            // 
            // mySplitContainerMultiCurveChartAndStatistics.Panel2
            // 
            this.mySplitContainerMultiCurveChartAndStatistics.Panel2.Controls.Add(this.kryptonHeaderGroupMultiCurveStatistics);
            this.mySplitContainerMultiCurveChartAndStatistics.Size = new System.Drawing.Size(571, 557);
            this.mySplitContainerMultiCurveChartAndStatistics.SplitterDistance = 312;
            this.mySplitContainerMultiCurveChartAndStatistics.TabIndex = 10;
            // 
            // multiCurveChartInMultiCurveFinder
            // 
            this.multiCurveChartInMultiCurveFinder.Dock = System.Windows.Forms.DockStyle.Fill;
            this.multiCurveChartInMultiCurveFinder.Location = new System.Drawing.Point(0, 0);
            this.multiCurveChartInMultiCurveFinder.Name = "multiCurveChartInMultiCurveFinder";
            this.multiCurveChartInMultiCurveFinder.PageTitle = "";
            this.multiCurveChartInMultiCurveFinder.Size = new System.Drawing.Size(312, 557);
            this.multiCurveChartInMultiCurveFinder.TabIndex = 0;
            this.multiCurveChartInMultiCurveFinder.Visible = false;
            // 
            // kryptonHeaderGroupMultiCurveStatistics
            // 
            this.kryptonHeaderGroupMultiCurveStatistics.ButtonSpecs.AddRange(new ComponentFactory.Krypton.Toolkit.ButtonSpecHeaderGroup[] {
            this.buttonSpecHeaderGroupMultiCurveStatistics});
            this.kryptonHeaderGroupMultiCurveStatistics.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonHeaderGroupMultiCurveStatistics.HeaderVisibleSecondary = false;
            this.kryptonHeaderGroupMultiCurveStatistics.Location = new System.Drawing.Point(0, 0);
            this.kryptonHeaderGroupMultiCurveStatistics.Name = "kryptonHeaderGroupMultiCurveStatistics";
            // 
            // kryptonHeaderGroupMultiCurveStatistics.Panel
            // 
            this.kryptonHeaderGroupMultiCurveStatistics.Panel.AutoScroll = true;
            this.kryptonHeaderGroupMultiCurveStatistics.Panel.Controls.Add(this.tableLayoutPanelRight);
            this.kryptonHeaderGroupMultiCurveStatistics.Size = new System.Drawing.Size(255, 557);
            this.kryptonHeaderGroupMultiCurveStatistics.StateCommon.HeaderPrimary.Content.ShortText.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.kryptonHeaderGroupMultiCurveStatistics.TabIndex = 0;
            this.kryptonHeaderGroupMultiCurveStatistics.ValuesPrimary.Heading = "Statistics";
            this.kryptonHeaderGroupMultiCurveStatistics.ValuesPrimary.Image = null;
            // 
            // buttonSpecHeaderGroupMultiCurveStatistics
            // 
            this.buttonSpecHeaderGroupMultiCurveStatistics.Type = ComponentFactory.Krypton.Toolkit.PaletteButtonSpecStyle.ArrowRight;
            this.buttonSpecHeaderGroupMultiCurveStatistics.UniqueName = "3AE063E7586D4F10ADA107F40AB1DFDD";
            // 
            // tableLayoutPanelRight
            // 
            this.tableLayoutPanelRight.BackColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanelRight.ColumnCount = 1;
            this.tableLayoutPanelRight.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelRight.Controls.Add(this.kryptonLabelRegressionTable, 0, 0);
            this.tableLayoutPanelRight.Controls.Add(this.kryptonDataGridViewRegressionTable, 0, 1);
            this.tableLayoutPanelRight.Controls.Add(this.kryptonLabelCoefficientsTable, 0, 4);
            this.tableLayoutPanelRight.Controls.Add(this.kryptonLabelAnovaTable, 0, 2);
            this.tableLayoutPanelRight.Controls.Add(this.kryptonaGridViewAnovaTable, 0, 3);
            this.tableLayoutPanelRight.Controls.Add(this.kryptonDataGridViewCoefficientsTable, 0, 5);
            this.tableLayoutPanelRight.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelRight.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanelRight.Name = "tableLayoutPanelRight";
            this.tableLayoutPanelRight.RowCount = 6;
            this.tableLayoutPanelRight.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tableLayoutPanelRight.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 47.05882F));
            this.tableLayoutPanelRight.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tableLayoutPanelRight.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 31.76471F));
            this.tableLayoutPanelRight.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tableLayoutPanelRight.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 21.17647F));
            this.tableLayoutPanelRight.Size = new System.Drawing.Size(253, 535);
            this.tableLayoutPanelRight.TabIndex = 9;
            // 
            // kryptonLabelRegressionTable
            // 
            this.kryptonLabelRegressionTable.AutoSize = false;
            this.kryptonLabelRegressionTable.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonLabelRegressionTable.LabelStyle = ComponentFactory.Krypton.Toolkit.LabelStyle.TitleControl;
            this.kryptonLabelRegressionTable.Location = new System.Drawing.Point(3, 3);
            this.kryptonLabelRegressionTable.Name = "kryptonLabelRegressionTable";
            this.kryptonLabelRegressionTable.Size = new System.Drawing.Size(247, 24);
            this.kryptonLabelRegressionTable.StateNormal.ShortText.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.kryptonLabelRegressionTable.TabIndex = 8;
            this.kryptonLabelRegressionTable.Values.Text = "Regression Table";
            // 
            // kryptonDataGridViewRegressionTable
            // 
            this.kryptonDataGridViewRegressionTable.AllowUserToAddRows = false;
            this.kryptonDataGridViewRegressionTable.AllowUserToDeleteRows = false;
            this.kryptonDataGridViewRegressionTable.AllowUserToResizeRows = false;
            this.kryptonDataGridViewRegressionTable.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.kryptonDataGridViewRegressionTable.ColumnHeadersHeight = 30;
            this.kryptonDataGridViewRegressionTable.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonDataGridViewRegressionTable.Location = new System.Drawing.Point(0, 30);
            this.kryptonDataGridViewRegressionTable.Margin = new System.Windows.Forms.Padding(0);
            this.kryptonDataGridViewRegressionTable.Name = "kryptonDataGridViewRegressionTable";
            this.kryptonDataGridViewRegressionTable.ReadOnly = true;
            this.kryptonDataGridViewRegressionTable.RowHeadersVisible = false;
            this.kryptonDataGridViewRegressionTable.Size = new System.Drawing.Size(253, 209);
            this.kryptonDataGridViewRegressionTable.TabIndex = 0;
            this.kryptonDataGridViewRegressionTable.TabStop = false;
            this.kryptonDataGridViewRegressionTable.DataSourceChanged += new System.EventHandler(this.kryptonDataGridViewRegressionTable_DataSourceChanged);
            this.kryptonDataGridViewRegressionTable.CellMouseDown += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.kryptonDataGridViewRegressionTable_CellMouseDown);
            this.kryptonDataGridViewRegressionTable.ColumnHeaderMouseClick += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.kryptonDataGridViewRegressionTable_ColumnHeaderMouseClick);
            this.kryptonDataGridViewRegressionTable.KeyDown += new System.Windows.Forms.KeyEventHandler(this.kryptonDataGridViewRegressionTable_KeyDown);
            // 
            // kryptonLabelCoefficientsTable
            // 
            this.kryptonLabelCoefficientsTable.AutoSize = false;
            this.kryptonLabelCoefficientsTable.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonLabelCoefficientsTable.LabelStyle = ComponentFactory.Krypton.Toolkit.LabelStyle.TitleControl;
            this.kryptonLabelCoefficientsTable.Location = new System.Drawing.Point(3, 413);
            this.kryptonLabelCoefficientsTable.Name = "kryptonLabelCoefficientsTable";
            this.kryptonLabelCoefficientsTable.Size = new System.Drawing.Size(247, 24);
            this.kryptonLabelCoefficientsTable.StateNormal.ShortText.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.kryptonLabelCoefficientsTable.TabIndex = 6;
            this.kryptonLabelCoefficientsTable.Values.Text = "Coefficients Table";
            // 
            // kryptonLabelAnovaTable
            // 
            this.kryptonLabelAnovaTable.AutoSize = false;
            this.kryptonLabelAnovaTable.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonLabelAnovaTable.LabelStyle = ComponentFactory.Krypton.Toolkit.LabelStyle.TitleControl;
            this.kryptonLabelAnovaTable.Location = new System.Drawing.Point(3, 242);
            this.kryptonLabelAnovaTable.Name = "kryptonLabelAnovaTable";
            this.kryptonLabelAnovaTable.Size = new System.Drawing.Size(247, 24);
            this.kryptonLabelAnovaTable.StateNormal.ShortText.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.kryptonLabelAnovaTable.TabIndex = 7;
            this.kryptonLabelAnovaTable.Values.Text = "Anova Table";
            // 
            // kryptonaGridViewAnovaTable
            // 
            this.kryptonaGridViewAnovaTable.AllowUserToAddRows = false;
            this.kryptonaGridViewAnovaTable.AllowUserToDeleteRows = false;
            this.kryptonaGridViewAnovaTable.AllowUserToResizeRows = false;
            this.kryptonaGridViewAnovaTable.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.kryptonaGridViewAnovaTable.ColumnHeadersHeight = 30;
            this.kryptonaGridViewAnovaTable.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonaGridViewAnovaTable.Location = new System.Drawing.Point(0, 269);
            this.kryptonaGridViewAnovaTable.Margin = new System.Windows.Forms.Padding(0);
            this.kryptonaGridViewAnovaTable.Name = "kryptonaGridViewAnovaTable";
            this.kryptonaGridViewAnovaTable.ReadOnly = true;
            this.kryptonaGridViewAnovaTable.RowHeadersVisible = false;
            this.kryptonaGridViewAnovaTable.Size = new System.Drawing.Size(253, 141);
            this.kryptonaGridViewAnovaTable.TabIndex = 1;
            this.kryptonaGridViewAnovaTable.TabStop = false;
            this.kryptonaGridViewAnovaTable.DataSourceChanged += new System.EventHandler(this.kryptonaGridViewAnovaTable_DataSourceChanged);
            this.kryptonaGridViewAnovaTable.CellMouseDown += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.kryptonaGridViewAnovaTable_CellMouseDown);
            this.kryptonaGridViewAnovaTable.ColumnHeaderMouseClick += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.kryptonaGridViewAnovaTable_ColumnHeaderMouseClick);
            this.kryptonaGridViewAnovaTable.KeyDown += new System.Windows.Forms.KeyEventHandler(this.kryptonaGridViewAnovaTable_KeyDown);
            // 
            // kryptonDataGridViewCoefficientsTable
            // 
            this.kryptonDataGridViewCoefficientsTable.AllowUserToAddRows = false;
            this.kryptonDataGridViewCoefficientsTable.AllowUserToDeleteRows = false;
            this.kryptonDataGridViewCoefficientsTable.AllowUserToResizeRows = false;
            this.kryptonDataGridViewCoefficientsTable.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.kryptonDataGridViewCoefficientsTable.ColumnHeadersHeight = 30;
            this.kryptonDataGridViewCoefficientsTable.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonDataGridViewCoefficientsTable.Location = new System.Drawing.Point(0, 440);
            this.kryptonDataGridViewCoefficientsTable.Margin = new System.Windows.Forms.Padding(0);
            this.kryptonDataGridViewCoefficientsTable.Name = "kryptonDataGridViewCoefficientsTable";
            this.kryptonDataGridViewCoefficientsTable.ReadOnly = true;
            this.kryptonDataGridViewCoefficientsTable.RowHeadersVisible = false;
            this.kryptonDataGridViewCoefficientsTable.Size = new System.Drawing.Size(253, 95);
            this.kryptonDataGridViewCoefficientsTable.TabIndex = 2;
            this.kryptonDataGridViewCoefficientsTable.TabStop = false;
            this.kryptonDataGridViewCoefficientsTable.DataSourceChanged += new System.EventHandler(this.kryptonDataGridViewCoefficientsTable_DataSourceChanged);
            this.kryptonDataGridViewCoefficientsTable.CellMouseDown += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.kryptonDataGridViewCoefficientsTable_CellMouseDown);
            this.kryptonDataGridViewCoefficientsTable.ColumnHeaderMouseClick += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.kryptonDataGridViewCoefficientsTable_ColumnHeaderMouseClick);
            this.kryptonDataGridViewCoefficientsTable.KeyDown += new System.Windows.Forms.KeyEventHandler(this.kryptonDataGridViewCoefficientsTable_KeyDown);
            // 
            // MultiCurveFinderUserControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.kryptonPanelMultiCuverFinder);
            this.Name = "MultiCurveFinderUserControl";
            this.Size = new System.Drawing.Size(834, 557);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonPanelMultiCuverFinder)).EndInit();
            this.kryptonPanelMultiCuverFinder.ResumeLayout(false);
            this.mySplitContainerMultiCurveFinder.Panel1.ResumeLayout(false);
            this.mySplitContainerMultiCurveFinder.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.mySplitContainerMultiCurveFinder)).EndInit();
            this.mySplitContainerMultiCurveFinder.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupRegression.Panel)).EndInit();
            this.kryptonHeaderGroupRegression.Panel.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupRegression)).EndInit();
            this.kryptonHeaderGroupRegression.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonPanelRegression)).EndInit();
            this.kryptonPanelRegression.ResumeLayout(false);
            this.tableLayoutPanelLeft.ResumeLayout(false);
            this.tableLayoutPanelLeft.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.comboBoxRegressionDependent)).EndInit();
            this.mySplitContainerMultiCurveChartAndStatistics.Panel1.ResumeLayout(false);
            this.mySplitContainerMultiCurveChartAndStatistics.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.mySplitContainerMultiCurveChartAndStatistics)).EndInit();
            this.mySplitContainerMultiCurveChartAndStatistics.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupMultiCurveStatistics.Panel)).EndInit();
            this.kryptonHeaderGroupMultiCurveStatistics.Panel.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupMultiCurveStatistics)).EndInit();
            this.kryptonHeaderGroupMultiCurveStatistics.ResumeLayout(false);
            this.tableLayoutPanelRight.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonDataGridViewRegressionTable)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonaGridViewAnovaTable)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonDataGridViewCoefficientsTable)).EndInit();
            this.ResumeLayout(false);

        }

        private ComponentFactory.Krypton.Toolkit.KryptonPanel kryptonPanelMultiCuverFinder;
        private MySplitContainer mySplitContainerMultiCurveFinder;
        private ComponentFactory.Krypton.Toolkit.KryptonHeaderGroup kryptonHeaderGroupRegression;
        private ComponentFactory.Krypton.Toolkit.ButtonSpecHeaderGroup buttonSpecHeaderRegression;
        private ComponentFactory.Krypton.Toolkit.KryptonPanel kryptonPanelRegression;
        private ComponentFactory.Krypton.Toolkit.KryptonCheckedListBox checkedListBoxRegressionIndependent;
        private ComponentFactory.Krypton.Toolkit.KryptonComboBox comboBoxRegressionDependent;
        private ComponentFactory.Krypton.Toolkit.KryptonDataGridView kryptonDataGridViewRegressionTable;
        private ComponentFactory.Krypton.Toolkit.KryptonDataGridView kryptonDataGridViewCoefficientsTable;
        private ComponentFactory.Krypton.Toolkit.KryptonDataGridView kryptonaGridViewAnovaTable;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelSelectedXValues;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelYValue;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelRegressionTable;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelAnovaTable;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelCoefficientsTable;
        private MySplitContainer mySplitContainerMultiCurveChartAndStatistics;
        private ComponentFactory.Krypton.Toolkit.KryptonHeaderGroup kryptonHeaderGroupMultiCurveStatistics;
        private ComponentFactory.Krypton.Toolkit.ButtonSpecHeaderGroup buttonSpecHeaderGroupMultiCurveStatistics;
        private MultiCurveChartUserControl multiCurveChartInMultiCurveFinder;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanelLeft;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanelRight;
    }
}
