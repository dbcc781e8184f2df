namespace EvroRix
{
    partial class DistributionFinderUserControl
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        private void InitializeComponent()
        {
            this.mySplitContainerDistributionFinder = new EvroRix.MySplitContainer();
            this.kryptonHeaderGroupLeftPane = new ComponentFactory.Krypton.Toolkit.KryptonHeaderGroup();
            this.buttonSpecHeaderGroupLeftPane = new ComponentFactory.Krypton.Toolkit.ButtonSpecHeaderGroup();
            this.kryptonPanelLeftPane = new ComponentFactory.Krypton.Toolkit.KryptonPanel();
            this.tableLayoutPanelLeft = new System.Windows.Forms.TableLayoutPanel();
            this.kryptonLabelDV = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonComboBoxDV = new ComponentFactory.Krypton.Toolkit.KryptonComboBox();
            this.mySplitContainerChartAndStatistics = new EvroRix.MySplitContainer();
            this.myHistogramChart = new EvroRix.MyHistogramChartUserControl();
            this.myBoxPlotDataChart = new EvroRix.MyBoxPlotUserControl();
            this.kryptonHeaderGroupRightPane = new ComponentFactory.Krypton.Toolkit.KryptonHeaderGroup();
            this.buttonSpecHeaderGroupRightPane = new ComponentFactory.Krypton.Toolkit.ButtonSpecHeaderGroup();
            this.mySplitContainerDistributionFinderSettings = new EvroRix.MySplitContainer();
            this.tableLayoutPanelRight = new System.Windows.Forms.TableLayoutPanel();
            this.kryptonDataGridViewDataTabStat = new ComponentFactory.Krypton.Toolkit.KryptonDataGridView();
            this.labelObservations = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonLabelDistChartType = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonComboDistributionChartType = new ComponentFactory.Krypton.Toolkit.KryptonComboBox();
            this.distributionConfigGroup = new ComponentFactory.Krypton.Toolkit.KryptonGroupBox();
            this.checkSample = new ComponentFactory.Krypton.Toolkit.KryptonCheckBox();
            this.comboBinOptions = new ComponentFactory.Krypton.Toolkit.KryptonComboBox();
            this.kryptonButtonFilterOutliers = new ComponentFactory.Krypton.Toolkit.KryptonButton();
            this.checkTriangular = new ComponentFactory.Krypton.Toolkit.KryptonCheckBox();
            this.checkNormal = new ComponentFactory.Krypton.Toolkit.KryptonCheckBox();
            this.checkLogNormal = new ComponentFactory.Krypton.Toolkit.KryptonCheckBox();
            this.kryptonComboWPercentiles = new ComponentFactory.Krypton.Toolkit.KryptonComboBox();
            this.kryptonLabelWPercentiles = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonHistogramBin = new ComponentFactory.Krypton.Toolkit.KryptonTextBox();
            this.kryptonLabelBins = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            ((System.ComponentModel.ISupportInitialize)(this.mySplitContainerDistributionFinder)).BeginInit();
            this.mySplitContainerDistributionFinder.Panel1.SuspendLayout();
            this.mySplitContainerDistributionFinder.Panel2.SuspendLayout();
            this.mySplitContainerDistributionFinder.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupLeftPane)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupLeftPane.Panel)).BeginInit();
            this.kryptonHeaderGroupLeftPane.Panel.SuspendLayout();
            this.kryptonHeaderGroupLeftPane.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonPanelLeftPane)).BeginInit();
            this.kryptonPanelLeftPane.SuspendLayout();
            this.tableLayoutPanelLeft.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonComboBoxDV)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.mySplitContainerChartAndStatistics)).BeginInit();
            this.mySplitContainerChartAndStatistics.Panel1.SuspendLayout();
            this.mySplitContainerChartAndStatistics.Panel2.SuspendLayout();
            this.mySplitContainerChartAndStatistics.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupRightPane)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupRightPane.Panel)).BeginInit();
            this.kryptonHeaderGroupRightPane.Panel.SuspendLayout();
            this.kryptonHeaderGroupRightPane.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.mySplitContainerDistributionFinderSettings)).BeginInit();
            this.mySplitContainerDistributionFinderSettings.Panel1.SuspendLayout();
            this.mySplitContainerDistributionFinderSettings.Panel2.SuspendLayout();
            this.mySplitContainerDistributionFinderSettings.SuspendLayout();
            this.tableLayoutPanelRight.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonDataGridViewDataTabStat)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonComboDistributionChartType)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.distributionConfigGroup)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.distributionConfigGroup.Panel)).BeginInit();
            this.distributionConfigGroup.Panel.SuspendLayout();
            this.distributionConfigGroup.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.comboBinOptions)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonComboWPercentiles)).BeginInit();
            this.SuspendLayout();
            // 
            // mySplitContainerDistributionFinder
            // 
            this.mySplitContainerDistributionFinder.Cursor = System.Windows.Forms.Cursors.Default;
            this.mySplitContainerDistributionFinder.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mySplitContainerDistributionFinder.Location = new System.Drawing.Point(0, 0);
            this.mySplitContainerDistributionFinder.Name = "mySplitContainerDistributionFinder";
            // 
            // mySplitContainerDistributionFinder.Panel1
            // 
            this.mySplitContainerDistributionFinder.Panel1.Controls.Add(this.kryptonHeaderGroupLeftPane);
            // 
            // mySplitContainerDistributionFinder.Panel2
            // 
            this.mySplitContainerDistributionFinder.Panel2.Controls.Add(this.mySplitContainerChartAndStatistics);
            this.mySplitContainerDistributionFinder.Size = new System.Drawing.Size(1107, 369);
            this.mySplitContainerDistributionFinder.SplitterDistance = 276;
            this.mySplitContainerDistributionFinder.TabIndex = 2;
            // 
            // kryptonHeaderGroupLeftPane
            // 
            this.kryptonHeaderGroupLeftPane.ButtonSpecs.AddRange(new ComponentFactory.Krypton.Toolkit.ButtonSpecHeaderGroup[] {
            this.buttonSpecHeaderGroupLeftPane});
            this.kryptonHeaderGroupLeftPane.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonHeaderGroupLeftPane.HeaderVisibleSecondary = false;
            this.kryptonHeaderGroupLeftPane.Location = new System.Drawing.Point(0, 0);
            this.kryptonHeaderGroupLeftPane.Name = "kryptonHeaderGroupLeftPane";
            // 
            // kryptonHeaderGroupLeftPane.Panel
            // 
            this.kryptonHeaderGroupLeftPane.Panel.Controls.Add(this.kryptonPanelLeftPane);
            this.kryptonHeaderGroupLeftPane.Size = new System.Drawing.Size(276, 369);
            this.kryptonHeaderGroupLeftPane.StateCommon.HeaderPrimary.Content.ShortText.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.kryptonHeaderGroupLeftPane.TabIndex = 0;
            this.kryptonHeaderGroupLeftPane.ValuesPrimary.Heading = "Dependent Variables";
            this.kryptonHeaderGroupLeftPane.ValuesPrimary.Image = null;
            // 
            // buttonSpecHeaderGroupLeftPane
            // 
            this.buttonSpecHeaderGroupLeftPane.Type = ComponentFactory.Krypton.Toolkit.PaletteButtonSpecStyle.ArrowLeft;
            this.buttonSpecHeaderGroupLeftPane.UniqueName = "15ED6E0F51D04D70B1AB29150A8220BB";
            // 
            // kryptonPanelLeftPane
            // 
            this.kryptonPanelLeftPane.Controls.Add(this.tableLayoutPanelLeft);
            this.kryptonPanelLeftPane.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonPanelLeftPane.Location = new System.Drawing.Point(0, 0);
            this.kryptonPanelLeftPane.Name = "kryptonPanelLeftPane";
            this.kryptonPanelLeftPane.Size = new System.Drawing.Size(274, 347);
            this.kryptonPanelLeftPane.TabIndex = 0;
            // 
            // tableLayoutPanelLeft
            // 
            this.tableLayoutPanelLeft.BackColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanelLeft.ColumnCount = 2;
            this.tableLayoutPanelLeft.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 45F));
            this.tableLayoutPanelLeft.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 55F));
            this.tableLayoutPanelLeft.Controls.Add(this.kryptonLabelDV, 0, 0);
            this.tableLayoutPanelLeft.Controls.Add(this.kryptonComboBoxDV, 1, 0);
            this.tableLayoutPanelLeft.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelLeft.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanelLeft.Name = "tableLayoutPanelLeft";
            this.tableLayoutPanelLeft.RowCount = 1;
            this.tableLayoutPanelLeft.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelLeft.Size = new System.Drawing.Size(274, 347);
            this.tableLayoutPanelLeft.TabIndex = 6;
            // 
            // kryptonLabelDV
            // 
            this.kryptonLabelDV.Location = new System.Drawing.Point(0, 0);
            this.kryptonLabelDV.Margin = new System.Windows.Forms.Padding(0);
            this.kryptonLabelDV.Name = "kryptonLabelDV";
            this.kryptonLabelDV.Size = new System.Drawing.Size(113, 16);
            this.kryptonLabelDV.StateCommon.ShortText.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.kryptonLabelDV.TabIndex = 4;
            this.kryptonLabelDV.Values.Text = "Dependent Variable:";
            // 
            // kryptonComboBoxDV
            // 
            this.kryptonComboBoxDV.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonComboBoxDV.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.kryptonComboBoxDV.DropDownWidth = 163;
            this.kryptonComboBoxDV.Enabled = false;
            this.kryptonComboBoxDV.Location = new System.Drawing.Point(123, 0);
            this.kryptonComboBoxDV.Margin = new System.Windows.Forms.Padding(0);
            this.kryptonComboBoxDV.Name = "kryptonComboBoxDV";
            this.kryptonComboBoxDV.Size = new System.Drawing.Size(151, 21);
            this.kryptonComboBoxDV.TabIndex = 5;
            this.kryptonComboBoxDV.SelectedIndexChanged += new System.EventHandler(this.kryptonComboBoxDV_SelectedIndexChanged);
            this.kryptonComboBoxDV.SelectionChangeCommitted += new System.EventHandler(this.kryptonComboBoxDV_SelectionChangeCommitted);
            // 
            // mySplitContainerChartAndStatistics
            // 
            this.mySplitContainerChartAndStatistics.Cursor = System.Windows.Forms.Cursors.Default;
            this.mySplitContainerChartAndStatistics.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mySplitContainerChartAndStatistics.Location = new System.Drawing.Point(0, 0);
            this.mySplitContainerChartAndStatistics.Name = "mySplitContainerChartAndStatistics";
            // 
            // mySplitContainerChartAndStatistics.Panel1
            // 
            this.mySplitContainerChartAndStatistics.Panel1.Controls.Add(this.myHistogramChart);
            this.mySplitContainerChartAndStatistics.Panel1.Controls.Add(this.myBoxPlotDataChart);
            // 
            // mySplitContainerChartAndStatistics.Panel2
            // 
            this.mySplitContainerChartAndStatistics.Panel2.Controls.Add(this.kryptonHeaderGroupRightPane);
            this.mySplitContainerChartAndStatistics.Size = new System.Drawing.Size(827, 369);
            this.mySplitContainerChartAndStatistics.SplitterDistance = 359;
            this.mySplitContainerChartAndStatistics.TabIndex = 1;
            // 
            // myHistogramChart
            // 
            this.myHistogramChart.BackColor = System.Drawing.Color.White;
            this.myHistogramChart.Bins = 0;
            this.myHistogramChart.CDFMode = false;
            this.myHistogramChart.Dock = System.Windows.Forms.DockStyle.Fill;
            this.myHistogramChart.Font = new System.Drawing.Font("Verdana", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.myHistogramChart.Location = new System.Drawing.Point(0, 0);
            this.myHistogramChart.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.myHistogramChart.Name = "myHistogramChart";
            this.myHistogramChart.PageTitle = "";
            this.myHistogramChart.PostPaintCountOnChartElement = 0;
            this.myHistogramChart.Size = new System.Drawing.Size(359, 369);
            this.myHistogramChart.TabIndex = 1;
            // 
            // myBoxPlotDataChart
            // 
            this.myBoxPlotDataChart.BackColor = System.Drawing.Color.White;
            this.myBoxPlotDataChart.Dock = System.Windows.Forms.DockStyle.Fill;
            this.myBoxPlotDataChart.Font = new System.Drawing.Font("Verdana", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.myBoxPlotDataChart.Location = new System.Drawing.Point(0, 0);
            this.myBoxPlotDataChart.Name = "myBoxPlotDataChart";
            this.myBoxPlotDataChart.PageTitle = "";
            this.myBoxPlotDataChart.PostPaintCountOnChartElement = 0;
            this.myBoxPlotDataChart.Size = new System.Drawing.Size(359, 369);
            this.myBoxPlotDataChart.TabIndex = 0;
            this.myBoxPlotDataChart.WhiskerPercentile = 0;
            // 
            // kryptonHeaderGroupRightPane
            // 
            this.kryptonHeaderGroupRightPane.ButtonSpecs.AddRange(new ComponentFactory.Krypton.Toolkit.ButtonSpecHeaderGroup[] {
            this.buttonSpecHeaderGroupRightPane});
            this.kryptonHeaderGroupRightPane.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonHeaderGroupRightPane.HeaderVisibleSecondary = false;
            this.kryptonHeaderGroupRightPane.Location = new System.Drawing.Point(0, 0);
            this.kryptonHeaderGroupRightPane.Name = "kryptonHeaderGroupRightPane";
            // 
            // kryptonHeaderGroupRightPane.Panel
            // 
            this.kryptonHeaderGroupRightPane.Panel.Controls.Add(this.mySplitContainerDistributionFinderSettings);
            this.kryptonHeaderGroupRightPane.Size = new System.Drawing.Size(464, 369);
            this.kryptonHeaderGroupRightPane.StateCommon.HeaderPrimary.Content.ShortText.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.kryptonHeaderGroupRightPane.TabIndex = 4;
            this.kryptonHeaderGroupRightPane.ValuesPrimary.Heading = "Statistics";
            this.kryptonHeaderGroupRightPane.ValuesPrimary.Image = null;
            // 
            // buttonSpecHeaderGroupRightPane
            // 
            this.buttonSpecHeaderGroupRightPane.Type = ComponentFactory.Krypton.Toolkit.PaletteButtonSpecStyle.ArrowRight;
            this.buttonSpecHeaderGroupRightPane.UniqueName = "AF3E487EDD4D4FD3BEAFFB15BB8BB10B";
            // 
            // mySplitContainerDistributionFinderSettings
            // 
            this.mySplitContainerDistributionFinderSettings.Cursor = System.Windows.Forms.Cursors.Default;
            this.mySplitContainerDistributionFinderSettings.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mySplitContainerDistributionFinderSettings.Location = new System.Drawing.Point(0, 0);
            this.mySplitContainerDistributionFinderSettings.Name = "mySplitContainerDistributionFinderSettings";
            this.mySplitContainerDistributionFinderSettings.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // mySplitContainerDistributionFinderSettings.Panel1
            // 
            this.mySplitContainerDistributionFinderSettings.Panel1.Controls.Add(this.tableLayoutPanelRight);
            // 
            // mySplitContainerDistributionFinderSettings.Panel2
            // 
            this.mySplitContainerDistributionFinderSettings.Panel2.Controls.Add(this.distributionConfigGroup);
            this.mySplitContainerDistributionFinderSettings.Size = new System.Drawing.Size(462, 347);
            this.mySplitContainerDistributionFinderSettings.SplitterDistance = 210;
            this.mySplitContainerDistributionFinderSettings.TabIndex = 0;
            // 
            // tableLayoutPanelRight
            // 
            this.tableLayoutPanelRight.BackColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanelRight.ColumnCount = 3;
            this.tableLayoutPanelRight.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25F));
            this.tableLayoutPanelRight.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 40F));
            this.tableLayoutPanelRight.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 35F));
            this.tableLayoutPanelRight.Controls.Add(this.kryptonDataGridViewDataTabStat, 0, 1);
            this.tableLayoutPanelRight.Controls.Add(this.labelObservations, 2, 0);
            this.tableLayoutPanelRight.Controls.Add(this.kryptonLabelDistChartType, 0, 0);
            this.tableLayoutPanelRight.Controls.Add(this.kryptonComboDistributionChartType, 1, 0);
            this.tableLayoutPanelRight.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelRight.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanelRight.Name = "tableLayoutPanelRight";
            this.tableLayoutPanelRight.RowCount = 2;
            this.tableLayoutPanelRight.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tableLayoutPanelRight.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelRight.Size = new System.Drawing.Size(462, 210);
            this.tableLayoutPanelRight.TabIndex = 4;
            // 
            // kryptonDataGridViewDataTabStat
            // 
            this.kryptonDataGridViewDataTabStat.AllowUserToAddRows = false;
            this.kryptonDataGridViewDataTabStat.AllowUserToDeleteRows = false;
            this.kryptonDataGridViewDataTabStat.AllowUserToResizeRows = false;
            this.kryptonDataGridViewDataTabStat.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.kryptonDataGridViewDataTabStat.ColumnHeadersHeight = 30;
            this.tableLayoutPanelRight.SetColumnSpan(this.kryptonDataGridViewDataTabStat, 3);
            this.kryptonDataGridViewDataTabStat.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonDataGridViewDataTabStat.Location = new System.Drawing.Point(3, 33);
            this.kryptonDataGridViewDataTabStat.Name = "kryptonDataGridViewDataTabStat";
            this.kryptonDataGridViewDataTabStat.ReadOnly = true;
            this.kryptonDataGridViewDataTabStat.RowHeadersVisible = false;
            this.kryptonDataGridViewDataTabStat.Size = new System.Drawing.Size(456, 174);
            this.kryptonDataGridViewDataTabStat.TabIndex = 0;
            this.kryptonDataGridViewDataTabStat.CellMouseDown += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.kryptonDataGridViewDataTabStat_CellMouseDown);
            this.kryptonDataGridViewDataTabStat.CellMouseUp += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.kryptonDataGridViewDataTabStat_CellMouseUp);
            this.kryptonDataGridViewDataTabStat.ColumnHeaderMouseClick += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.kryptonDataGridViewDataTabStat_ColumnHeaderMouseClick);
            this.kryptonDataGridViewDataTabStat.Enter += new System.EventHandler(this.kryptonDataGridViewDataTabStat_Enter);
            this.kryptonDataGridViewDataTabStat.KeyDown += new System.Windows.Forms.KeyEventHandler(this.kryptonDataGridViewDataTabStat_KeyDown);
            this.kryptonDataGridViewDataTabStat.Leave += new System.EventHandler(this.kryptonDataGridViewDataTabStat_Leave);
            // 
            // labelObservations
            // 
            this.labelObservations.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.labelObservations.Location = new System.Drawing.Point(311, 5);
            this.labelObservations.Margin = new System.Windows.Forms.Padding(0);
            this.labelObservations.Name = "labelObservations";
            this.labelObservations.Size = new System.Drawing.Size(139, 20);
            this.labelObservations.TabIndex = 3;
            this.labelObservations.Values.Text = "Observations: __________";
            // 
            // kryptonLabelDistChartType
            // 
            this.kryptonLabelDistChartType.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.kryptonLabelDistChartType.Location = new System.Drawing.Point(21, 5);
            this.kryptonLabelDistChartType.Margin = new System.Windows.Forms.Padding(0);
            this.kryptonLabelDistChartType.Name = "kryptonLabelDistChartType";
            this.kryptonLabelDistChartType.Size = new System.Drawing.Size(72, 20);
            this.kryptonLabelDistChartType.TabIndex = 2;
            this.kryptonLabelDistChartType.Values.Text = "Chart Type:";
            // 
            // kryptonComboDistributionChartType
            // 
            this.kryptonComboDistributionChartType.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.kryptonComboDistributionChartType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.kryptonComboDistributionChartType.DropDownWidth = 140;
            this.kryptonComboDistributionChartType.Location = new System.Drawing.Point(115, 4);
            this.kryptonComboDistributionChartType.Margin = new System.Windows.Forms.Padding(0);
            this.kryptonComboDistributionChartType.Name = "kryptonComboDistributionChartType";
            this.kryptonComboDistributionChartType.Size = new System.Drawing.Size(184, 21);
            this.kryptonComboDistributionChartType.TabIndex = 1;
            this.kryptonComboDistributionChartType.SelectedIndexChanged += new System.EventHandler(this.kryptonComboDistributionChartType_SelectedIndexChanged);
            // 
            // distributionConfigGroup
            // 
            this.distributionConfigGroup.Dock = System.Windows.Forms.DockStyle.Fill;
            this.distributionConfigGroup.Location = new System.Drawing.Point(0, 0);
            this.distributionConfigGroup.Name = "distributionConfigGroup";
            // 
            // distributionConfigGroup.Panel
            // 
            this.distributionConfigGroup.Panel.Controls.Add(this.checkSample);
            this.distributionConfigGroup.Panel.Controls.Add(this.comboBinOptions);
            this.distributionConfigGroup.Panel.Controls.Add(this.kryptonButtonFilterOutliers);
            this.distributionConfigGroup.Panel.Controls.Add(this.checkTriangular);
            this.distributionConfigGroup.Panel.Controls.Add(this.checkNormal);
            this.distributionConfigGroup.Panel.Controls.Add(this.checkLogNormal);
            this.distributionConfigGroup.Panel.Controls.Add(this.kryptonComboWPercentiles);
            this.distributionConfigGroup.Panel.Controls.Add(this.kryptonLabelWPercentiles);
            this.distributionConfigGroup.Panel.Controls.Add(this.kryptonHistogramBin);
            this.distributionConfigGroup.Panel.Controls.Add(this.kryptonLabelBins);
            this.distributionConfigGroup.Size = new System.Drawing.Size(462, 133);
            this.distributionConfigGroup.TabIndex = 3;
            this.distributionConfigGroup.Values.Heading = "Settings";
            // 
            // checkSample
            // 
            this.checkSample.Location = new System.Drawing.Point(6, 45);
            this.checkSample.Name = "checkSample";
            this.checkSample.Size = new System.Drawing.Size(49, 20);
            this.checkSample.TabIndex = 9;
            this.checkSample.Values.Text = "Data";
            this.checkSample.CheckedChanged += new System.EventHandler(this.checkSample_CheckedChanged);
            // 
            // comboBinOptions
            // 
            this.comboBinOptions.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBinOptions.DropDownWidth = 112;
            this.comboBinOptions.Location = new System.Drawing.Point(177, 4);
            this.comboBinOptions.Name = "comboBinOptions";
            this.comboBinOptions.Size = new System.Drawing.Size(124, 21);
            this.comboBinOptions.TabIndex = 8;
            this.comboBinOptions.SelectedIndexChanged += new System.EventHandler(this.comboBinOptions_SelectedIndexChanged);
            // 
            // kryptonButtonFilterOutliers
            // 
            this.kryptonButtonFilterOutliers.Enabled = false;
            this.kryptonButtonFilterOutliers.Location = new System.Drawing.Point(261, 4);
            this.kryptonButtonFilterOutliers.Name = "kryptonButtonFilterOutliers";
            this.kryptonButtonFilterOutliers.Size = new System.Drawing.Size(101, 25);
            this.kryptonButtonFilterOutliers.TabIndex = 7;
            this.kryptonButtonFilterOutliers.Values.Text = "Filter Outliers";
            this.kryptonButtonFilterOutliers.Click += new System.EventHandler(this.kryptonButtonFilterOutliers_Click);
            // 
            // checkTriangular
            // 
            this.checkTriangular.Location = new System.Drawing.Point(248, 45);
            this.checkTriangular.Name = "checkTriangular";
            this.checkTriangular.Size = new System.Drawing.Size(78, 20);
            this.checkTriangular.TabIndex = 6;
            this.checkTriangular.Values.Text = "Triangular";
            this.checkTriangular.CheckedChanged += new System.EventHandler(this.checkTriangular_CheckedChanged);
            // 
            // checkNormal
            // 
            this.checkNormal.Location = new System.Drawing.Point(177, 45);
            this.checkNormal.Name = "checkNormal";
            this.checkNormal.Size = new System.Drawing.Size(64, 20);
            this.checkNormal.TabIndex = 5;
            this.checkNormal.Values.Text = "Normal";
            this.checkNormal.CheckedChanged += new System.EventHandler(this.checkNormal_CheckedChanged);
            // 
            // checkLogNormal
            // 
            this.checkLogNormal.Location = new System.Drawing.Point(85, 45);
            this.checkLogNormal.Name = "checkLogNormal";
            this.checkLogNormal.Size = new System.Drawing.Size(85, 20);
            this.checkLogNormal.TabIndex = 4;
            this.checkLogNormal.Values.Text = "LogNormal";
            this.checkLogNormal.CheckedChanged += new System.EventHandler(this.checkLogNormal_CheckedChanged);
            // 
            // kryptonComboWPercentiles
            // 
            this.kryptonComboWPercentiles.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.kryptonComboWPercentiles.DropDownWidth = 121;
            this.kryptonComboWPercentiles.Location = new System.Drawing.Point(134, 4);
            this.kryptonComboWPercentiles.Name = "kryptonComboWPercentiles";
            this.kryptonComboWPercentiles.Size = new System.Drawing.Size(121, 21);
            this.kryptonComboWPercentiles.TabIndex = 3;
            this.kryptonComboWPercentiles.SelectedIndexChanged += new System.EventHandler(this.kryptonComboWPercentiles_SelectedIndexChanged);
            // 
            // kryptonLabelWPercentiles
            // 
            this.kryptonLabelWPercentiles.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonLabelWPercentiles.Location = new System.Drawing.Point(4, 6);
            this.kryptonLabelWPercentiles.Name = "kryptonLabelWPercentiles";
            this.kryptonLabelWPercentiles.Size = new System.Drawing.Size(124, 20);
            this.kryptonLabelWPercentiles.TabIndex = 2;
            this.kryptonLabelWPercentiles.Values.Text = "Whiskers Percentiles:";
            // 
            // kryptonHistogramBin
            // 
            this.kryptonHistogramBin.Location = new System.Drawing.Point(113, 6);
            this.kryptonHistogramBin.Name = "kryptonHistogramBin";
            this.kryptonHistogramBin.Size = new System.Drawing.Size(57, 23);
            this.kryptonHistogramBin.TabIndex = 1;
            this.kryptonHistogramBin.TextChanged += new System.EventHandler(this.kryptonHistogramBin_TextChanged);
            // 
            // kryptonLabelBins
            // 
            this.kryptonLabelBins.Location = new System.Drawing.Point(4, 4);
            this.kryptonLabelBins.Name = "kryptonLabelBins";
            this.kryptonLabelBins.Size = new System.Drawing.Size(84, 20);
            this.kryptonLabelBins.TabIndex = 0;
            this.kryptonLabelBins.Values.Text = "Bins Number:";
            // 
            // DistributionFinderUserControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.mySplitContainerDistributionFinder);
            this.Name = "DistributionFinderUserControl";
            this.Size = new System.Drawing.Size(1107, 369);
            this.mySplitContainerDistributionFinder.Panel1.ResumeLayout(false);
            this.mySplitContainerDistributionFinder.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.mySplitContainerDistributionFinder)).EndInit();
            this.mySplitContainerDistributionFinder.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupLeftPane.Panel)).EndInit();
            this.kryptonHeaderGroupLeftPane.Panel.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupLeftPane)).EndInit();
            this.kryptonHeaderGroupLeftPane.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonPanelLeftPane)).EndInit();
            this.kryptonPanelLeftPane.ResumeLayout(false);
            this.tableLayoutPanelLeft.ResumeLayout(false);
            this.tableLayoutPanelLeft.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonComboBoxDV)).EndInit();
            this.mySplitContainerChartAndStatistics.Panel1.ResumeLayout(false);
            this.mySplitContainerChartAndStatistics.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.mySplitContainerChartAndStatistics)).EndInit();
            this.mySplitContainerChartAndStatistics.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupRightPane.Panel)).EndInit();
            this.kryptonHeaderGroupRightPane.Panel.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupRightPane)).EndInit();
            this.kryptonHeaderGroupRightPane.ResumeLayout(false);
            this.mySplitContainerDistributionFinderSettings.Panel1.ResumeLayout(false);
            this.mySplitContainerDistributionFinderSettings.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.mySplitContainerDistributionFinderSettings)).EndInit();
            this.mySplitContainerDistributionFinderSettings.ResumeLayout(false);
            this.tableLayoutPanelRight.ResumeLayout(false);
            this.tableLayoutPanelRight.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonDataGridViewDataTabStat)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonComboDistributionChartType)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.distributionConfigGroup.Panel)).EndInit();
            this.distributionConfigGroup.Panel.ResumeLayout(false);
            this.distributionConfigGroup.Panel.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.distributionConfigGroup)).EndInit();
            this.distributionConfigGroup.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.comboBinOptions)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonComboWPercentiles)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private MyBoxPlotUserControl myBoxPlotDataChart;
        private MySplitContainer mySplitContainerChartAndStatistics;
        private ComponentFactory.Krypton.Toolkit.KryptonDataGridView kryptonDataGridViewDataTabStat;
        private ComponentFactory.Krypton.Toolkit.KryptonComboBox kryptonComboDistributionChartType;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelDistChartType;
        private MyHistogramChartUserControl myHistogramChart;
        private ComponentFactory.Krypton.Toolkit.KryptonGroupBox distributionConfigGroup;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelBins;
        private ComponentFactory.Krypton.Toolkit.KryptonTextBox kryptonHistogramBin;
        private ComponentFactory.Krypton.Toolkit.KryptonComboBox kryptonComboWPercentiles;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelWPercentiles;
        private ComponentFactory.Krypton.Toolkit.KryptonCheckBox checkLogNormal;
        private ComponentFactory.Krypton.Toolkit.KryptonCheckBox checkNormal;
        private ComponentFactory.Krypton.Toolkit.KryptonCheckBox checkTriangular;
        private ComponentFactory.Krypton.Toolkit.KryptonButton kryptonButtonFilterOutliers;
        private MySplitContainer mySplitContainerDistributionFinderSettings;
        private ComponentFactory.Krypton.Toolkit.KryptonComboBox comboBinOptions;
        private ComponentFactory.Krypton.Toolkit.KryptonCheckBox checkSample;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel labelObservations;
        private MySplitContainer mySplitContainerDistributionFinder;
        private ComponentFactory.Krypton.Toolkit.KryptonHeaderGroup kryptonHeaderGroupLeftPane;
        private ComponentFactory.Krypton.Toolkit.ButtonSpecHeaderGroup buttonSpecHeaderGroupLeftPane;
        private ComponentFactory.Krypton.Toolkit.KryptonPanel kryptonPanelLeftPane;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelDV;
        private ComponentFactory.Krypton.Toolkit.KryptonComboBox kryptonComboBoxDV;
        private ComponentFactory.Krypton.Toolkit.KryptonHeaderGroup kryptonHeaderGroupRightPane;
        private ComponentFactory.Krypton.Toolkit.ButtonSpecHeaderGroup buttonSpecHeaderGroupRightPane;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanelLeft;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanelRight;
    }
}
