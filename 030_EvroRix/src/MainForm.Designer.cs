namespace EvroRix 
{
    partial class MainForm
    {        
        /// <summary>
        /// Clean up all resources being used.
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

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainForm));
            this.tabControlCorrelation = new ComponentFactory.Krypton.Navigator.KryptonNavigator();
            this.tabPageCorrelationChart = new ComponentFactory.Krypton.Navigator.KryptonPage();
            this.kryptonManager = new ComponentFactory.Krypton.Toolkit.KryptonManager(this.components);
            this.kryptonPaletteOffice2010Blue = new ComponentFactory.Krypton.Toolkit.KryptonPalette(this.components);
            this.kryptonPaletteSparkleOrange = new ComponentFactory.Krypton.Toolkit.KryptonPalette(this.components);
            this.kryptonPaletteOffice2010Silver = new ComponentFactory.Krypton.Toolkit.KryptonPalette(this.components);
            this.kryptonPaletteOffice2010Black = new ComponentFactory.Krypton.Toolkit.KryptonPalette(this.components);
            this.kryptonPaletteOffice2007Blue = new ComponentFactory.Krypton.Toolkit.KryptonPalette(this.components);
            this.kryptonPaletteOffice2007Silver = new ComponentFactory.Krypton.Toolkit.KryptonPalette(this.components);
            this.kryptonPaletteOffice2007Black = new ComponentFactory.Krypton.Toolkit.KryptonPalette(this.components);
            this.kryptonPaletteOffice2003 = new ComponentFactory.Krypton.Toolkit.KryptonPalette(this.components);
            this.kryptonPaletteSparkleBlue = new ComponentFactory.Krypton.Toolkit.KryptonPalette(this.components);
            this.kryptonPaletteSparklePurple = new ComponentFactory.Krypton.Toolkit.KryptonPalette(this.components);
            this.kryptonPaletteSystem = new ComponentFactory.Krypton.Toolkit.KryptonPalette(this.components);
            this.kryptonDockingManager = new ComponentFactory.Krypton.Docking.KryptonDockingManager();
            this.kryptonDockableWorkspace = new ComponentFactory.Krypton.Docking.KryptonDockableWorkspace();            
            this.kryptonRibbonTF = new ComponentFactory.Krypton.Ribbon.KryptonRibbon();
            this.QATButtonDataGridShowAll = new ComponentFactory.Krypton.Ribbon.KryptonRibbonQATButton();
            this.QATButtonDataGridShowNonText = new ComponentFactory.Krypton.Ribbon.KryptonRibbonQATButton();
            this.QATButtonShowTextOnly = new ComponentFactory.Krypton.Ribbon.KryptonRibbonQATButton();           

            // Application menu File
            this.kryptonContextMenuItemNew = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem();
            this.kryptonContextMenuItemOpen = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem();
            this.kryptonContextMenuItemClose = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem();
            this.kryptonContextMenuItemImport = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem();
            this.kryptonContextMenuItemsImport = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItems();
            this.kryptonContextMenuItemImportExcel = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem();
            this.kryptonContextMenuItemReplaceDataSource = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem();
            this.kryptonContextMenuSeparator1 = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuSeparator();
            this.kryptonContextMenuItemSave = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem();
            this.kryptonContextMenuItemSaveAs = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem();
            
            this.kryptonContextMenuItemExport = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem(); 
            this.kryptonContextMenuItemsExport = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItems();
            this.kryptonContextMenuItemExportAllData = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem();
            this.kryptonContextMenuItemExportFilteredData = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem();
            this.kryptonContextMenuItemExportFindings = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem();
            this.kryptonContextMenuSeparator2 = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuSeparator();
            this.kryptonContextMenuItemSaveToDatabase = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem();
            this.kryptonContextMenuSeparator3 = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuSeparator();
            this.kryptonContextMenuItemOptions = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem();            
            this.kryptonContextMenuSeparator4 = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuSeparator();
            this.kryptonContextMenuItemExit = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem();

            // Home Tab
            this.kryptonRibbonTabHome = new ComponentFactory.Krypton.Ribbon.KryptonRibbonTab();            
            
            // Home/Selected Column tab
            this.kryptonRibbonGroupSelectedColumn = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup();
            this.kryptonRibbonGroupLinesSelectedColumn = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines();
            this.kryptonRibbonGroupComboBoxSelectedColumn = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupComboBox();

            // Home/Clipboard tab
            this.kryptonRibbonGroupClipboard = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup();
            this.kryptonRibbonGroupLinesDataClipBoard = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines();
            this.kryptonRibbonGroupButtonClipboardCopy = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton();
            this.kryptonRibbonGroupButtonClipboardPaste = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton();

            // Home/Import/Export tab
            this.kryptonRibbonGroupImportExport = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup();
            this.kryptonRibbonGroupLinesImportExport = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines();
            this.kryptonRibbonGroupButtonImport = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton();
            this.kryptonContextMenuImport = new ComponentFactory.Krypton.Toolkit.KryptonContextMenu();
            this.kryptonContextMenuItemsImportInHomeTab = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItems();
            this.kryptonContextMenuItemImportFromExcelInHomeTab = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem();
            this.kryptonContextMenuItemReplaceDataSourceInHomeTab = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem();
            this.kryptonRibbonGroupButtonExport = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton();
            this.kryptonContextMenuExport = new ComponentFactory.Krypton.Toolkit.KryptonContextMenu();
            this.kryptonContextMenuItemsExportInHomeTab = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItems();
            this.kryptonContextMenuItemExportAllDataInHomeTab = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem();
            this.kryptonContextMenuItemExportFilteredDataInHomeTab = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem();
            this.kryptonContextMenuItemExportFindingsInHomeTab = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem();           

            // Home/Finding tab
            this.kryptonRibbonGroupFinding = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup();
            this.kryptonRibbonGroupLinesFinding = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines();
            this.kryptonRibbonGroupButtonCreateFinding = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton();            
            this.kryptonRibbonGroupButtonCreateGroupFindings = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton();

            // Home/Calibration tab
            this.kryptonRibbonGroupCalibration = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup();
            this.kryptonRibbonGroupLinesCalibration = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines();
            this.kryptonRibbonGroupButtonCalibrateFindings = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton();

            // Home/Units tab
            this.kryptonRibbonGroupUnits = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup();
            this.kryptonRibbonGroupLinesUnitConversion = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines();
            this.kryptonRibbonGroupButtonUnitConversion = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton();

            // View tab
            this.kryptonRibbonTabView = new ComponentFactory.Krypton.Ribbon.KryptonRibbonTab();

            // View/View Filter tab
            this.kryptonRibbonGroupViewFilter = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup();
            this.kryptonRibbonGroupLinesViewFilter = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines();
            this.kryptonRibbonGroupRadioButtonShowAll = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupRadioButton();
            this.kryptonRibbonGroupRadioButtonShowTextOnly = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupRadioButton();
            this.kryptonRibbonGroupRadioButtonShowNonText = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupRadioButton();

            // View/View tab            
            this.kryptonRibbonGroupShow = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup(); 
            this.kryptonRibbonGroupLinesShow = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines();        
            this.kryptonRibbonGroupButtonWindowShow = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton();
            this.kryptonContextMenuWindowShow = new ComponentFactory.Krypton.Toolkit.KryptonContextMenu();
            this.kryptonContextMenuCheckBoxShowSearch = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuCheckBox();
            this.kryptonContextMenuCheckBoxShowData = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuCheckBox();
            this.kryptonContextMenuCheckBoxShowDistributionFinder = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuCheckBox();
            this.kryptonContextMenuCheckBoxShowDependencyFinder = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuCheckBox();
            this.kryptonContextMenuCheckBoxShowCurveFinder = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuCheckBox();
            this.kryptonContextMenuCheckBoxShowMultiCurveFinder = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuCheckBox();
            this.kryptonContextMenuCheckBoxShowFindings = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuCheckBox();
            this.kryptonRibbonGroupSeparatorViewShow = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupSeparator();

            // View/Columns tab            
            this.kryptonRibbonGroupLinesColumnShow = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines();            
            this.kryptonRibbonGroupButtonColumnShow = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton();
            this.contextMenuStripColumnShow = new System.Windows.Forms.ContextMenuStrip(this.components);

            // View/Workspace tab
            this.kryptonRibbonGroupWorkspace = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup();
            this.kryptonRibbonGroupLinesWorkspace = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines();
            this.kryptonRibbonGroupButtonWorkspaceSave = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton();
            this.kryptonRibbonGroupButtonWorkspaceRestore = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton();
            this.kryptonRibbonGroupButtonWorkspaceReset = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton();

            // Help menu            
            this.kryptonContextMenuItemsShowTabs = new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItems();
            
            // Help tab        
            this.kryptonRibbonTabHelp = new ComponentFactory.Krypton.Ribbon.KryptonRibbonTab();

            // Help/Help tab
            this.kryptonRibbonGroupHelp = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup();
            this.kryptonRibbonGroupLinesHelp = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines();
            this.kryptonRibbonGroupButtonHelp = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton();
            this.kryptonRibbonGroupButtonAbout = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton();
            this.kryptonRibbonGroupButtonCheckForUpdate = new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton();

            // Panel
            this.kryptonPanelKB = new ComponentFactory.Krypton.Toolkit.KryptonPanel();
            ((System.ComponentModel.ISupportInitialize)(this.tabControlCorrelation)).BeginInit();
            this.tabControlCorrelation.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.tabPageCorrelationChart)).BeginInit();            
            ((System.ComponentModel.ISupportInitialize)(this.kryptonDockableWorkspace)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonRibbonTF)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonPanelKB)).BeginInit();
            this.kryptonPanelKB.SuspendLayout();
            this.SuspendLayout();
            // 
            // tabControlCorrelation
            // 
            this.tabControlCorrelation.Location = new System.Drawing.Point(0, 0);
            this.tabControlCorrelation.Name = "tabControlCorrelation";
            this.tabControlCorrelation.Size = new System.Drawing.Size(200, 100);
            this.tabControlCorrelation.TabIndex = 0;

            // 
            // tabPageCorrelationChart
            // 
            this.tabPageCorrelationChart.AutoHiddenSlideSize = new System.Drawing.Size(200, 200);
            this.tabPageCorrelationChart.Flags = 65534;
            this.tabPageCorrelationChart.LastVisibleSet = true;
            this.tabPageCorrelationChart.MinimumSize = new System.Drawing.Size(50, 50);
            this.tabPageCorrelationChart.Name = "tabPageCorrelationChart";
            this.tabPageCorrelationChart.Size = new System.Drawing.Size(200, 100);
            this.tabPageCorrelationChart.ToolTipTitle = "Page ToolTip";
            this.tabPageCorrelationChart.UniqueName = "09948969439946BF28A7DD885BE2999C";             
            // 
            // kryptonManager
            // 
            this.kryptonManager.GlobalPalette = this.kryptonPaletteOffice2010Blue;
            this.kryptonManager.GlobalPaletteMode = ComponentFactory.Krypton.Toolkit.PaletteModeManager.Custom;
            // 
            // kryptonPaletteSparkleOrange
            // 
            this.kryptonPaletteSparkleOrange.BasePaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.SparkleOrange;            
            // 
            // kryptonPaletteOffice2010Silver
            // 
            this.kryptonPaletteOffice2010Silver.BasePaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.Office2010Silver;            
            // 
            // kryptonPaletteOffice2010Black
            // 
            this.kryptonPaletteOffice2010Black.BasePaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.Office2010Black;            
            // 
            // kryptonPaletteOffice2007Blue
            // 
            this.kryptonPaletteOffice2007Blue.BasePaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.Office2007Blue;            
            // 
            // kryptonPaletteOffice2007Silver
            // 
            this.kryptonPaletteOffice2007Silver.BasePaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.Office2007Silver;            
            // 
            // kryptonPaletteOffice2007Black
            // 
            this.kryptonPaletteOffice2007Black.BasePaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.Office2007Black;            
            // 
            // kryptonPaletteOffice2003
            // 
            this.kryptonPaletteOffice2003.BasePaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.ProfessionalOffice2003;            
            // 
            // kryptonPaletteSparkleBlue
            // 
            this.kryptonPaletteSparkleBlue.BasePaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.SparkleBlue;            
            // 
            // kryptonPaletteSparklePurple
            // 
            this.kryptonPaletteSparklePurple.BasePaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.SparklePurple;            
            // 
            // kryptonPaletteSystem
            // 
            this.kryptonPaletteSystem.BasePaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.ProfessionalSystem;            
            // 
            // kryptonDockableWorkspace
            //             
            this.kryptonDockableWorkspace.AutoHiddenHost = false;
            this.kryptonDockableWorkspace.CompactFlags = ComponentFactory.Krypton.Workspace.CompactFlags.RemoveEmptyCells | ComponentFactory.Krypton.Workspace.CompactFlags.RemoveEmptySequences | ComponentFactory.Krypton.Workspace.CompactFlags.PromoteLeafs;
            this.kryptonDockableWorkspace.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonDockableWorkspace.Location = new System.Drawing.Point(0, 0);
            this.kryptonDockableWorkspace.Name = "kryptonDockableWorkspace";
            // 
            // 
            // 
            this.kryptonDockableWorkspace.Root.UniqueName = "536DB93BA02C4DD8EA964B0E98D6AA22";
            this.kryptonDockableWorkspace.Root.WorkspaceControl = this.kryptonDockableWorkspace;
            this.kryptonDockableWorkspace.ShowMaximizeButton = false;
            this.kryptonDockableWorkspace.Size = new System.Drawing.Size(1311, 592);
            this.kryptonDockableWorkspace.TabIndex = 0;
            this.kryptonDockableWorkspace.TabStop = true;
            this.kryptonDockableWorkspace.WorkspaceCellAdding += new System.EventHandler<ComponentFactory.Krypton.Workspace.WorkspaceCellEventArgs>(this.kryptonDockableWorkspace_WorkspaceCellAdding);
            this.kryptonDockableWorkspace.ActivePageChanged += new System.EventHandler<ComponentFactory.Krypton.Workspace.ActivePageChangedEventArgs>(this.kryptonDockableWorkspace_ActivePageChanged);
            // 
            // kryptonRibbonTF
            // 
            this.kryptonRibbonTF.InDesignHelperMode = true;
            this.kryptonRibbonTF.Name = "kryptonRibbonTF";

            // Add Quick access tool bar buttons
            this.kryptonRibbonTF.QATButtons.AddRange(new System.ComponentModel.Component[] {
            this.QATButtonDataGridShowAll,
            this.QATButtonDataGridShowNonText,
            this.QATButtonShowTextOnly      
            });

            // MainMenu tab for EvroRix
            this.kryptonRibbonTF.RibbonAppButton.AppButtonMenuItems.AddRange(new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItemBase[] {
            this.kryptonContextMenuItemNew,
            this.kryptonContextMenuItemOpen,
            this.kryptonContextMenuItemClose,
            this.kryptonContextMenuItemImport,
            this.kryptonContextMenuSeparator1,
            this.kryptonContextMenuItemSave, 
            this.kryptonContextMenuItemSaveAs,
            this.kryptonContextMenuItemExport,
            this.kryptonContextMenuSeparator2,
            this.kryptonContextMenuItemSaveToDatabase,
            this.kryptonContextMenuSeparator3,
            this.kryptonContextMenuItemOptions,            
            this.kryptonContextMenuSeparator4,
            this.kryptonContextMenuItemExit
            });

            this.kryptonRibbonTF.RibbonAppButton.AppButtonMinRecentSize = new System.Drawing.Size(150, 150);
            this.kryptonRibbonTF.RibbonTabs.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonTab[] {
            this.kryptonRibbonTabHome,
            this.kryptonRibbonTabView,            
            this.kryptonRibbonTabHelp
            }); 

            this.kryptonRibbonTF.SelectedContext = null;
            this.kryptonRibbonTF.SelectedTab = this.kryptonRibbonTabHome;
            this.kryptonRibbonTF.Size = new System.Drawing.Size(1311, 115);
            this.kryptonRibbonTF.TabIndex = 0;

            kryptonRibbonTF.AppButtonMenuOpening += new System.ComponentModel.CancelEventHandler(this.kryptonRibbonTF_AppButtonMenuOpening);
            // 
            // QATButtonDataGridShowAll
            // 
            this.QATButtonDataGridShowAll.Image = ((System.Drawing.Image)(resources.GetObject("QATButtonDataGridShowAll.Image")));
            this.QATButtonDataGridShowAll.Text = "Show All";
            this.QATButtonDataGridShowAll.ToolTipBody = "DataGrid shows all columns";
            this.QATButtonDataGridShowAll.Click += new System.EventHandler(this.QATButtonDataGridShowAll_Click);
            // 
            // QATButtonDataGridShowNonText
            // 
            this.QATButtonDataGridShowNonText.Image = ((System.Drawing.Image)(resources.GetObject("QATButtonDataGridShowNonText.Image")));
            this.QATButtonDataGridShowNonText.Text = "Show Non Text";
            this.QATButtonDataGridShowNonText.ToolTipBody = "DataGrid shows non text columns";
            this.QATButtonDataGridShowNonText.Click += new System.EventHandler(this.QATButtonDataGridShowNonText_Click);
            // 
            // QATButtonShowTextOnly
            // 
            this.QATButtonShowTextOnly.Image = ((System.Drawing.Image)(resources.GetObject("QATButtonShowTextOnly.Image")));
            this.QATButtonShowTextOnly.Text = "Show Text Only";
            this.QATButtonShowTextOnly.ToolTipBody = "DataGrid shows text columns only";
            this.QATButtonShowTextOnly.Click += new System.EventHandler(this.QATButtonShowTextOnly_Click);
           
            #region Application menu
            // 
            // kryptonContextMenuItemNew
            //            
            this.kryptonContextMenuItemNew.Image = global::EvroRix.Properties.Resources.New;
            this.kryptonContextMenuItemNew.Text = "New...";
            this.kryptonContextMenuItemNew.Click += new System.EventHandler(this.kryptonContextMenuItemNew_Click);
            // 
            // kryptonContextMenuItemOpen
            //            
            this.kryptonContextMenuItemOpen.Image = global::EvroRix.Properties.Resources.Open;
            this.kryptonContextMenuItemOpen.Text = "Open...";
            this.kryptonContextMenuItemOpen.Click += new System.EventHandler(this.kryptonContextMenuItemOpen_Click);
            // 
            // kryptonContextMenuItemClose
            //            
            this.kryptonContextMenuItemClose.Image = global::EvroRix.Properties.Resources.Close;
            this.kryptonContextMenuItemClose.Text = "Close";
            this.kryptonContextMenuItemClose.Click += new System.EventHandler(this.kryptonContextMenuItemClose_Click);
            // 
            // kryptonContextMenuItemImport
            //
            this.kryptonContextMenuItemImport.Image = global::EvroRix.Properties.Resources.Import;
            this.kryptonContextMenuItemImport.Items.AddRange(new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItemBase[] {
            this.kryptonContextMenuItemsImport});
            this.kryptonContextMenuItemImport.Text = "Import...";
            // 
            // kryptonContextMenuItemsImport
            // 
            this.kryptonContextMenuItemsImport.Items.AddRange(new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItemBase[] {
            this.kryptonContextMenuItemImportExcel,
            this.kryptonContextMenuItemReplaceDataSource});            
            // 
            // kryptonContextMenuItemImportExcel
            // 
            this.kryptonContextMenuItemImportExcel.Image = global::EvroRix.Properties.Resources.ImportExcel;
            this.kryptonContextMenuItemImportExcel.Text = "From Excel";
            this.kryptonContextMenuItemImportExcel.Click += new System.EventHandler(this.kryptonContextMenuItemImportExcel_Click);           
            // 
            // kryptonContextMenuItemReplaceDataSource
            // 
            this.kryptonContextMenuItemReplaceDataSource.Image = global::EvroRix.Properties.Resources.ImportExcel;
            this.kryptonContextMenuItemReplaceDataSource.Text = "Replace Data Source";
            this.kryptonContextMenuItemReplaceDataSource.Click += new System.EventHandler(this.kryptonContextMenuItemReplaceDataSource_Click);
            // 
            // kryptonContextMenuItemSave
            // 
            this.kryptonContextMenuItemSave.Image = global::EvroRix.Properties.Resources.Save;
            this.kryptonContextMenuItemSave.Text = "Save";
            this.kryptonContextMenuItemSave.Click += new System.EventHandler(this.kryptonContextMenuItemSave_Click);
            // 
            // kryptonContextMenuItemSaveAs
            //
            this.kryptonContextMenuItemSaveAs.Image = global::EvroRix.Properties.Resources.SaveAs;
            this.kryptonContextMenuItemSaveAs.Text = "Save As...";
            this.kryptonContextMenuItemSaveAs.Click += new System.EventHandler(this.kryptonContextMenuItemSaveAs_Click);
            // 
            // kryptonContextMenuItemExport
            // 
            this.kryptonContextMenuItemExport.Image = global::EvroRix.Properties.Resources.Export;
            this.kryptonContextMenuItemExport.Items.AddRange(new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItemBase[] {
            this.kryptonContextMenuItemsExport});
            this.kryptonContextMenuItemExport.Text = "Export...";
            // 
            // kryptonContextMenuItemsExport
            // 
            this.kryptonContextMenuItemsExport.Items.AddRange(new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItemBase[] {
            this.kryptonContextMenuItemExportAllData,
            this.kryptonContextMenuItemExportFilteredData, 
            this.kryptonContextMenuItemExportFindings});            
            // 
            // kryptonContextMenuItemExportAllData
            // 
            this.kryptonContextMenuItemExportAllData.Image = global::EvroRix.Properties.Resources.ExportExcel;
            this.kryptonContextMenuItemExportAllData.Text = "All Data";
            this.kryptonContextMenuItemExportAllData.Click += new System.EventHandler(this.kryptonContextMenuItemExportAllData_Click);            
            // 
            // kryptonContextMenuItemExportFilteredData
            // 
            this.kryptonContextMenuItemExportFilteredData.Image = global::EvroRix.Properties.Resources.ExportExcel;
            this.kryptonContextMenuItemExportFilteredData.Text = "Filtered Data";
            this.kryptonContextMenuItemExportFilteredData.Click += new System.EventHandler(this.kryptonContextMenuItemExportFilteredData_Click);            
            // 
            // kryptonContextMenuItemExportFindings
            // 
            this.kryptonContextMenuItemExportFindings.Image = global::EvroRix.Properties.Resources.ExportFindings;
            this.kryptonContextMenuItemExportFindings.Text = "Findings";
            this.kryptonContextMenuItemExportFindings.Click += new System.EventHandler(this.kryptonContextMenuItemExportFindings_Click);
            // 
            // kryptonContextMenuItemSaveToDatabase
            // 
            this.kryptonContextMenuItemSaveToDatabase.Image = global::EvroRix.Properties.Resources.SaveToDatabase;
            this.kryptonContextMenuItemSaveToDatabase.Text = "Save To Database";
            this.kryptonContextMenuItemSaveToDatabase.Click += new System.EventHandler(this.kryptonContextMenuItemSaveToDatabase_Click);
            // 
            // kryptonContextMenuItemOptions
            // 
            this.kryptonContextMenuItemOptions.Image = global::EvroRix.Properties.Resources.Options;
            this.kryptonContextMenuItemOptions.Text = "&Options";
            this.kryptonContextMenuItemOptions.Click += new System.EventHandler(this.kryptonContextMenuItemOptions_Click);
            // 
            // kryptonContextMenuItemExit
            // 
            this.kryptonContextMenuItemExit.Image = global::EvroRix.Properties.Resources.Exit;
            this.kryptonContextMenuItemExit.Text = "E&xit";
            this.kryptonContextMenuItemExit.Click += new System.EventHandler(this.kryptonContextMenuItemExit_Click);
            #endregion     

            #region Home tab
            // 
            // kryptonRibbonTabHome
            // 
            this.kryptonRibbonTabHome.Groups.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup[] {
            this.kryptonRibbonGroupSelectedColumn,
            this.kryptonRibbonGroupClipboard,
            this.kryptonRibbonGroupImportExport,
            this.kryptonRibbonGroupFinding,
            this.kryptonRibbonGroupCalibration,
            this.kryptonRibbonGroupUnits});
            this.kryptonRibbonTabHome.KeyTip = "H";
            this.kryptonRibbonTabHome.Text = "Home";
            // 
            // kryptonRibbonGroupSelectedColumn
            //            
            this.kryptonRibbonGroupSelectedColumn.Image = null;
            this.kryptonRibbonGroupSelectedColumn.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupContainer[] {
            this.kryptonRibbonGroupLinesSelectedColumn});
            this.kryptonRibbonGroupSelectedColumn.KeyTipGroup = "SC";
            this.kryptonRibbonGroupSelectedColumn.TextLine1 = "Selected Column";
            // 
            // kryptonRibbonGroupLinesSelectedColumn
            // 
            this.kryptonRibbonGroupLinesSelectedColumn.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupItem[] {
            this.kryptonRibbonGroupComboBoxSelectedColumn});            
            // 
            // kryptonRibbonGroupComboBoxSelectedColumn            
            // 
            this.kryptonRibbonGroupComboBoxSelectedColumn.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.kryptonRibbonGroupComboBoxSelectedColumn.DropDownWidth = 250;
            this.kryptonRibbonGroupComboBoxSelectedColumn.Enabled = false;
            this.kryptonRibbonGroupComboBoxSelectedColumn.FormattingEnabled = false;
            this.kryptonRibbonGroupComboBoxSelectedColumn.ItemHeight = 15;
            this.kryptonRibbonGroupComboBoxSelectedColumn.MaximumSize = new System.Drawing.Size(250, 0);
            this.kryptonRibbonGroupComboBoxSelectedColumn.MinimumSize = new System.Drawing.Size(250, 0);
            this.kryptonRibbonGroupComboBoxSelectedColumn.Text = "";
            this.kryptonRibbonGroupComboBoxSelectedColumn.SelectedIndexChanged += new System.EventHandler(this.kryptonRibbonGroupComboBoxSelectedColumn_SelectedIndexChanged);

            // 
            // kryptonRibbonGroupClipboard
            //            
            this.kryptonRibbonGroupClipboard.Image = null;
            this.kryptonRibbonGroupClipboard.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupContainer[] {
            this.kryptonRibbonGroupLinesDataClipBoard});
            this.kryptonRibbonGroupClipboard.KeyTipDialogLauncher = "C";
            this.kryptonRibbonGroupClipboard.MinimumWidth = 85;
            this.kryptonRibbonGroupClipboard.TextLine1 = "Clipboard";
            // 
            // kryptonRibbonGroupLinesDataClipBoard
            // 
            this.kryptonRibbonGroupLinesDataClipBoard.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupItem[] {
            this.kryptonRibbonGroupButtonClipboardCopy,
            this.kryptonRibbonGroupButtonClipboardPaste});
            // 
            // kryptonRibbonGroupButtonClipboardCopy
            // 
            this.kryptonRibbonGroupButtonClipboardCopy.Enabled = false;
            this.kryptonRibbonGroupButtonClipboardCopy.ImageLarge = global::EvroRix.Properties.Resources.Copy;
            this.kryptonRibbonGroupButtonClipboardCopy.ImageSmall = global::EvroRix.Properties.Resources.Copy;
            this.kryptonRibbonGroupButtonClipboardCopy.KeyTip = "C";
            this.kryptonRibbonGroupButtonClipboardCopy.TextLine1 = "Copy";
            this.kryptonRibbonGroupButtonClipboardCopy.Click += new System.EventHandler(this.kryptonRibbonGroupButtonClipboardCopy_Click);
            // 
            // kryptonRibbonGroupButtonClipboardPaste
            // 
            this.kryptonRibbonGroupButtonClipboardPaste.Enabled = false;
            this.kryptonRibbonGroupButtonClipboardPaste.ImageLarge = global::EvroRix.Properties.Resources.Paste;
            this.kryptonRibbonGroupButtonClipboardPaste.ImageSmall = global::EvroRix.Properties.Resources.Paste;
            this.kryptonRibbonGroupButtonClipboardPaste.KeyTip = "P";
            this.kryptonRibbonGroupButtonClipboardPaste.TextLine1 = "Paste";
            this.kryptonRibbonGroupButtonClipboardPaste.Click += new System.EventHandler(this.kryptonRibbonGroupButtonClipboardPaste_Click);
            // 
            // kryptonRibbonGroupImportExport
            // 
            this.kryptonRibbonGroupImportExport.Image = null;
            this.kryptonRibbonGroupImportExport.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupContainer[] {
            this.kryptonRibbonGroupLinesImportExport});
            this.kryptonRibbonGroupImportExport.MinimumWidth = 105;
            this.kryptonRibbonGroupImportExport.TextLine1 = "Import/Export";
            // 
            // kryptonRibbonGroupLinesImportExport
            // 
            this.kryptonRibbonGroupLinesImportExport.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupItem[] {
            this.kryptonRibbonGroupButtonImport,
            this.kryptonRibbonGroupButtonExport});
            // 
            // kryptonRibbonGroupButtonImport
            // 
            this.kryptonRibbonGroupButtonImport.ButtonType = ComponentFactory.Krypton.Ribbon.GroupButtonType.Split;
            this.kryptonRibbonGroupButtonImport.Enabled = false;
            this.kryptonRibbonGroupButtonImport.ImageLarge = global::EvroRix.Properties.Resources.Import;
            this.kryptonRibbonGroupButtonImport.ImageSmall = global::EvroRix.Properties.Resources.Import;
            this.kryptonRibbonGroupButtonImport.KryptonContextMenu = this.kryptonContextMenuImport;
            this.kryptonRibbonGroupButtonImport.TextLine1 = "Import";
            // 
            // kryptonContextMenuImport
            // 
            this.kryptonContextMenuImport.Items.AddRange(new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItemBase[] {
            this.kryptonContextMenuItemsImportInHomeTab});
            // 
            // kryptonContextMenuItemsImportInHomeTab
            // 
            this.kryptonContextMenuItemsImportInHomeTab.Items.AddRange(new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItemBase[] {
            this.kryptonContextMenuItemImportFromExcelInHomeTab,
            this.kryptonContextMenuItemReplaceDataSourceInHomeTab});            
            // 
            // kryptonContextMenuItemImportFromExcelInHomeTab
            // 
            this.kryptonContextMenuItemImportFromExcelInHomeTab.Image = global::EvroRix.Properties.Resources.ImportExcel;
            this.kryptonContextMenuItemImportFromExcelInHomeTab.Text = "From Excel";
            this.kryptonContextMenuItemImportFromExcelInHomeTab.Click += new System.EventHandler(this.kryptonContextMenuItemImportFromExcelInHomeTab_Click);            
            // 
            // kryptonContextMenuItemReplaceDataSourceInHomeTab
            // 
            this.kryptonContextMenuItemReplaceDataSourceInHomeTab.Image = global::EvroRix.Properties.Resources.ImportExcel;
            this.kryptonContextMenuItemReplaceDataSourceInHomeTab.Text = "Replace Data Source";
            this.kryptonContextMenuItemReplaceDataSourceInHomeTab.Click += new System.EventHandler(this.kryptonContextMenuItemReplaceDataSourceInHomeTab_Click);
            // 
            // kryptonRibbonGroupButtonExport
            // 
            this.kryptonRibbonGroupButtonExport.ButtonType = ComponentFactory.Krypton.Ribbon.GroupButtonType.Split;
            this.kryptonRibbonGroupButtonExport.Enabled = false;
            this.kryptonRibbonGroupButtonExport.ImageLarge = global::EvroRix.Properties.Resources.Export;
            this.kryptonRibbonGroupButtonExport.ImageSmall = global::EvroRix.Properties.Resources.Export;
            this.kryptonRibbonGroupButtonExport.KryptonContextMenu = this.kryptonContextMenuExport;
            this.kryptonRibbonGroupButtonExport.TextLine1 = "Export";
            // 
            // kryptonContextMenuExport
            // 
            this.kryptonContextMenuExport.Items.AddRange(new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItemBase[] {
            this.kryptonContextMenuItemsExportInHomeTab});
            // 
            // kryptonContextMenuItemsExportInHomeTab
            // 
            this.kryptonContextMenuItemsExportInHomeTab.Items.AddRange(new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItemBase[] {
            this.kryptonContextMenuItemExportAllDataInHomeTab,
            this.kryptonContextMenuItemExportFilteredDataInHomeTab,
            this.kryptonContextMenuItemExportFindingsInHomeTab});            
            // 
            // kryptonContextMenuItemExportAllDataInHomeTab
            // 
            this.kryptonContextMenuItemExportAllDataInHomeTab.Image = global::EvroRix.Properties.Resources.ExportExcel;
            this.kryptonContextMenuItemExportAllDataInHomeTab.Text = "All Data";
            this.kryptonContextMenuItemExportAllDataInHomeTab.Click += new System.EventHandler(this.kryptonContextMenuItemExportAllDataInHomeTab_Click);            
            // 
            // kryptonContextMenuItemExportFilteredDataInHomeTab
            // 
            this.kryptonContextMenuItemExportFilteredDataInHomeTab.Image = global::EvroRix.Properties.Resources.ExportExcel;
            this.kryptonContextMenuItemExportFilteredDataInHomeTab.Text = "Filtered Data";
            this.kryptonContextMenuItemExportFilteredDataInHomeTab.Click += new System.EventHandler(this.kryptonContextMenuItemExportFilteredDataInHomeTab_Click);            
            // 
            // kryptonContextMenuItemExportFindingsInHomeTab
            // 
            this.kryptonContextMenuItemExportFindingsInHomeTab.Image = global::EvroRix.Properties.Resources.ExportFindings;
            this.kryptonContextMenuItemExportFindingsInHomeTab.Text = "Findings";
            this.kryptonContextMenuItemExportFindingsInHomeTab.Click += new System.EventHandler(this.kryptonContextMenuItemExportFindingsInHomeTab_Click);            
            // 
            // kryptonRibbonGroupFinding
            //
            this.kryptonRibbonGroupFinding.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupContainer[] {
            this.kryptonRibbonGroupLinesFinding});
            this.kryptonRibbonGroupFinding.TextLine1 = "Create";
            // 
            // kryptonRibbonGroupLinesFinding
            //
            this.kryptonRibbonGroupLinesFinding.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupItem[] {
            this.kryptonRibbonGroupButtonCreateFinding,
            this.kryptonRibbonGroupButtonCreateGroupFindings});

            // 
            // kryptonRibbonGroupButtonCreateFinding
            // 
            this.kryptonRibbonGroupButtonCreateFinding.ImageLarge = EvroRix.Properties.Resources.CreateFinding;
            this.kryptonRibbonGroupButtonCreateFinding.ImageSmall = EvroRix.Properties.Resources.CreateFinding;
            this.kryptonRibbonGroupButtonCreateFinding.TextLine1 = "Finding";
            this.kryptonRibbonGroupButtonCreateFinding.Click += new System.EventHandler(this.kryptonRibbonGroupButtonCreateFinding_Click);

            // 
            // kryptonRibbonGroupButtonCreateGroupFindings
            // 
            this.kryptonRibbonGroupButtonCreateGroupFindings.Enabled = false;
            this.kryptonRibbonGroupButtonCreateGroupFindings.KeyTip = "G";
            this.kryptonRibbonGroupButtonCreateGroupFindings.TextLine1 = "Findings";
            this.kryptonRibbonGroupButtonCreateGroupFindings.Click += new System.EventHandler(this.kryptonRibbonGroupButtonCreateGroupFindings_Click);
            
            // 
            // kryptonRibbonGroupCalibration
            //
            this.kryptonRibbonGroupCalibration.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupContainer[] {
            this.kryptonRibbonGroupLinesCalibration});
            this.kryptonRibbonGroupCalibration.TextLine1 = "Calibration";
            // 
            // kryptonRibbonGroupLinesCalibration
            //
            this.kryptonRibbonGroupLinesCalibration.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupItem[] {
            this.kryptonRibbonGroupButtonCalibrateFindings});

            // 
            // kryptonRibbonGroupButtonCalibrateFindings
            // 
            this.kryptonRibbonGroupButtonCalibrateFindings.Enabled = false;
            this.kryptonRibbonGroupButtonCalibrateFindings.ImageLarge = EvroRix.Properties.Resources.Calibrate;
            this.kryptonRibbonGroupButtonCalibrateFindings.ImageSmall = EvroRix.Properties.Resources.Calibrate;
            this.kryptonRibbonGroupButtonCalibrateFindings.TextLine1 = "Calibrate";
            this.kryptonRibbonGroupButtonCalibrateFindings.Click += new System.EventHandler(this.kryptonRibbonGroupButtonCalibrateFindings_Click);
            //            
            // kryptonRibbonGroupUnits
            //            
            this.kryptonRibbonGroupUnits.Image = null;
            this.kryptonRibbonGroupUnits.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupContainer[] {
            this.kryptonRibbonGroupLinesUnitConversion});
            this.kryptonRibbonGroupUnits.TextLine1 = "Units";
            this.kryptonRibbonGroupUnits.Visible = false;
            // 
            // kryptonRibbonGroupLinesUnitConversion
            // 
            this.kryptonRibbonGroupLinesUnitConversion.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupItem[] {
            this.kryptonRibbonGroupButtonUnitConversion});            
            // 
            // kryptonRibbonGroupButtonUnitConversion
            // 
            this.kryptonRibbonGroupButtonUnitConversion.Enabled = false;
            this.kryptonRibbonGroupButtonUnitConversion.ImageLarge = global::EvroRix.Properties.Resources.UnitConversion;
            this.kryptonRibbonGroupButtonUnitConversion.ImageSmall = global::EvroRix.Properties.Resources.UnitConversion;
            this.kryptonRibbonGroupButtonUnitConversion.KeyTip = "C";
            this.kryptonRibbonGroupButtonUnitConversion.TextLine1 = "Conversion";
            this.kryptonRibbonGroupButtonUnitConversion.Click += new System.EventHandler(this.kryptonRibbonGroupButtonUnitConversion_Click);
            #endregion

            #region View tab
            // 
            // kryptonRibbonTabView
            // 
            this.kryptonRibbonTabView.Groups.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup[] {
            this.kryptonRibbonGroupViewFilter,
            this.kryptonRibbonGroupShow,            
            this.kryptonRibbonGroupWorkspace});
            this.kryptonRibbonTabView.KeyTip = "V";
            this.kryptonRibbonTabView.Text = "View";
            // 
            // kryptonRibbonGroupViewFilter
            //            
            this.kryptonRibbonGroupViewFilter.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupContainer[] {
            this.kryptonRibbonGroupLinesViewFilter});
            this.kryptonRibbonGroupViewFilter.KeyTipGroup = "VF";
            this.kryptonRibbonGroupViewFilter.TextLine1 = "View Filter";
            // 
            // kryptonRibbonGroupLinesViewFilter
            // 
            this.kryptonRibbonGroupLinesViewFilter.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupItem[] {
            this.kryptonRibbonGroupRadioButtonShowAll,
            this.kryptonRibbonGroupRadioButtonShowTextOnly,
            this.kryptonRibbonGroupRadioButtonShowNonText
            });
            // 
            // kryptonRibbonGroupRadioButtonShowAll
            // 
            this.kryptonRibbonGroupRadioButtonShowAll.Checked = true;
            this.kryptonRibbonGroupRadioButtonShowAll.TextLine1 = "All";
            this.kryptonRibbonGroupRadioButtonShowAll.Click += new System.EventHandler(this.kryptonRibbonGroupRadioButtonShowAll_Click);
            // 
            // kryptonRibbonGroupRadioButtonShowTextOnly
            // 
            this.kryptonRibbonGroupRadioButtonShowTextOnly.TextLine1 = "Text Only";
            this.kryptonRibbonGroupRadioButtonShowTextOnly.Click += new System.EventHandler(this.kryptonRibbonGroupRadioButtonShowTextOnly_Click);
            // 
            // kryptonRibbonGroupRadioButtonShowNonText
            // 
            this.kryptonRibbonGroupRadioButtonShowNonText.TextLine1 = "Non Text";
            this.kryptonRibbonGroupRadioButtonShowNonText.Click += new System.EventHandler(this.kryptonRibbonGroupRadioButtonShowNonText_Click);

            // 
            // kryptonRibbonGroupShow
            //            
            this.kryptonRibbonGroupShow.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupContainer[] {
            this.kryptonRibbonGroupLinesShow,
            this.kryptonRibbonGroupSeparatorViewShow,
            this.kryptonRibbonGroupLinesColumnShow});
            this.kryptonRibbonGroupShow.KeyTipGroup = "V";
            this.kryptonRibbonGroupShow.TextLine1 = "Show";
            // 
            // kryptonRibbonGroupLinesShow
            // 
            this.kryptonRibbonGroupLinesShow.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupItem[] {            
            this.kryptonRibbonGroupButtonWindowShow});            
            // 
            // kryptonRibbonGroupButtonWindowShow
            // 
            this.kryptonRibbonGroupButtonWindowShow.ButtonType = ComponentFactory.Krypton.Ribbon.GroupButtonType.Split;
            this.kryptonRibbonGroupButtonWindowShow.ImageLarge = global::EvroRix.Properties.Resources.ShowTab;
            this.kryptonRibbonGroupButtonWindowShow.ImageSmall = global::EvroRix.Properties.Resources.ShowTab;
            this.kryptonRibbonGroupButtonWindowShow.KryptonContextMenu = this.kryptonContextMenuWindowShow;
            this.kryptonRibbonGroupButtonWindowShow.TextLine1 = "Windows";
            // 
            // kryptonContextMenuWindowShow
            // 
            this.kryptonContextMenuWindowShow.Items.AddRange(new ComponentFactory.Krypton.Toolkit.KryptonContextMenuItemBase[] {
            this.kryptonContextMenuCheckBoxShowSearch,
            this.kryptonContextMenuCheckBoxShowData,            
            this.kryptonContextMenuCheckBoxShowDistributionFinder,
            this.kryptonContextMenuCheckBoxShowDependencyFinder,
            this.kryptonContextMenuCheckBoxShowCurveFinder,
            this.kryptonContextMenuCheckBoxShowMultiCurveFinder,
            this.kryptonContextMenuCheckBoxShowFindings});
            // 
            // kryptonContextMenuCheckBoxShowSearch
            // 
            this.kryptonContextMenuCheckBoxShowSearch.ExtraText = "";
            this.kryptonContextMenuCheckBoxShowSearch.Text = "Search";
            this.kryptonContextMenuCheckBoxShowSearch.CheckedChanged += new System.EventHandler(this.kryptonContextMenuCheckBoxShowSearch_CheckedChanged);
            // 
            // kryptonContextMenuCheckBoxShowData
            //             
            this.kryptonContextMenuCheckBoxShowData.ExtraText = "";
            this.kryptonContextMenuCheckBoxShowData.Text = "Data";
            this.kryptonContextMenuCheckBoxShowData.CheckedChanged += new System.EventHandler(this.kryptonContextMenuCheckBoxShowData_CheckedChanged);
            // 
            // kryptonContextMenuCheckBoxShowDistributionFinder
            // 
            this.kryptonContextMenuCheckBoxShowDistributionFinder.ExtraText = "";
            this.kryptonContextMenuCheckBoxShowDistributionFinder.Text = "Distribution Finder";
            this.kryptonContextMenuCheckBoxShowDistributionFinder.CheckedChanged += new System.EventHandler(this.kryptonContextMenuCheckBoxShowDistributionFinder_CheckedChanged);
            // 
            // kryptonContextMenuCheckBoxShowDependencyFinder
            //             
            this.kryptonContextMenuCheckBoxShowDependencyFinder.ExtraText = "";
            this.kryptonContextMenuCheckBoxShowDependencyFinder.Text = "Dependency Finder";
            this.kryptonContextMenuCheckBoxShowDependencyFinder.CheckedChanged += new System.EventHandler(this.kryptonContextMenuCheckBoxShowDependencyFinder_CheckedChanged);
            //
            // kryptonContextMenuCheckBoxShowCurveFinder
            // 
            this.kryptonContextMenuCheckBoxShowCurveFinder.ExtraText = "";
            this.kryptonContextMenuCheckBoxShowCurveFinder.Text = "Curve Finder";
            this.kryptonContextMenuCheckBoxShowCurveFinder.CheckedChanged += new System.EventHandler(this.kryptonContextMenuCheckBoxShowCurveFinder_CheckedChanged);
            // 
            // kryptonContextMenuCheckBoxShowMultiCurveFinder
            // 
            this.kryptonContextMenuCheckBoxShowMultiCurveFinder.ExtraText = "";
            this.kryptonContextMenuCheckBoxShowMultiCurveFinder.Text = "MultiCurve Finder";
            this.kryptonContextMenuCheckBoxShowMultiCurveFinder.CheckedChanged += new System.EventHandler(this.kryptonContextMenuCheckBoxShowMultiCurveFinder_CheckedChanged);
            //
            // kryptonContextMenuCheckBoxShowFindings
            // 
            this.kryptonContextMenuCheckBoxShowFindings.ExtraText = "";
            this.kryptonContextMenuCheckBoxShowFindings.Text = "Findings";
            this.kryptonContextMenuCheckBoxShowFindings.CheckedChanged += new System.EventHandler(this.kryptonContextMenuCheckBoxShowFindings_CheckedChanged);
            //
            // kryptonRibbonGroupLinesColumnShow
            // 
            this.kryptonRibbonGroupLinesColumnShow.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupItem[] {            
            this.kryptonRibbonGroupButtonColumnShow});            
            // 
            // kryptonRibbonGroupButtonColumnShow
            // 
            this.kryptonRibbonGroupButtonColumnShow.ButtonType = ComponentFactory.Krypton.Ribbon.GroupButtonType.DropDown;
            this.kryptonRibbonGroupButtonColumnShow.ContextMenuStrip = this.contextMenuStripColumnShow;
            this.kryptonRibbonGroupButtonColumnShow.ImageLarge = global::EvroRix.Properties.Resources.ShowColumn;
            this.kryptonRibbonGroupButtonColumnShow.ImageSmall = global::EvroRix.Properties.Resources.ShowColumn;            
            this.kryptonRibbonGroupButtonColumnShow.KeyTip = "C";            
            this.kryptonRibbonGroupButtonColumnShow.TextLine1 = "Columns";
            // 
            // contextMenuStripColumnShow
            //
            this.contextMenuStripColumnShow.Font = new System.Drawing.Font("Segoe UI", 9F);
            this.contextMenuStripColumnShow.Name = "contextMenuStripColumnShow";
            this.contextMenuStripColumnShow.ShowImageMargin = false;
            this.contextMenuStripColumnShow.Size = new System.Drawing.Size(36, 4);
            this.contextMenuStripColumnShow.Closing += new System.Windows.Forms.ToolStripDropDownClosingEventHandler(this.contextMenuStripColumnShow_Closing);
            this.contextMenuStripColumnShow.Opening += new System.ComponentModel.CancelEventHandler(this.contextMenuStripColumnShow_Opening);

            //
            // kryptonRibbonGroupWorkspace
            //
            this.kryptonRibbonGroupWorkspace.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupContainer[] {
            this.kryptonRibbonGroupLinesWorkspace});
            this.kryptonRibbonGroupWorkspace.KeyTipGroup = "RW";
            this.kryptonRibbonGroupWorkspace.TextLine1 = "Workspace";
            // 
            // kryptonRibbonGroupLinesWorkspace
            // 
            this.kryptonRibbonGroupLinesWorkspace.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupItem[] {
            this.kryptonRibbonGroupButtonWorkspaceSave,
            this.kryptonRibbonGroupButtonWorkspaceRestore,
            this.kryptonRibbonGroupButtonWorkspaceReset});            
            this.kryptonRibbonGroupButtonWorkspaceSave.ImageLarge = global::EvroRix.Properties.Resources.SaveWorkspace;
            this.kryptonRibbonGroupButtonWorkspaceSave.ImageSmall = global::EvroRix.Properties.Resources.SaveWorkspace;
            this.kryptonRibbonGroupButtonWorkspaceSave.KeyTip = "S";
            this.kryptonRibbonGroupButtonWorkspaceSave.TextLine1 = "Save";
            this.kryptonRibbonGroupButtonWorkspaceSave.Click += new System.EventHandler(this.kryptonRibbonGroupButtonWorkspaceSave_Click);
            // 
            // kryptonRibbonGroupButtonWorkspaceRestore            
            // 
            this.kryptonRibbonGroupButtonWorkspaceRestore.ImageLarge = global::EvroRix.Properties.Resources.RestoreWorkspace;
            this.kryptonRibbonGroupButtonWorkspaceRestore.ImageSmall = global::EvroRix.Properties.Resources.RestoreWorkspace;
            this.kryptonRibbonGroupButtonWorkspaceRestore.KeyTip = "R";
            this.kryptonRibbonGroupButtonWorkspaceRestore.TextLine1 = "Restore";
            this.kryptonRibbonGroupButtonWorkspaceRestore.Click += new System.EventHandler(this.kryptonRibbonGroupButtonWorkspaceRestore_Click);
            // 
            // kryptonRibbonGroupButtonWorkspaceReset            
            // 
            this.kryptonRibbonGroupButtonWorkspaceReset.ImageLarge = global::EvroRix.Properties.Resources.ResetWorkspace;
            this.kryptonRibbonGroupButtonWorkspaceReset.ImageSmall = global::EvroRix.Properties.Resources.ResetWorkspace;
            this.kryptonRibbonGroupButtonWorkspaceReset.KeyTip = "R";
            this.kryptonRibbonGroupButtonWorkspaceReset.TextLine1 = "Reset";
            this.kryptonRibbonGroupButtonWorkspaceReset.Click += new System.EventHandler(this.kryptonRibbonGroupButtonWorkspaceReset_Click);

            #endregion

            #region Help tab
            // 
            // kryptonRibbonTabHelp
            // 
            this.kryptonRibbonTabHelp.Groups.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup[] {
            this.kryptonRibbonGroupHelp});
            this.kryptonRibbonTabHelp.KeyTip = "H";
            this.kryptonRibbonTabHelp.Text = "Help";
            // 
            // kryptonRibbonGroupHelp
            // 
            this.kryptonRibbonGroupHelp.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupContainer[] {
            this.kryptonRibbonGroupLinesHelp});
            this.kryptonRibbonGroupHelp.TextLine1 = "About";
            this.kryptonRibbonGroupHelp.DialogBoxLauncherClick += new System.EventHandler(this.kryptonRibbonGroupHelp_DialogBoxLauncherClick);
            // 
            // kryptonRibbonGroupLinesHelp
            // 
            this.kryptonRibbonGroupLinesHelp.Items.AddRange(new ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupItem[] {
            this.kryptonRibbonGroupButtonHelp, this.kryptonRibbonGroupButtonAbout, this.kryptonRibbonGroupButtonCheckForUpdate});
            // 
            // kryptonRibbonGroupButtonHelp
            // 
            this.kryptonRibbonGroupButtonHelp.ImageLarge = global::EvroRix.Properties.Resources.Help;
            this.kryptonRibbonGroupButtonHelp.ImageSmall = global::EvroRix.Properties.Resources.Help;
            this.kryptonRibbonGroupButtonHelp.KeyTip = "H";
            this.kryptonRibbonGroupButtonHelp.TextLine1 = "Help";
            this.kryptonRibbonGroupButtonHelp.Click += new System.EventHandler(this.kryptonRibbonGroupButtonHelp_Click);
            // 
            // kryptonRibbonGroupButtonAbout
            // 
            this.kryptonRibbonGroupButtonAbout.ImageLarge = ((System.Drawing.Image)(resources.GetObject("kryptonRibbonGroupButtonAbout.ImageLarge")));
            this.kryptonRibbonGroupButtonAbout.ImageSmall = ((System.Drawing.Image)(resources.GetObject("kryptonRibbonGroupButtonAbout.ImageSmall")));
            this.kryptonRibbonGroupButtonAbout.KeyTip = "A";
            this.kryptonRibbonGroupButtonAbout.TextLine1 = "About";
            this.kryptonRibbonGroupButtonAbout.Click += new System.EventHandler(this.kryptonRibbonGroupButtonAbout_Click);

            // 
            // kryptonRibbonGroupButtonCheckForUpdate
            // 
            this.kryptonRibbonGroupButtonCheckForUpdate.ImageLarge = global::EvroRix.Properties.Resources.CheckForUpdates;
            this.kryptonRibbonGroupButtonCheckForUpdate.ImageSmall = global::EvroRix.Properties.Resources.CheckForUpdates;
            this.kryptonRibbonGroupButtonCheckForUpdate.KeyTip = "C";
            this.kryptonRibbonGroupButtonCheckForUpdate.TextLine1 = "Check for Updates";
            this.kryptonRibbonGroupButtonCheckForUpdate.Click += new System.EventHandler(this.kryptonRibbonGroupButtonCheckForUpdate_Click);
            #endregion
            // 
            // kryptonPanelKB
            // 
            this.kryptonPanelKB.Controls.Add(this.kryptonDockableWorkspace);
            this.kryptonPanelKB.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonPanelKB.Location = new System.Drawing.Point(0, 115);
            this.kryptonPanelKB.Name = "kryptonPanelKB";
            this.kryptonPanelKB.Size = new System.Drawing.Size(1311, 592);
            this.kryptonPanelKB.TabIndex = 2;
            // 
            // MainForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(1311, 707);
            this.Controls.Add(this.kryptonPanelKB);
            this.Controls.Add(this.kryptonRibbonTF);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.KeyPreview = true;            
            this.Name = "MainForm";
            this.Text = "EvroRix";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.mainForm_FormClosing);            
            this.Load += new System.EventHandler(this.mainForm_Load);
            this.VisibleChanged += new System.EventHandler(this.MainForm_VisibleChanged);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.MainForm_KeyDown);

            ((System.ComponentModel.ISupportInitialize)(this.tabControlCorrelation)).EndInit();
            this.tabControlCorrelation.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.tabPageCorrelationChart)).EndInit();            
            ((System.ComponentModel.ISupportInitialize)(this.kryptonDockableWorkspace)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonRibbonTF)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonPanelKB)).EndInit();
            this.kryptonPanelKB.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private ComponentFactory.Krypton.Navigator.KryptonNavigator tabControlCorrelation;
        private ComponentFactory.Krypton.Navigator.KryptonPage tabPageCorrelationChart;

        private System.ComponentModel.IContainer components;
        private ComponentFactory.Krypton.Toolkit.KryptonManager kryptonManager;
        private ComponentFactory.Krypton.Toolkit.KryptonPalette kryptonPaletteOffice2010Blue;
        private ComponentFactory.Krypton.Toolkit.KryptonPalette kryptonPaletteOffice2010Silver;
        private ComponentFactory.Krypton.Toolkit.KryptonPalette kryptonPaletteOffice2010Black;
        private ComponentFactory.Krypton.Toolkit.KryptonPalette kryptonPaletteOffice2007Blue;
        private ComponentFactory.Krypton.Toolkit.KryptonPalette kryptonPaletteOffice2007Silver;
        private ComponentFactory.Krypton.Toolkit.KryptonPalette kryptonPaletteOffice2007Black;
        private ComponentFactory.Krypton.Toolkit.KryptonPalette kryptonPaletteOffice2003;
        private ComponentFactory.Krypton.Toolkit.KryptonPalette kryptonPaletteSparkleBlue;
        private ComponentFactory.Krypton.Toolkit.KryptonPalette kryptonPaletteSparklePurple;
        private ComponentFactory.Krypton.Toolkit.KryptonPalette kryptonPaletteSparkleOrange;
        private ComponentFactory.Krypton.Toolkit.KryptonPalette kryptonPaletteSystem;
        private ComponentFactory.Krypton.Docking.KryptonDockingManager kryptonDockingManager;
        private ComponentFactory.Krypton.Docking.KryptonDockableWorkspace kryptonDockableWorkspace;

        private ComponentFactory.Krypton.Ribbon.KryptonRibbon kryptonRibbonTF;
        private ComponentFactory.Krypton.Toolkit.KryptonPanel kryptonPanelKB;
        
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuSeparator kryptonContextMenuSeparator1;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemExit;

        private ComponentFactory.Krypton.Ribbon.KryptonRibbonTab kryptonRibbonTabView;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup kryptonRibbonGroupViewFilter;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines kryptonRibbonGroupLinesViewFilter;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupRadioButton kryptonRibbonGroupRadioButtonShowAll;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupRadioButton kryptonRibbonGroupRadioButtonShowTextOnly;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupRadioButton kryptonRibbonGroupRadioButtonShowNonText;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup kryptonRibbonGroupShow;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines kryptonRibbonGroupLinesShow;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuSeparator kryptonContextMenuSeparator2;

        private ComponentFactory.Krypton.Ribbon.KryptonRibbonQATButton QATButtonDataGridShowAll;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonQATButton QATButtonDataGridShowNonText;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonQATButton QATButtonShowTextOnly;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup kryptonRibbonGroupWorkspace;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines kryptonRibbonGroupLinesWorkspace;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton kryptonRibbonGroupButtonWorkspaceSave;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton kryptonRibbonGroupButtonWorkspaceRestore;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton kryptonRibbonGroupButtonWorkspaceReset;

        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemOptions;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonTab kryptonRibbonTabHome;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup kryptonRibbonGroupSelectedColumn;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines kryptonRibbonGroupLinesSelectedColumn;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupComboBox kryptonRibbonGroupComboBoxSelectedColumn;
        
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemNew;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemOpen;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemSave;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemSaveAs;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemClose;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemImport;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuSeparator kryptonContextMenuSeparator3;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemExport;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItems kryptonContextMenuItemsExport;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemExportAllData;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemExportFilteredData;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemExportFindings;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItems kryptonContextMenuItemsImport;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemImportExcel;
        
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup kryptonRibbonGroupClipboard;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines kryptonRibbonGroupLinesDataClipBoard;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton kryptonRibbonGroupButtonClipboardCopy;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton kryptonRibbonGroupButtonClipboardPaste;

        private ComponentFactory.Krypton.Ribbon.KryptonRibbonTab kryptonRibbonTabHelp;        
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupSeparator kryptonRibbonGroupSeparatorViewShow;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines kryptonRibbonGroupLinesColumnShow;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton kryptonRibbonGroupButtonColumnShow;

        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup kryptonRibbonGroupUnits;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines kryptonRibbonGroupLinesUnitConversion;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton kryptonRibbonGroupButtonUnitConversion;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup kryptonRibbonGroupHelp;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines kryptonRibbonGroupLinesHelp;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton kryptonRibbonGroupButtonHelp;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup kryptonRibbonGroupImportExport;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines kryptonRibbonGroupLinesImportExport;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton kryptonRibbonGroupButtonExport;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenu kryptonContextMenuExport;        
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItems kryptonContextMenuItemsExportInHomeTab;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemExportAllDataInHomeTab;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemExportFilteredDataInHomeTab;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemExportFindingsInHomeTab;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton kryptonRibbonGroupButtonImport;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenu kryptonContextMenuImport;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItems kryptonContextMenuItemsImportInHomeTab;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemImportFromExcelInHomeTab;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton kryptonRibbonGroupButtonWindowShow;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenu kryptonContextMenuWindowShow;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItems kryptonContextMenuItemsShowTabs;        
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuCheckBox kryptonContextMenuCheckBoxShowSearch;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuCheckBox kryptonContextMenuCheckBoxShowData;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuCheckBox kryptonContextMenuCheckBoxShowDistributionFinder;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuCheckBox kryptonContextMenuCheckBoxShowCurveFinder;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuCheckBox kryptonContextMenuCheckBoxShowMultiCurveFinder;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuCheckBox kryptonContextMenuCheckBoxShowDependencyFinder;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuCheckBox kryptonContextMenuCheckBoxShowFindings;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup kryptonRibbonGroupFinding;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines kryptonRibbonGroupLinesFinding;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton kryptonRibbonGroupButtonCreateFinding;

        private System.Windows.Forms.ContextMenuStrip contextMenuStripColumnShow;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton kryptonRibbonGroupButtonAbout;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton kryptonRibbonGroupButtonCreateGroupFindings;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton kryptonRibbonGroupButtonCheckForUpdate;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroup kryptonRibbonGroupCalibration;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupLines kryptonRibbonGroupLinesCalibration;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton kryptonRibbonGroupButtonCalibrateFindings;
        private ComponentFactory.Krypton.Ribbon.KryptonRibbonGroupButton kryptonRibbonGroupButtonCreateCalibration;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemReplaceDataSourceInHomeTab;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemReplaceDataSource;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuItem kryptonContextMenuItemSaveToDatabase;
        private ComponentFactory.Krypton.Toolkit.KryptonContextMenuSeparator kryptonContextMenuSeparator4;

        #endregion
    }
}
