using System.ComponentModel;

namespace EvroRix
{
    partial class DependencyFinderUserControl : EvroRixBaseControl
    {
        private int _widthLRCorrelation;
        private int _widthChartGrid;

        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private IContainer components = null;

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

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.kryptonPanelCorrelation = new ComponentFactory.Krypton.Toolkit.KryptonPanel();
            this.mySplitContainerCorrelation = new MySplitContainer();
            this.kryptonHeaderGroupCorrelationVar = new ComponentFactory.Krypton.Toolkit.KryptonHeaderGroup();
            this.buttonSpecCorrelationVarUp = new ComponentFactory.Krypton.Toolkit.ButtonSpecHeaderGroup();
            this.kryptonPanel1 = new ComponentFactory.Krypton.Toolkit.KryptonPanel();
            this.tableLayoutPanelLeft = new System.Windows.Forms.TableLayoutPanel();
            this.kryptonLabelDV = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.checkedListBoxCorrelation = new ComponentFactory.Krypton.Toolkit.KryptonCheckedListBox();
            this.kryptonLabelSIV = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
            this.kryptonComboBoxDV = new ComponentFactory.Krypton.Toolkit.KryptonComboBox();
            this.mySplitContainerChartGridAndStatistics = new MySplitContainer();
            this.kryptonHeaderGroupStatistics = new ComponentFactory.Krypton.Toolkit.KryptonHeaderGroup();
            this.buttonSpecHeaderGroupRanking = new ComponentFactory.Krypton.Toolkit.ButtonSpecHeaderGroup();
            this.kryptonDataGridViewStatistics = new ComponentFactory.Krypton.Toolkit.KryptonDataGridView();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonPanelCorrelation)).BeginInit();
            this.kryptonPanelCorrelation.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.mySplitContainerCorrelation)).BeginInit();
            this.mySplitContainerCorrelation.Panel1.SuspendLayout();
            this.mySplitContainerCorrelation.Panel2.SuspendLayout();
            this.mySplitContainerCorrelation.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupCorrelationVar)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupCorrelationVar.Panel)).BeginInit();
            this.kryptonHeaderGroupCorrelationVar.Panel.SuspendLayout();
            this.kryptonHeaderGroupCorrelationVar.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonPanel1)).BeginInit();
            this.kryptonPanel1.SuspendLayout();
            this.tableLayoutPanelLeft.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonComboBoxDV)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.mySplitContainerChartGridAndStatistics)).BeginInit();
            this.mySplitContainerChartGridAndStatistics.Panel2.SuspendLayout();
            this.mySplitContainerChartGridAndStatistics.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupStatistics)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupStatistics.Panel)).BeginInit();
            this.kryptonHeaderGroupStatistics.Panel.SuspendLayout();
            this.kryptonHeaderGroupStatistics.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonDataGridViewStatistics)).BeginInit();
            this.SuspendLayout();
            // 
            // kryptonPanelCorrelation
            // 
            this.kryptonPanelCorrelation.Controls.Add(this.mySplitContainerCorrelation);
            this.kryptonPanelCorrelation.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonPanelCorrelation.Location = new System.Drawing.Point(0, 0);
            this.kryptonPanelCorrelation.Name = "kryptonPanelCorrelation";
            this.kryptonPanelCorrelation.Size = new System.Drawing.Size(831, 472);
            this.kryptonPanelCorrelation.TabIndex = 0;
            // 
            // mySplitContainerCorrelation
            // 
            this.mySplitContainerCorrelation.Cursor = System.Windows.Forms.Cursors.Default;
            this.mySplitContainerCorrelation.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mySplitContainerCorrelation.Location = new System.Drawing.Point(0, 0);
            this.mySplitContainerCorrelation.Name = "mySplitContainerCorrelation";
            // 
            // mySplitContainerCorrelation.Panel1
            // 
            this.mySplitContainerCorrelation.Panel1.Controls.Add(this.kryptonHeaderGroupCorrelationVar);
            // 
            // mySplitContainerCorrelation.Panel2
            // 
            this.mySplitContainerCorrelation.Panel2.Controls.Add(this.mySplitContainerChartGridAndStatistics);
            this.mySplitContainerCorrelation.Size = new System.Drawing.Size(831, 472);
            this.mySplitContainerCorrelation.SplitterDistance = 312;
            this.mySplitContainerCorrelation.TabIndex = 0;
            // 
            // kryptonHeaderGroupCorrelationVar
            // 
            this.kryptonHeaderGroupCorrelationVar.ButtonSpecs.AddRange(new ComponentFactory.Krypton.Toolkit.ButtonSpecHeaderGroup[] {
            this.buttonSpecCorrelationVarUp});
            this.kryptonHeaderGroupCorrelationVar.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonHeaderGroupCorrelationVar.HeaderVisibleSecondary = false;
            this.kryptonHeaderGroupCorrelationVar.Location = new System.Drawing.Point(0, 0);
            this.kryptonHeaderGroupCorrelationVar.Name = "kryptonHeaderGroupCorrelationVar";
            // 
            // kryptonHeaderGroupCorrelationVar.Panel
            // 
            this.kryptonHeaderGroupCorrelationVar.Panel.Controls.Add(this.kryptonPanel1);
            this.kryptonHeaderGroupCorrelationVar.Size = new System.Drawing.Size(312, 472);
            this.kryptonHeaderGroupCorrelationVar.StateCommon.HeaderPrimary.Content.ShortText.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.kryptonHeaderGroupCorrelationVar.TabIndex = 0;
            this.kryptonHeaderGroupCorrelationVar.ValuesPrimary.Heading = "Correlation Variables";
            this.kryptonHeaderGroupCorrelationVar.ValuesPrimary.Image = null;
            // 
            // buttonSpecCorrelationVarUp
            // 
            this.buttonSpecCorrelationVarUp.Type = ComponentFactory.Krypton.Toolkit.PaletteButtonSpecStyle.ArrowLeft;
            this.buttonSpecCorrelationVarUp.UniqueName = "B91586348F4844488F89D3E88F7445A1";
            // 
            // kryptonPanel1
            // 
            this.kryptonPanel1.Controls.Add(this.tableLayoutPanelLeft);
            this.kryptonPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonPanel1.Location = new System.Drawing.Point(0, 0);
            this.kryptonPanel1.Name = "kryptonPanel1";
            this.kryptonPanel1.Size = new System.Drawing.Size(310, 450);
            this.kryptonPanel1.TabIndex = 1;
            // 
            // tableLayoutPanelLeft
            // 
            this.tableLayoutPanelLeft.BackColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanelLeft.ColumnCount = 2;
            this.tableLayoutPanelLeft.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 40F));
            this.tableLayoutPanelLeft.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 60F));
            this.tableLayoutPanelLeft.Controls.Add(this.kryptonLabelDV, 0, 0);
            this.tableLayoutPanelLeft.Controls.Add(this.checkedListBoxCorrelation, 0, 2);
            this.tableLayoutPanelLeft.Controls.Add(this.kryptonLabelSIV, 0, 1);
            this.tableLayoutPanelLeft.Controls.Add(this.kryptonComboBoxDV, 1, 0);
            this.tableLayoutPanelLeft.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelLeft.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanelLeft.Name = "tableLayoutPanelLeft";
            this.tableLayoutPanelLeft.RowCount = 3;
            this.tableLayoutPanelLeft.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelLeft.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanelLeft.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelLeft.Size = new System.Drawing.Size(310, 450);
            this.tableLayoutPanelLeft.TabIndex = 7;
            // 
            // kryptonLabelDV
            // 
            this.kryptonLabelDV.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonLabelDV.Location = new System.Drawing.Point(0, 0);
            this.kryptonLabelDV.Margin = new System.Windows.Forms.Padding(0);
            this.kryptonLabelDV.Name = "kryptonLabelDV";
            this.kryptonLabelDV.Size = new System.Drawing.Size(124, 21);
            this.kryptonLabelDV.StateCommon.ShortText.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.kryptonLabelDV.TabIndex = 4;
            this.kryptonLabelDV.Values.Text = "Dependent Variable:";
            // 
            // checkedListBoxCorrelation
            // 
            this.checkedListBoxCorrelation.CheckOnClick = true;
            this.tableLayoutPanelLeft.SetColumnSpan(this.checkedListBoxCorrelation, 2);
            this.checkedListBoxCorrelation.Dock = System.Windows.Forms.DockStyle.Fill;
            this.checkedListBoxCorrelation.Enabled = false;
            this.checkedListBoxCorrelation.Location = new System.Drawing.Point(0, 37);
            this.checkedListBoxCorrelation.Margin = new System.Windows.Forms.Padding(0);
            this.checkedListBoxCorrelation.Name = "checkedListBoxCorrelation";
            this.checkedListBoxCorrelation.Size = new System.Drawing.Size(310, 413);
            this.checkedListBoxCorrelation.TabIndex = 0;
            this.checkedListBoxCorrelation.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.checkedListBoxCorrelation_ItemCheck);
            // 
            // kryptonLabelSIV
            // 
            this.tableLayoutPanelLeft.SetColumnSpan(this.kryptonLabelSIV, 2);
            this.kryptonLabelSIV.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonLabelSIV.Location = new System.Drawing.Point(0, 21);
            this.kryptonLabelSIV.Margin = new System.Windows.Forms.Padding(0);
            this.kryptonLabelSIV.Name = "kryptonLabelSIV";
            this.kryptonLabelSIV.Size = new System.Drawing.Size(310, 16);
            this.kryptonLabelSIV.StateCommon.ShortText.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.kryptonLabelSIV.TabIndex = 6;
            this.kryptonLabelSIV.Values.Text = "Selected Independent Variables:";
            // 
            // kryptonComboBoxDV
            // 
            this.kryptonComboBoxDV.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonComboBoxDV.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.kryptonComboBoxDV.DropDownWidth = 163;
            this.kryptonComboBoxDV.Enabled = false;
            this.kryptonComboBoxDV.Location = new System.Drawing.Point(124, 0);
            this.kryptonComboBoxDV.Margin = new System.Windows.Forms.Padding(0);
            this.kryptonComboBoxDV.Name = "kryptonComboBoxDV";
            this.kryptonComboBoxDV.Size = new System.Drawing.Size(186, 21);
            this.kryptonComboBoxDV.TabIndex = 5;
            this.kryptonComboBoxDV.SelectedIndexChanged += new System.EventHandler(this.kryptonComboBoxDV_SelectedIndexChanged);
            this.kryptonComboBoxDV.SelectionChangeCommitted += new System.EventHandler(this.kryptonComboBoxDV_SelectionChangeCommitted);
            // 
            // mySplitContainerChartGridAndStatistics
            // 
            this.mySplitContainerChartGridAndStatistics.Cursor = System.Windows.Forms.Cursors.Default;
            this.mySplitContainerChartGridAndStatistics.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mySplitContainerChartGridAndStatistics.Location = new System.Drawing.Point(0, 0);
            this.mySplitContainerChartGridAndStatistics.Name = "mySplitContainerChartGridAndStatistics";
            // 
            // mySplitContainerChartGridAndStatistics.Panel2
            // 
            this.mySplitContainerChartGridAndStatistics.Panel2.Controls.Add(this.kryptonHeaderGroupStatistics);
            this.mySplitContainerChartGridAndStatistics.Size = new System.Drawing.Size(515, 472);
            this.mySplitContainerChartGridAndStatistics.SplitterDistance = 361;
            this.mySplitContainerChartGridAndStatistics.TabIndex = 0;
            // 
            // kryptonHeaderGroupStatistics
            // 
            this.kryptonHeaderGroupStatistics.ButtonSpecs.AddRange(new ComponentFactory.Krypton.Toolkit.ButtonSpecHeaderGroup[] {
            this.buttonSpecHeaderGroupRanking});
            this.kryptonHeaderGroupStatistics.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonHeaderGroupStatistics.HeaderVisibleSecondary = false;
            this.kryptonHeaderGroupStatistics.Location = new System.Drawing.Point(0, 0);
            this.kryptonHeaderGroupStatistics.Name = "kryptonHeaderGroupStatistics";
            // 
            // kryptonHeaderGroupStatistics.Panel
            // 
            this.kryptonHeaderGroupStatistics.Panel.Controls.Add(this.kryptonDataGridViewStatistics);
            this.kryptonHeaderGroupStatistics.Size = new System.Drawing.Size(150, 472);
            this.kryptonHeaderGroupStatistics.StateCommon.HeaderPrimary.Content.ShortText.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.kryptonHeaderGroupStatistics.TabIndex = 0;
            this.kryptonHeaderGroupStatistics.ValuesPrimary.Heading = "Statistics";
            this.kryptonHeaderGroupStatistics.ValuesPrimary.Image = null;
            // 
            // buttonSpecHeaderGroupRanking
            // 
            this.buttonSpecHeaderGroupRanking.Type = ComponentFactory.Krypton.Toolkit.PaletteButtonSpecStyle.ArrowRight;
            this.buttonSpecHeaderGroupRanking.UniqueName = "ABECCBE4E9974426A28BF8630D065E21";
            // 
            // kryptonDataGridViewStatistics
            // 
            this.kryptonDataGridViewStatistics.AllowUserToAddRows = false;
            this.kryptonDataGridViewStatistics.AllowUserToDeleteRows = false;
            this.kryptonDataGridViewStatistics.AllowUserToResizeRows = false;
            this.kryptonDataGridViewStatistics.ColumnHeadersHeight = 30;
            this.kryptonDataGridViewStatistics.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonDataGridViewStatistics.Location = new System.Drawing.Point(0, 0);
            this.kryptonDataGridViewStatistics.Name = "kryptonDataGridViewStatistics";
            this.kryptonDataGridViewStatistics.ReadOnly = true;
            this.kryptonDataGridViewStatistics.RowHeadersVisible = false;
            this.kryptonDataGridViewStatistics.Size = new System.Drawing.Size(148, 450);
            this.kryptonDataGridViewStatistics.TabIndex = 0;
            this.kryptonDataGridViewStatistics.DataSourceChanged += new System.EventHandler(this.kryptonDataGridViewStatistics_DataSourceChanged);
            this.kryptonDataGridViewStatistics.CellMouseDown += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.kryptonDataGridViewStatistics_CellMouseDown);
            this.kryptonDataGridViewStatistics.ColumnHeaderMouseClick += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.kryptonDataGridViewStatistics_ColumnHeaderMouseClick);
            this.kryptonDataGridViewStatistics.KeyDown += new System.Windows.Forms.KeyEventHandler(this.kryptonDataGridViewStatistics_KeyDown);
            // 
            // DependencyFinderUserControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.kryptonPanelCorrelation);
            this.Name = "DependencyFinderUserControl";
            this.Size = new System.Drawing.Size(831, 472);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonPanelCorrelation)).EndInit();
            this.kryptonPanelCorrelation.ResumeLayout(false);
            this.mySplitContainerCorrelation.Panel1.ResumeLayout(false);
            this.mySplitContainerCorrelation.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.mySplitContainerCorrelation)).EndInit();
            this.mySplitContainerCorrelation.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupCorrelationVar.Panel)).EndInit();
            this.kryptonHeaderGroupCorrelationVar.Panel.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupCorrelationVar)).EndInit();
            this.kryptonHeaderGroupCorrelationVar.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonPanel1)).EndInit();
            this.kryptonPanel1.ResumeLayout(false);
            this.tableLayoutPanelLeft.ResumeLayout(false);
            this.tableLayoutPanelLeft.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonComboBoxDV)).EndInit();
            this.mySplitContainerChartGridAndStatistics.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.mySplitContainerChartGridAndStatistics)).EndInit();
            this.mySplitContainerChartGridAndStatistics.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupStatistics.Panel)).EndInit();
            this.kryptonHeaderGroupStatistics.Panel.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonHeaderGroupStatistics)).EndInit();
            this.kryptonHeaderGroupStatistics.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonDataGridViewStatistics)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private ComponentFactory.Krypton.Toolkit.KryptonPanel kryptonPanelCorrelation;
        private MySplitContainer mySplitContainerCorrelation;
        private MySplitContainer mySplitContainerChartGridAndStatistics;
        private ComponentFactory.Krypton.Toolkit.KryptonHeaderGroup kryptonHeaderGroupCorrelationVar;
        private ComponentFactory.Krypton.Toolkit.ButtonSpecHeaderGroup buttonSpecCorrelationVarUp;
        private ComponentFactory.Krypton.Toolkit.KryptonCheckedListBox checkedListBoxCorrelation;
        private ComponentFactory.Krypton.Toolkit.KryptonHeaderGroup kryptonHeaderGroupStatistics;
        private ComponentFactory.Krypton.Toolkit.ButtonSpecHeaderGroup buttonSpecHeaderGroupRanking;
        private ComponentFactory.Krypton.Toolkit.KryptonDataGridView kryptonDataGridViewStatistics;
        private ComponentFactory.Krypton.Toolkit.KryptonPanel kryptonPanel1;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelDV;
        private ComponentFactory.Krypton.Toolkit.KryptonComboBox kryptonComboBoxDV;
        private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabelSIV;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanelLeft;

        private string m_previouslySelectedDV = "";
        private string m_previouslySelectedIDV = "";
        private ChartGrid m_correlationChart = new ChartGrid();
        private bool m_singleIndenpendentVariableCheck = true;
    }
}
