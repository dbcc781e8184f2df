/*
 * Runs the main window of the application. The constructor wires this form to events raised by the
 * shared ApplicationSpace objects (Workspace, options, file dialogs, message box). Initialize then
 * registers the Search, Data, finder and findings pages with the docking manager and applies a
 * saved or default layout. Ribbon, application-menu and quick-access handlers mostly delegate to
 * ApplicationSpace.Workspace, and SetMenuControlState recomputes the Enabled and Visible state of
 * the commands from the license, the open project, finding validity and
 * ApplicationSpace.ApplicationState. Closing runs in steps: HandleCloseLogic moves the application
 * into an exit state and asks the Workspace to close the project, and the save-dialog and
 * message-box callbacks later finish with PostFormClosing or set Cancel on the stored closing
 * arguments.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Xml;
using System.Data;
using AldaVio.Utility;
using System.Collections.Generic;
using ComponentFactory.Krypton.Toolkit;
using System.IO;
using System.Diagnostics;
using ComponentFactory.Krypton.Docking;
using System.Runtime.InteropServices;
using ComponentFactory.Krypton.Ribbon;
using ComponentFactory.Krypton.Navigator;
using ComponentFactory.Krypton.Workspace;
using TPSupport;

namespace EvroRix
{    
    /// <summary>
    /// The EvroRix Main Form
    /// </summary>
    public partial class MainForm : KryptonForm
    {
        /// <summary>
        /// Win32 message sent when the user picks a command from the window (system) menu; WndProc
        /// compares every incoming Msg against it to catch the custom Reset Workspace entry.
        /// </summary>
        public const int WM_SYSCOMMAND = 0x112;
        /// <summary>
        /// Win32 flag that makes InsertMenu add a separator line instead of a text item; the text
        /// argument passed with it is ignored.
        /// </summary>
        public const int MF_SEPARATOR = 0x800;
        /// <summary>
        /// Win32 flag telling InsertMenu that the position argument is a zero-based index into the
        /// menu rather than the ID of an existing item.
        /// </summary>
        public const int MF_BYPOSITION = 0x400;
        /// <summary>
        /// Command ID given to the Reset Workspace entry inserted into the system menu; WndProc
        /// matches the WM_SYSCOMMAND WParam against this same value, so both places must use this
        /// constant.
        /// </summary>
        public const int _ResetWorkspaceSysMenuID = 1000;

        #region WinOS APIs

        /// <summary>
        /// With bRevert false, GetSystemMenu returns a handle to the window menu that can be
        /// modified, which is what LoadCustomizedSystemMenus needs to insert its own entries.
        /// </summary>
        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        private static extern IntPtr GetSystemMenu(IntPtr hWnd, bool bRevert);

        /// <summary>
        /// Inserts one item into the menu given by hMenu; its bool result is not checked by the
        /// caller, so a failed insert simply leaves the system menu without the extra entry.
        /// </summary>
        [DllImport("user32.dll")]
        private static extern bool InsertMenu(IntPtr hMenu, int wPosition, int wFlags, int wIDNewItem, string lpNewItem);

        #endregion

        #region Set And Get
        /// <summary>
        /// The closing arguments most recently handed to HandleCloseLogic; the message-box callback
        /// sets Cancel on this object when a close has to be stopped after the user answers.
        /// </summary>
        public System.Windows.Forms.FormClosingEventArgs FormClosingEventArgs
        {
            get
            {
                return m_formClosingEventArgs;
            }
            set
            {
                m_formClosingEventArgs = value;
            }
        }

        /// <summary>
        /// Application state captured by HandleCloseLogic just before it switches to an exit state,
        /// so the earlier state can be put back when the user backs out of closing.
        /// </summary>
        public GlobalDefinitions.ApplicationState PreApplicationState
        {
            get
            {
                return m_preApplicationState;
            }
            set
            {
                m_preApplicationState = value;
            }
        }

        #endregion

        #region Event handlers

        /// <summary>
        /// Starts as a UserClosing argument object so that setting Cancel in the message-box
        /// callback never hits null, even before any close attempt; HandleCloseLogic and the Exit
        /// handler replace it.
        /// </summary>
        private System.Windows.Forms.FormClosingEventArgs m_formClosingEventArgs = new System.Windows.Forms.FormClosingEventArgs(System.Windows.Forms.CloseReason.UserClosing, false);

        /// <summary>
        /// Stays Undefined until the first close attempt records the real state.
        /// </summary>
        private GlobalDefinitions.ApplicationState m_preApplicationState = GlobalDefinitions.ApplicationState.Undefined;

        #endregion

        #region Constructors

        /// <summary>
        /// Initialize an instance of MainForm.
        /// </summary>
        public MainForm()
        {
            // Create the UI in the managed docking manager
            InitializeComponent();

            // Register event handler on Workspace class
            ApplicationSpace.Workspace.OnUpdateMenuStates += new Workspace.UpdateMenuStatesEventHandler(Workspace_OnUpdateMenuStates);
            // Project open, close and dirty changes refresh the title bar and the command states
            // through Workspace_OnProjectChanged.
            ApplicationSpace.Workspace.OnProjectChanged += new Workspace.ProjectChangedEventHandler(Workspace_OnProjectChanged);
            // A palette choice changed in the options switches the global Krypton palette at once.
            ApplicationSpace.ApplicationOptions.OnOptionPalletteChanged += new AppOptions.OptionPalletteChangedEventHandler(ApplicationOptions_OnOptionPalletteChanged);
            // When a finding is pushed to the controls, the page that matches the finding's method
            // is brought to the front.
            ApplicationSpace.Workspace.OnPushFindingToControls += new Workspace.PushFindingToControlsEventHandler(Workspace_OnPushFindingToControls);
            // A new grid data source refills the Selected Column combo box and the column
            // visibility menu.
            ApplicationSpace.Workspace.OnDataGridViewDataSourceChanged += new Workspace.DataGridViewDataSourceChangedEventHandler(Workspace_OnDataGridViewDataSourceChanged);
            // The Workspace holds the state of the View tab, Home tab, dependency finder and
            // button groups; each of these subscriptions mirrors that state back into the ribbon
            // after a change.
            ApplicationSpace.Workspace.OnRibbonBarViewTabOptionsChanged += new Workspace.RibbonBarViewTabOptionsChangedEventHandler(Workspace_OnRibbonBarViewTabOptionsChanged);
            ApplicationSpace.Workspace.OnRibbonBarHomeTabOptionsChanged += new Workspace.RibbonBarHomeTabOptionsChangedEventHandler(Workspace_OnRibbonBarHomeTabOptionsChanged);
            ApplicationSpace.Workspace.OnDependencyFinderOptionsChanged += new Workspace.DependencyFinderOptionsChangedEventHandler(Workspace_OnDependencyFinderOptionsChanged);
            ApplicationSpace.Workspace.OnRibbonBarHomeTabCalibrationGroupOptionsChanged += new Workspace.OnRibbonBarHomeTabCalibrationGroupOptionsChangedEventHandler(Workspace_OnRibbonBarHomeTabCalibrationGroupOptionsChanged);
            ApplicationSpace.Workspace.OnRibbonBarHomeTabFindingGroupOptionsChanged += new Workspace.OnRibbonBarHomeTabFindingGroupOptionsChangedEventHandler(Workspace_OnRibbonBarHomeTabFindingGroupOptionsChanged);
            // The custom file dialogs and message box report their results through events rather
            // than return values, so these four subscriptions carry on the open, save and close
            // flows that the menu handlers start.
            ApplicationSpace.EvroRixOpenFileDialog.OnEvroRixOpenFileDialogOpenClicked += new EvroRixOpenFileDialog.EvroRixOpenFileDialogOpenClickedEvenHandler(EvroRixOpenFileDialog_OnEvroRixOpenFileDialogOpenClicked);
            ApplicationSpace.EvroRixMessageBox.OnMessageBoxButtonClicked += new EvroRixMessageBox.MessageBoxButtonClickedEventHandler(EvroRixMessageBox_OnMessageBoxButtonClicked);
            ApplicationSpace.EvroRixSaveFileDialog.OnEvroRixSaveFileDialogSaveClicked += new EvroRixSaveFileDialog.EvroRixSaveFileDialogSaveClickedEvenHandler(EvroRixSaveFileDialog_OnEvroRixSaveFileDialogSaveClicked);
            ApplicationSpace.EvroRixSaveFileDialog.OnEvroRixSaveFileDialogCancelClicked += new EvroRixSaveFileDialog.EvroRixSaveFileDialogCancelClickedEvenHandler(EvroRixSaveFileDialog_OnEvroRixSaveFileDialogCancelClicked);

            // Initialize.
            Initialize();
        }        

        /// Callback from the Workspace class whenever any menu state needs to be updated
        private void Workspace_OnUpdateMenuStates(object sender, EventArgs e)
        {
            // SetMenuControlState recomputes every command's Enabled and Visible flags from
            // scratch, so any Workspace change that could affect them only needs to raise this one
            // event.
            this.SetMenuControlState();
        }        
        #endregion

        #region Initialize
        /// <summary>
        /// Initialize.
        /// </summary>
        private void Initialize()
        {
            // Reading this.Handle creates the window handle if it does not exist yet, so the
            // system menu can be changed here during construction.
            this.LoadCustomizedSystemMenus();
            
            // Window position and size come from the saved options before the palette and docking
            // layout are applied.
            ApplicationSpace.ApplicationOptions.LoadCurrentWindowPositionAndSize(this);
            // Applies the palette name stored in the options; a name that ResetPallette does not
            // recognise keeps the designer default, Office 2010 Blue.
            this.ResetPallette(ApplicationSpace.ApplicationOptions.CurrentPallette);

            // Create the UI in the managed docking manager
            KryptonDockingWorkspace controlWorkspace3 = this.kryptonDockingManager.ManageWorkspace(this.kryptonDockableWorkspace);
            // The panel holding the dockable workspace becomes a managed control, so dockspaces
            // can be added along its edges while the workspace fills the middle.
            this.kryptonDockingManager.ManageControl(this.kryptonPanelKB, controlWorkspace3);
            // Lets pages be torn off into floating windows owned by this form.
            this.kryptonDockingManager.ManageFloating(this);

            // The Search page docks along the top edge of the "Control" element; pages are later
            // found by their UniqueName in GetPage, SelectPage and ShowHidePage.
            this.kryptonDockingManager.AddDockspace("Control", DockingEdge.Top, new KryptonPage[] { ApplicationSpace.SearchPage.Page });
            // The main data grid page is the only page placed in the central workspace, which
            // fills the space left by the dockspaces.
            this.kryptonDockingManager.AddToWorkspace("Workspace", new KryptonPage[] { ApplicationSpace.MainDataGridPage.Page });
            // The four finder pages and the findings page share one dockspace on the right edge;
            // this is only the starting arrangement, since LoadKryptonLayout can rearrange them.
            this.kryptonDockingManager.AddDockspace("Control", DockingEdge.Right, new KryptonPage[] 
            { 
                ApplicationSpace.DistributionFinderPage.Page,
                ApplicationSpace.CurveFinderPage.Page,
                ApplicationSpace.MultiCurveFinderPage.Page,
                ApplicationSpace.DependencyFinderPage.Page,
                ApplicationSpace.OpenFindingsPage.Page
            });
            
            // Runs only after every page is registered with the docking manager so the saved or
            // default layout has pages to arrange; if the default config file is missing it closes
            // the form.
            this.LoadKryptonLayout();
            // Sets the ribbon texts and the title and empties the recent-documents list, which
            // makes the next opening of the File menu refill that list from the options.
            this.SetDefaultValues();
            this.SetMenuControlState();
        }
        #endregion

        #region Original Code    

        private void mainForm_Load(System.Object sender, System.EventArgs e)
        {
            
        }              
        #endregion

        #region Customized System Menus

        /// <summary>
        /// Adds a separator and a "Reset Workspace" entry to the window's system menu; picking the
        /// entry reaches WndProc as a WM_SYSCOMMAND carrying _ResetWorkspaceSysMenuID.
        /// </summary>
        private void LoadCustomizedSystemMenus()
        {
            IntPtr hsysMenu = GetSystemMenu(this.Handle, false);
                        
            // Positions are zero-based indexes into the existing system menu: the separator goes
            // in at index 5 and the new item right after it at index 6.
            InsertMenu(hsysMenu, 5, MF_SEPARATOR | MF_BYPOSITION, 0, string.Empty);
            InsertMenu(hsysMenu, 6, MF_BYPOSITION, _ResetWorkspaceSysMenuID, "Reset Workspace");
        }

        /// <summary>
        /// Catches the custom system-menu command before the default processing sees it; every
        /// other message, including all other system commands, goes on to the base class.
        /// </summary>
        protected override void WndProc(ref System.Windows.Forms.Message m)
        {
            if (m.Msg == WM_SYSCOMMAND)
            {
                // WParam holds the chosen command ID; only the ID inserted by
                // LoadCustomizedSystemMenus is handled here.
                if (m.WParam.ToInt32() == _ResetWorkspaceSysMenuID)
                {
                    // Same as the Restore button on the View tab: window and layout come back from
                    // the user's saved settings, or from the default config when no user config
                    // file exists, and the message is not passed on.
                    this.ResetWorkspace(false);
                    return;
                }                
            }
            base.WndProc(ref m);
        }

        #endregion

        #region Class Method

        /// <summary>
        /// Sets default values on field.
        /// </summary>
        public void SetDefaultValues()
        {
            // The ribbon and tab texts are set in code as well as in the designer, so this method
            // can be called again later to put them back.
            this.kryptonRibbonTF.RibbonAppButton.AppButtonText = "File";
            this.kryptonRibbonTabView.Text = "View";
            this.kryptonRibbonTabHome.Text = "Home";
            this.kryptonRibbonTabHelp.Text = "Help";

            // Base title only; Workspace_OnProjectChanged appends the open project's name to this
            // same text.
            this.Text = ApplicationSpace.ApplicationInfo.Title;

            // An empty list is the signal that kryptonRibbonTF_AppButtonMenuOpening uses to refill
            // recent documents from the options.
            this.kryptonRibbonTF.RibbonAppButton.AppButtonRecentDocs.Clear();

            // Command states depend on license and project state, so they are recomputed after the
            // defaults are in place.
            this.SetMenuControlState();
        }        

        /// <summary>
        /// Get the EvroRix Ribbon
        /// </summary>
        /// <returns>The Ribbon Object</returns>
        public KryptonRibbon GetRibbon()
        {
            // Gives other parts of the application direct access to the ribbon instance created by
            // the designer; the following getters do the same for the manager, docking objects,
            // combo box and menus.
            return this.kryptonRibbonTF;
        }

        /// <summary>
        /// Get the applications manager.
        /// </summary>
        /// <returns>Krtpton Manager Object</returns>
        public KryptonManager GetKryptonManager()
        {
            // The KryptonManager whose GlobalPalette ResetPallette switches, changing the look of
            // every Krypton control.
            return this.kryptonManager;
        }

        /// <summary>
        /// Get the applications docking manager.
        /// </summary>
        /// <returns>Krtpton Docking Manager Object</returns>
        public KryptonDockingManager GetKryptonDockingManager()
        {
            // The docking manager that owns all pages; layout save, load and page show/hide go
            // through it.
            return this.kryptonDockingManager;
        }

        /// <summary>
        /// Get the applications docking workspace.
        /// </summary>
        /// <returns>Krtpton Dockable Workspace Object</returns>
        public KryptonDockableWorkspace GetKryptonDockableWorkspace()
        {
            return this.kryptonDockableWorkspace;
        }

        /// <summary>
        /// Get the applications selected column combo box.
        /// </summary>
        /// <returns>Krtpton Ribbon Group Combo Box Object</returns>
        public KryptonRibbonGroupComboBox GetSelectedColumnComboBox()
        {
            // The Home tab combo box whose items are the numeric columns listed by the project.
            return this.kryptonRibbonGroupComboBoxSelectedColumn;
        }

        /// <summary>
        /// Get the applications context menu window.
        /// </summary>
        /// <returns>Krtpton Context Menu Object</returns>
        public KryptonContextMenu GetContextMenuWindows()
        {
            // The checkbox menu under the Windows button; each checkbox Text is matched against a
            // page unique name.
            return this.kryptonContextMenuWindowShow;
        }

        /// <summary>
        /// Get the applications context menu strips.
        /// </summary>
        /// <returns>Context Menu Strip Object</returns>
        public ContextMenuStrip GetContextMenuStripColumns()
        {
            // The column visibility menu that
            // Workspace.RefillColumnVisibilityMenuContextCollection fills.
            return this.contextMenuStripColumnShow;
        }

        #endregion

        #region Event Callbacks        

        private void ApplicationOptions_OnOptionPalletteChanged(object sender, EventArgs e)
        {
            // The palette is switched first, then command states are recomputed because the
            // options may have changed other flags too.
            this.ResetPallette(ApplicationSpace.ApplicationOptions.CurrentPallette);
            this.SetMenuControlState();
        }

        private void Workspace_OnProjectChanged(object sender, EventArgs e)
        {
            // The title is rebuilt from the base text each time so project names never pile up;
            // for example, with title "T", project "Alpha" and unsaved changes the result is "T -
            // [Alpha*]".
            this.Text = ApplicationSpace.ApplicationInfo.Title;

            // With no project open the title stays at the bare application title.
            if (ApplicationSpace.Workspace.Project.IsOpen)
            {
                string title = "";
                title = " - " + "[" + ApplicationSpace.Workspace.Project.Name;

                // An asterisk inside the brackets marks unsaved changes.
                if (ApplicationSpace.Workspace.Project.IsDirty)
                {
                    title = title + "*";
                }
                title = title + "]";

                this.Text = this.Text + title;
            }

            // Opening or closing a project changes which commands are allowed.
            this.SetMenuControlState();
        }        

        private void Workspace_OnPushFindingToControls(object sender, EventArgs e)
        {
            // Maps the finding's method to the page that shows it by comparing against values from
            // GlobalDefinitions.FindingMethodDict; any method that matches none of the four
            // entries, including unknown ones, goes to Distribution Finder.
            string findingMethod = ApplicationSpace.Workspace.FindingContent.Method;
            if (findingMethod == GlobalDefinitions.FindingMethodDict["Data"])
            {
                this.SelectPage("Data");
            }
            else if (findingMethod == GlobalDefinitions.FindingMethodDict["CurveFit"])
            {
                this.SelectPage("Curve Finder");
            }             
            else if (findingMethod == GlobalDefinitions.FindingMethodDict["RegressionEquation"])
            {
                this.SelectPage("Dependency Finder");
            }
            else if (findingMethod == GlobalDefinitions.FindingMethodDict["MultiCurveFit"])
            {
                this.SelectPage("MultiCurve Finder");
            }
            else
            {
                this.SelectPage("Distribution Finder");
            }

            // Selecting a page may change the active context, so command states are recomputed
            // afterwards.
            this.SetMenuControlState();
        }

        private void Workspace_OnRibbonBarViewTabOptionsChanged(object sender, EventArgs e)
        {
            // Every item in the Windows menu is cast to a checkbox, which holds as long as that
            // menu holds only the seven checkboxes added in the designer; the checkbox whose Text
            // equals the options' PageName is synced.
            foreach (KryptonContextMenuCheckBox item in this.kryptonContextMenuWindowShow.Items)
            {
                if (item.Text == ApplicationSpace.Workspace.RibbonBarViewTabOptions.PageName)
                {
                    // Checked is assigned only when it differs, because assigning it raises
                    // CheckedChanged, whose handler pushes the same options back into the
                    // Workspace and would raise this event again.
                    if (item.Checked != ApplicationSpace.Workspace.RibbonBarViewTabOptions.IsChecked)
                    {
                        item.Checked = ApplicationSpace.Workspace.RibbonBarViewTabOptions.IsChecked;
                    }
                    break;
                }
            }
            // The page is shown or hidden even if no checkbox matched the page name.
            this.ShowHidePage(ApplicationSpace.Workspace.RibbonBarViewTabOptions.PageName, ApplicationSpace.Workspace.RibbonBarViewTabOptions.IsChecked);
        }

        private void Workspace_OnRibbonBarHomeTabOptionsChanged(object sender, EventArgs e)
        {
                       
            // An empty selected-column name only clears the combo box selection; the item list and
            // column menu are left as they are.
            if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName == "")
            {
                this.kryptonRibbonGroupComboBoxSelectedColumn.SelectedIndex = -1;
                return;
            }
            
            string sc = ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName;
            bool found = false;

            // The items are rebuilt from the project's current numeric column list before the
            // stored name is looked up, so a name that has since disappeared is not found.
            this.kryptonRibbonGroupComboBoxSelectedColumn.Items.Clear();
            foreach (string columnName in ApplicationSpace.Workspace.Project.CompletedNotAllSameNumericColumnList)
            {
                this.kryptonRibbonGroupComboBoxSelectedColumn.Items.Add(columnName);
            }

            // A match puts the name into the combo box and writes the same name back into the
            // options.
            foreach (object item in this.kryptonRibbonGroupComboBoxSelectedColumn.Items)
            {
                if ((string)item == sc)
                {
                    this.kryptonRibbonGroupComboBoxSelectedColumn.Text = sc;
                    ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName = sc;
                    found = true;
                    break;
                }
            }
            // A stored name that is not among the current columns is dropped both from the combo
            // box and from the options, so the two never disagree.
            if (!found)
            {
                this.kryptonRibbonGroupComboBoxSelectedColumn.SelectedIndex = -1;
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName = "";
            }
            // The column visibility menu depends on the selected column and view filter, so it is
            // rebuilt after every change.
            ApplicationSpace.Workspace.RefillColumnVisibilityMenuContextCollection(this.contextMenuStripColumnShow);
        }

        private void Workspace_OnRibbonBarHomeTabFindingGroupOptionsChanged(object sender, EventArgs e)
        {
            // In batch finding creation SetMenuControlState decides this button from the grid's
            // row count, so the options flag is ignored here.
            if (ApplicationSpace.ApplicationOptions.BatchFindingCreation) { return; }
            if (ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions.CreateFindingButtonEnabled)
            {
                this.kryptonRibbonGroupButtonCreateFinding.Enabled = true;
            }
            else
            { 
                this.kryptonRibbonGroupButtonCreateFinding.Enabled = false; 
            }                      
        }

        private void Workspace_OnRibbonBarHomeTabCalibrationGroupOptionsChanged(object sender, EventArgs e)
        {
            // Mirrors the options flag onto the Calibrate button; SetMenuControlState reads the
            // same flag when findings are valid.
            if (ApplicationSpace.Workspace.RibbonBarHomeTabCalibrationGroupOptions.CalibrateFindingsButtonEnabled)
            {
                this.kryptonRibbonGroupButtonCalibrateFindings.Enabled = true;
            }
            else
            {
                this.kryptonRibbonGroupButtonCalibrateFindings.Enabled = false;
            }
        }
                
        private void Workspace_OnDataGridViewDataSourceChanged(object sender, EventArgs e)
        {
            // A null table means nothing is loaded, so the combo box and column menu keep their
            // current contents.
            if (ApplicationSpace.Workspace.DataGridDataTable == null)
            {
                return;
            }

            // The combo box is filled from the project's column list rather than from the table's
            // columns directly.
            this.kryptonRibbonGroupComboBoxSelectedColumn.Items.Clear();

            foreach (string item in ApplicationSpace.Workspace.Project.CompletedNotAllSameNumericColumnList)
            {
                this.kryptonRibbonGroupComboBoxSelectedColumn.Items.Add(item);
            }
            
            // The selection shown comes from the stored options name, set after the items exist so
            // it can match one of them.
            this.kryptonRibbonGroupComboBoxSelectedColumn.Text = ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName;                

            // The column visibility menu is rebuilt for the new columns.
            ApplicationSpace.Workspace.RefillColumnVisibilityMenuContextCollection(this.contextMenuStripColumnShow);
        }
        
        private void Workspace_OnDependencyFinderOptionsChanged(object sender, EventArgs e)
        {
            
            // With no independent variables the single-curve page is selected; with one or more
            // the MultiCurve page is.
            if (ApplicationSpace.Workspace.DependencyFinderOptions.IndependentVariableList.Count == 0)
            {
                this.SelectPage("Curve Finder");
            }
            else if (ApplicationSpace.Workspace.DependencyFinderOptions.IndependentVariableList.Count >= 1)
            {
                this.SelectPage("MultiCurve Finder");
            }
            
        }

        private void EvroRixSaveFileDialog_OnEvroRixSaveFileDialogSaveClicked(object sender, EventArgs e)
        {
            // Only when the project is no longer open and one of the three exit states is pending
            // does saving finish the close; a save during normal work does nothing more here.
            if (!ApplicationSpace.Workspace.Project.IsOpen)
            {
                if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.Exit
                    || ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalEditExit
                    || ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalNewExit)
                {
                    this.PostFormClosing();
                }
            }
        }

        private void EvroRixSaveFileDialog_OnEvroRixSaveFileDialogCancelClicked(object sender, EventArgs e)
        {
            // Cancelling the save dialog while a project is open resets the project's pending
            // action to Search.
            if (ApplicationSpace.Workspace.Project.IsOpen)
            {
                ApplicationSpace.Workspace.Project.ProjectActionEnum = GlobalDefinitions.ProjectActionEnum.Search;
            }                        
        }

        private void EvroRixOpenFileDialog_OnEvroRixOpenFileDialogOpenClicked(object sender, EventArgs e)
        {            
            // Only the OpenProject action of the shared open dialog is handled here; other actions
            // are ignored by this callback.
            if (ApplicationSpace.EvroRixOpenFileDialog.OpenFileDialogActionEnum == GlobalDefinitions.OpenFileDialogActionEnum.OpenProject)
            {                
                // A different file chosen while a project is open closes the current project
                // first, passing SaveCloseAndOpenFileDialogProject so the close flow knows an open
                // is pending.
                if (ApplicationSpace.Workspace.Project.IsOpen && (ApplicationSpace.EvroRixOpenFileDialog.FileName != "") && (ApplicationSpace.EvroRixOpenFileDialog.FileName != ApplicationSpace.Workspace.EvroRixDBFilePath))
                {                                        
                    ApplicationSpace.Workspace.CloseProject(GlobalDefinitions.MessageBoxActionEnum.SaveCloseAndOpenFileDialogProject);
                }
                else if (ApplicationSpace.Workspace.Project.IsOpen && (ApplicationSpace.EvroRixOpenFileDialog.FileName != "") && (ApplicationSpace.EvroRixOpenFileDialog.FileName == ApplicationSpace.Workspace.EvroRixDBFilePath))
                {
                    // Choosing the file that is already open does nothing.
                    return;
                }
                else
                {
                    // In every other case, such as no project being open, the chosen file is
                    // opened directly.
                    ApplicationSpace.Workspace.OpenProjectFile(ApplicationSpace.EvroRixOpenFileDialog.FileName);
                }                
            }
        }              

        private void EvroRixMessageBox_OnMessageBoxButtonClicked(object sender, EventArgs e)
        {
            // Guards against the shared message box being cleared, for example after
            // PostFormClosing has run ApplicationSpace.Clear.
            if (ApplicationSpace.EvroRixMessageBox == null)
            {
                return;
            }

            // After a save-and-close prompt: if the project is still open the close did not
            // happen, so the stored form close is cancelled; if it closed and an exit is pending,
            // the application finishes closing.
            if (ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum == GlobalDefinitions.MessageBoxActionEnum.SaveAndCloseProject)
            {                
                if (ApplicationSpace.Workspace.Project.IsOpen)
                {
                    this.m_formClosingEventArgs.Cancel = true;
                }
                else if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.Exit
                    || ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalEditExit
                    || ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalNewExit)
                {
                    this.PostFormClosing();
                }
            }
            else if (ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum == GlobalDefinitions.MessageBoxActionEnum.CloseApp)
            {
                // Answer to the "no open project" question raised by HandleCloseLogic: OK finishes
                // closing, Cancel marks the stored close as cancelled.
                if (ApplicationSpace.EvroRixMessageBox.DialogResult == System.Windows.Forms.DialogResult.OK)
                {
                    this.PostFormClosing();
                }
                else if (ApplicationSpace.EvroRixMessageBox.DialogResult == System.Windows.Forms.DialogResult.Cancel)
                {
                    this.m_formClosingEventArgs.Cancel = true;
                }
            }
        }
        #endregion
        #region Private Methods
        
        /// <summary>
        /// Finds the page by unique name, then the workspace cell holding a page of that name; if
        /// either is missing nothing is selected, otherwise the page is made current and, with a
        /// project open, the last highlighted grid on that page gets the focus.
        /// </summary>
        public void SelectPage(string pageName)
        {
            KryptonPage page = this.GetPage(pageName);
            if (page != null)
            {
                KryptonWorkspaceCell cell = this.kryptonDockableWorkspace.CellForUniqueName(pageName);

                if (cell != null)
                {
                    cell.SelectedPage = page;
                    cell.SelectedPage.Select();

                    if (ApplicationSpace.Workspace.Project.IsOpen)
                    {
                        // The focus goes to the grid recorded for this page name in
                        // LastHighlightedDGVInControlsDict.
                        ApplicationSpace.Workspace.LastHighlightedDGVInControlsDict[pageName].Select();                        
                    }
                }
            }
        }

        /// <summary>
        /// Linear search over all pages the docking manager knows, matching UniqueName exactly;
        /// returns null when no page has that name.
        /// </summary>
        public KryptonPage GetPage(string pageName)
        {
            foreach (KryptonPage page in this.kryptonDockingManager.Pages)
            {
                if (page.UniqueName == pageName)
                {
                    return page;                 
                }
            }
            return null;
        }        

        /// <summary>
        /// Saves the docking layout first (skipped when the application is not its own owner), then
        /// the window position, then writes all options so both reach disk together.
        /// </summary>
        private void SaveWorkspace()
        {
            this.SaveKrptonLayout();
            ApplicationSpace.ApplicationOptions.SaveCurrentWindowPositionAndSize(this);
            ApplicationSpace.ApplicationOptions.Save();
        }

        /// <summary>
        /// Window bounds are reset before the layout, and the Windows checkboxes are then synced to
        /// whatever pages the loaded layout shows; the main grid's row numbers are set again at the
        /// end.
        /// </summary>
        private void ResetWorkspace(bool isPRICEDefault)
        {
            this.ResetWindowPositionAndSize(isPRICEDefault);           
            this.ResetCryptonLayout(isPRICEDefault);
            this.ResetVisibiltyRibbon();
            ApplicationSpace.MainDataGridUserControl.SetRowNumber(ApplicationSpace.MainDataGridUserControl.GetDataGridView());            
        }

        /// <summary>
        /// The default config is loaded when asked for or when the user's own config file is
        /// missing; otherwise the user's saved layout is loaded.
        /// </summary>
        private void ResetCryptonLayout(bool isPRICEDefault)
        {
            // Load a specific workspace configuration                     
            
            if (isPRICEDefault || !File.Exists(ApplicationSpace.ApplicationOptions.MyConfigFileName))
            {
                this.kryptonDockingManager.LoadConfigFromFile(ApplicationSpace.ApplicationOptions.PRICEConfigFileName);
            }
            else
            {
                this.kryptonDockingManager.LoadConfigFromFile(ApplicationSpace.ApplicationOptions.MyConfigFileName);
            }           
        }

        /// <summary>
        /// Each item in the Show group's lines container is treated as a button with a checkbox
        /// menu; setting Checked raises each checkbox's CheckedChanged, so the View options end up
        /// matching the real page visibility.
        /// </summary>
        private void ResetVisibiltyRibbon()
        {
            foreach (KryptonRibbonGroupItem radioItem in this.kryptonRibbonGroupLinesShow.Items)
            {
                foreach (KryptonContextMenuCheckBox checkBox in ((radioItem as KryptonRibbonGroupButton).KryptonContextMenu.Items))
                {
                    checkBox.Checked = this.IsPageVisible(checkBox.Text);
                }
            }
        }

        /// <summary>
        /// Returns false for a name that matches no page, so such a checkbox ends up unchecked.
        /// </summary>
        private bool IsPageVisible(string pageUniqueName)
        {
            foreach (KryptonPage page in this.kryptonDockingManager.Pages)
            {
                if (page.UniqueName == pageUniqueName)
                {
                    return page.Visible;
                }
            }
            return false;
        }

        /// <summary>
        /// Uses the saved main-window bounds to decide whether the saved position is reachable; if
        /// it is on some screen, both the main form and the options form get their default or saved
        /// positions, otherwise both saved positions are moved to the primary screen's working area
        /// and the main form is centred.
        /// </summary>
        private void ResetWindowPositionAndSize(bool isPRICEDefault)
        {
            Rectangle mainFormBounds = new Rectangle(ApplicationSpace.ApplicationOptions.MainFormCurrentWindowPosition, ApplicationSpace.ApplicationOptions.MainFormCurrentWindowSize);            
            Form optionsForm = GlobalDefinitions.GetOpenedForm("OptionsForm");

            if (GlobalDefinitions.IsVisibleOnAnyScreen(mainFormBounds))
            {
                if (isPRICEDefault)
                {
                    ApplicationSpace.ApplicationOptions.LoadDefaultWindowPositionAndSize(this);
                    ApplicationSpace.ApplicationOptions.LoadDefaultWindowPositionAndSize(optionsForm);                    
                }
                else
                {
                    ApplicationSpace.ApplicationOptions.LoadCurrentWindowPositionAndSize(this);                    
                    ApplicationSpace.ApplicationOptions.LoadCurrentWindowPositionAndSize(optionsForm);                    
                }
            }
            else
            {
                Screen primaryScreen = GlobalDefinitions.GetPrimaryScreen();
                if (null != primaryScreen)
                {
                    // The working area excludes the taskbar, so the top-left corner of the window
                    // lands on usable screen space.
                    ApplicationSpace.ApplicationOptions.MainFormCurrentWindowPosition = primaryScreen.WorkingArea.Location;                    
                    ApplicationSpace.ApplicationOptions.OptionsFormCurrentWindowPosition = primaryScreen.WorkingArea.Location;                    
                    ApplicationSpace.ApplicationOptions.LoadCurrentWindowPositionAndSize(this);                    
                    ApplicationSpace.ApplicationOptions.LoadCurrentWindowPositionAndSize(optionsForm);                    
                    // Centring runs after the saved size has been applied, so the final window is
                    // centred at that size.
                    this.CenterToScreen();
                }
            }
        }

        /// <summary>
        /// Recomputes the command states from scratch: first menu visibility from option flags,
        /// then a baseline for licensed or unlicensed use, then the open-project and
        /// finding-validity cases, and last the overrides for transactional application states.
        /// Later assignments win over earlier ones, so the override blocks must stay at the end.
        /// </summary>
        public void SetMenuControlState()
        {
            // The Save To Database item and its separator are shown only in batch finding
            // creation.
            if (ApplicationSpace.ApplicationOptions.BatchFindingCreation)
            {
                this.kryptonContextMenuItemSaveToDatabase.Visible = true;
                this.kryptonContextMenuSeparator3.Visible = true;
            }
            else
            {
                this.kryptonContextMenuItemSaveToDatabase.Visible = false;
                this.kryptonContextMenuSeparator3.Visible = false;
            }

            // Both Replace Data Source items, in the File menu and on the Home tab, are shown only
            // when findings are updated automatically.
            if (ApplicationSpace.ApplicationOptions.AutoUpdateFindings)
            {
                this.kryptonContextMenuItemReplaceDataSource.Visible = true;
                this.kryptonContextMenuItemReplaceDataSourceInHomeTab.Visible = true;
            }
            else
            {
                this.kryptonContextMenuItemReplaceDataSource.Visible = false;
                this.kryptonContextMenuItemReplaceDataSourceInHomeTab.Visible = false;
            }

            // Licensed baseline: New, Open, Import, Options and Paste are on; Save, Save As, Close
            // and Export start off and are enabled below if a project is open.
            if (ApplicationSpace.IsLicensed)
            {
                this.kryptonContextMenuItemNew.Enabled = true;

                this.kryptonContextMenuItemSave.Enabled = false;
                this.kryptonContextMenuItemSaveAs.Enabled = false;
                this.kryptonContextMenuItemOpen.Enabled = true;
                this.kryptonContextMenuItemClose.Enabled = false;

                this.kryptonContextMenuItemImport.Enabled = true;
                this.kryptonContextMenuItemImportExcel.Enabled = true;
                this.kryptonContextMenuItemImportFromExcelInHomeTab.Enabled = true;

                this.kryptonContextMenuItemExport.Enabled = false;
                this.kryptonContextMenuItemSaveToDatabase.Enabled = false;

                this.kryptonContextMenuItemOptions.Enabled = true;                

                this.kryptonRibbonGroupButtonImport.Enabled = true;
                this.kryptonRibbonGroupComboBoxSelectedColumn.Enabled = true;

                this.kryptonRibbonGroupButtonClipboardPaste.Enabled = true;

                // Close is allowed as soon as a project is open, whether or not its findings are
                // valid.
                if (ApplicationSpace.Workspace.Project.IsOpen)
                {
                    this.kryptonContextMenuItemClose.Enabled = true;

                    // Saving and exporting are allowed only while every finding and finding
                    // content is valid; any invalid entry switches to the locked branch below.
                    if (ApplicationSpace.Workspace.AreAllFindingsAndFindingContentsValid())
                    {
                        this.kryptonContextMenuItemNew.Enabled = true;
                        this.kryptonContextMenuItemOpen.Enabled = true;

                        this.kryptonContextMenuItemSave.Enabled = true;
                        this.kryptonContextMenuItemSaveAs.Enabled = true;

                        this.kryptonRibbonGroupButtonExport.Enabled = true;
                        this.kryptonContextMenuItemExport.Enabled = true;
                        this.kryptonContextMenuItemExportAllData.Enabled = true;
                        this.kryptonContextMenuItemExportFilteredData.Enabled = true;
                        this.kryptonContextMenuItemExportFindings.Enabled = true;
                        this.kryptonContextMenuItemExportAllDataInHomeTab.Enabled = true;
                        this.kryptonContextMenuItemExportFilteredDataInHomeTab.Enabled = true;
                        this.kryptonContextMenuItemExportFindingsInHomeTab.Enabled = true;
                        this.kryptonContextMenuItemSaveToDatabase.Enabled = true;

                        // In batch mode Create Finding needs a grid with at least one row; outside
                        // batch mode this button is left as
                        // Workspace_OnRibbonBarHomeTabFindingGroupOptionsChanged set it.
                        if (ApplicationSpace.ApplicationOptions.BatchFindingCreation)
                        {
                            if (ApplicationSpace.Workspace.DataGridDataTable != null && ApplicationSpace.Workspace.DataGridDataTable.Rows.Count > 0)
                            {
                                this.kryptonRibbonGroupButtonCreateFinding.Enabled = true;
                            }
                            else
                            {
                                this.kryptonRibbonGroupButtonCreateFinding.Enabled = false;
                            }
                        }

                        // Group findings need at least one data row; a null table counts as empty.
                        if (ApplicationSpace.Workspace.DataGridDataTable != null && ApplicationSpace.Workspace.DataGridDataTable.Rows.Count > 0)
                        {
                            this.kryptonRibbonGroupButtonCreateGroupFindings.Enabled = true;
                        }
                        else
                        {
                            this.kryptonRibbonGroupButtonCreateGroupFindings.Enabled = false;
                        }

                        // Calibration follows the flag held in the calibration group options.
                        this.kryptonRibbonGroupButtonCalibrateFindings.Enabled = ApplicationSpace.Workspace.RibbonBarHomeTabCalibrationGroupOptions.CalibrateFindingsButtonEnabled;
                    }
                    else
                    {
                        // With invalid findings, commands that would leave or replace the project
                        // (New, Open, Save, Import, Export) stay off until the findings become
                        // valid and this method runs again.
                        this.kryptonContextMenuItemNew.Enabled = false;
                        this.kryptonContextMenuItemOpen.Enabled = false;

                        this.kryptonContextMenuItemSave.Enabled = false;
                        this.kryptonContextMenuItemSaveAs.Enabled = false;

                        this.kryptonRibbonGroupButtonImport.Enabled = false;
                        this.kryptonRibbonGroupButtonExport.Enabled = false;

                        this.kryptonContextMenuItemImport.Enabled = false;
                        this.kryptonContextMenuItemImportExcel.Enabled = false;
                        this.kryptonContextMenuItemImportFromExcelInHomeTab.Enabled = false;

                        this.kryptonContextMenuItemExport.Enabled = false;
                        this.kryptonContextMenuItemExportAllData.Enabled = false;
                        this.kryptonContextMenuItemExportFilteredData.Enabled = false;
                        this.kryptonContextMenuItemExportFindings.Enabled = false;
                        this.kryptonContextMenuItemExportAllDataInHomeTab.Enabled = false;
                        this.kryptonContextMenuItemExportFilteredDataInHomeTab.Enabled = false;
                        this.kryptonContextMenuItemExportFindingsInHomeTab.Enabled = false;
                        this.kryptonContextMenuItemSaveToDatabase.Enabled = false;

                        if (ApplicationSpace.ApplicationOptions.BatchFindingCreation)
                        {
                            this.kryptonRibbonGroupButtonCreateFinding.Enabled = false;
                        }
                        this.kryptonRibbonGroupButtonCreateGroupFindings.Enabled = false;
                        this.kryptonRibbonGroupButtonCalibrateFindings.Enabled = false;
                    }

                    // Replace Data Source and the view controls depend only on a project being
                    // open; the transactional overrides below may still turn some of them off.
                    this.kryptonContextMenuItemReplaceDataSourceInHomeTab.Enabled = true;
                    this.kryptonContextMenuItemReplaceDataSource.Enabled = true;

                    this.kryptonRibbonGroupButtonClipboardCopy.Enabled = true;

                    this.kryptonRibbonGroupButtonUnitConversion.Enabled = true;

                    this.kryptonRibbonGroupRadioButtonShowAll.Enabled = true;
                    this.kryptonRibbonGroupRadioButtonShowTextOnly.Enabled = true;
                    this.kryptonRibbonGroupRadioButtonShowNonText.Enabled = true;
                    this.kryptonRibbonGroupButtonColumnShow.Enabled = true;

                    this.QATButtonDataGridShowAll.Enabled = true;
                    this.QATButtonDataGridShowNonText.Enabled = true;
                    this.QATButtonShowTextOnly.Enabled = true;
                }
                else
                {
                    // No project open: every command that needs loaded data is switched off.
                    this.kryptonRibbonGroupButtonClipboardCopy.Enabled = false;
                    
                    this.kryptonRibbonGroupButtonUnitConversion.Enabled = false;

                    this.kryptonRibbonGroupButtonCreateFinding.Enabled = false;

                    this.kryptonRibbonGroupButtonExport.Enabled = false;

                    this.kryptonRibbonGroupButtonCalibrateFindings.Enabled = false;

                    this.kryptonContextMenuItemReplaceDataSourceInHomeTab.Enabled = false;
                    this.kryptonContextMenuItemReplaceDataSource.Enabled = false;                    

                    this.kryptonRibbonGroupRadioButtonShowAll.Enabled = false;
                    this.kryptonRibbonGroupRadioButtonShowTextOnly.Enabled = false;
                    this.kryptonRibbonGroupRadioButtonShowNonText.Enabled = false;
                    this.kryptonRibbonGroupButtonColumnShow.Enabled = false;
                    this.kryptonRibbonGroupButtonCreateGroupFindings.Enabled = false;

                    this.QATButtonDataGridShowAll.Enabled = false;
                    this.QATButtonDataGridShowNonText.Enabled = false;
                    this.QATButtonShowTextOnly.Enabled = false;
                }

                // In a transactional new session group findings cannot be created, whatever the
                // data.
                if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalNew)
                {
                    this.kryptonRibbonGroupButtonCreateGroupFindings.Enabled = false;
                }

                // A full transactional edit blocks Save As, Open, Paste and Calibrate but keeps
                // the other commands from the blocks above.
                if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalFullEdit)
                {
                    this.kryptonContextMenuItemSaveAs.Enabled = false;
                    this.kryptonContextMenuItemOpen.Enabled = false;

                    this.kryptonRibbonGroupButtonClipboardPaste.Enabled = false;

                    this.kryptonRibbonGroupButtonCalibrateFindings.Enabled = false;
                }

                // A transactional edit locks most data-changing commands, including both Replace
                // Data Source items, Import and Export All Data, and also disables both search
                // tree controls.
                if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalEdit)
                {
                    this.kryptonContextMenuItemNew.Enabled = false;                    
                    this.kryptonContextMenuItemOpen.Enabled = false;
                    this.kryptonContextMenuItemSaveAs.Enabled = false;

                    this.kryptonRibbonGroupButtonClipboardPaste.Enabled = false;

                    this.kryptonRibbonGroupButtonImport.Enabled = false;
                    this.kryptonRibbonGroupButtonCreateFinding.Enabled = false;
                    this.kryptonRibbonGroupButtonCreateGroupFindings.Enabled = false;
                    this.kryptonContextMenuItemImport.Enabled = false;
                    this.kryptonContextMenuItemReplaceDataSourceInHomeTab.Enabled = false;
                    this.kryptonContextMenuItemReplaceDataSource.Enabled = false; 
                   
                    this.kryptonContextMenuItemExportAllData.Enabled = false;
                    this.kryptonContextMenuItemExportAllDataInHomeTab.Enabled = false;
                    this.kryptonRibbonGroupButtonCalibrateFindings.Enabled = false;

                    ApplicationSpace.SearchUserControl.GetMyTreeViewControl().IsEnabled = false;
                    ApplicationSpace.SearchUserControl.GetMyTreeViewWithButtonControl().IsEnabled = false;
                }
            }
            else
            {
                // Unlicensed: only Open is always available, and the rest is limited to viewing;
                // Options and the Selected Column combo box are off as well.
                this.kryptonContextMenuItemNew.Enabled = false;

                this.kryptonContextMenuItemSave.Enabled = false;
                this.kryptonContextMenuItemSaveAs.Enabled = false;

                this.kryptonContextMenuItemOpen.Enabled = true;
                this.kryptonContextMenuItemClose.Enabled = false;

                this.kryptonContextMenuItemImport.Enabled = false;

                this.kryptonContextMenuItemExport.Enabled = false;
                this.kryptonContextMenuItemOptions.Enabled = false;

                this.kryptonContextMenuItemSaveToDatabase.Enabled = false;

                this.kryptonContextMenuItemReplaceDataSourceInHomeTab.Enabled = false;
                this.kryptonContextMenuItemReplaceDataSource.Enabled = false;

                this.kryptonRibbonGroupButtonClipboardPaste.Enabled = false;

                this.kryptonRibbonGroupButtonCreateFinding.Enabled = false;
                this.kryptonRibbonGroupButtonImport.Enabled = false;
                this.kryptonRibbonGroupButtonExport.Enabled = false;
                this.kryptonRibbonGroupButtonCalibrateFindings.Enabled = false;

                this.kryptonRibbonGroupComboBoxSelectedColumn.Enabled = false; this.kryptonRibbonGroupButtonCreateGroupFindings.Enabled = false; 


                // With a project open, viewing still works without a license: Copy, Close, view
                // filter radios, column menu and quick-access buttons.
                if (ApplicationSpace.Workspace.Project.IsOpen)
                {
                    this.kryptonRibbonGroupButtonClipboardCopy.Enabled = true;
                    this.kryptonContextMenuItemClose.Enabled = true;
                    this.kryptonRibbonGroupRadioButtonShowAll.Enabled = true;
                    this.kryptonRibbonGroupRadioButtonShowTextOnly.Enabled = true;
                    this.kryptonRibbonGroupRadioButtonShowNonText.Enabled = true;                    
                    this.kryptonRibbonGroupButtonColumnShow.Enabled = true;

                    this.QATButtonDataGridShowAll.Enabled = true;
                    this.QATButtonDataGridShowNonText.Enabled = true;
                    this.QATButtonShowTextOnly.Enabled = true;
                }
                else
                {
                    this.kryptonRibbonGroupButtonClipboardCopy.Enabled = false;
                    this.kryptonContextMenuItemClose.Enabled = false;
                    this.kryptonRibbonGroupRadioButtonShowAll.Enabled = false;
                    this.kryptonRibbonGroupRadioButtonShowTextOnly.Enabled = false;
                    this.kryptonRibbonGroupRadioButtonShowNonText.Enabled = false;
                    this.kryptonRibbonGroupButtonColumnShow.Enabled = false;

                    this.QATButtonDataGridShowAll.Enabled = false;
                    this.QATButtonDataGridShowNonText.Enabled = false;
                    this.QATButtonShowTextOnly.Enabled = false;
                }
            }
        }

        // File/New...
        public void kryptonContextMenuItemNew_Click(object sender, System.EventArgs e)
        {
            try
            {
                // The recent document path is cleared before either branch; with a project open,
                // the close carries SaveCloseAndNewProject so the new project follows from the
                // close flow instead of being created here.
                ApplicationSpace.Workspace.RecentDocumentPath = "";
                if (ApplicationSpace.Workspace.Project.IsOpen)
                {
                    ApplicationSpace.Workspace.CloseProject(GlobalDefinitions.MessageBoxActionEnum.SaveCloseAndNewProject);
                }
                else
                {
                    ApplicationSpace.Workspace.NewProject();
                }
            }
            catch (Exception exception)
            {
                // Any exception from the Workspace is shown in the application's message box
                // instead of propagating out of the click handler.
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        // File/Save
        public void kryptonContextMenuItemSave_Click(object sender, System.EventArgs e)
        {
            // These handlers are public, so they can be called while the item is disabled; the
            // check sits outside the try, so the exception goes to the caller rather than the
            // message box.
            if (!this.kryptonContextMenuItemSave.Enabled)
            {
                throw new Exception("\"" + this.kryptonContextMenuItemSave.Text + "\" button is disabled!");
            }
            
            try
            {
                ApplicationSpace.Workspace.SaveProject();
            }
            catch (Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        // File/SaveAs
        public void kryptonContextMenuItemSaveAs_Click(object sender, System.EventArgs e)
        {            
            if (!this.kryptonContextMenuItemSaveAs.Enabled)
            {
                throw new Exception("\"" + this.kryptonContextMenuItemSaveAs.Text + "\" button is disabled!");
            }

            try
            {
                // The dialog filter follows the current file's extension: ".tpfnd" gives the
                // findings filter, ".tpfkb" or any other extension gives the knowledgebase filter.
                // For "a.tpfnd" GetExtension returns ".tpfnd"; the comparison is case-sensitive,
                // so ".TPFND" gets the knowledgebase filter.
                string extension = System.IO.Path.GetExtension(ApplicationSpace.Workspace.EvroRixDBFilePath);
                string filter = "";

                if (extension == ".tpfkb")
                {
                    filter = "EvroRix Knowledgebase File|*.tpfkb";
                }
                else if (extension == ".tpfnd")
                {
                    filter = "EvroRix Findings File|*.tpfnd";
                }
                else
                {
                    filter = "EvroRix Knowledgebase File|*.tpfkb";
                }
                
                ApplicationSpace.EvroRixSaveFileDialog.Filter = filter;
                ApplicationSpace.EvroRixSaveFileDialog.Title = "Save As";
                // The suggested file name is the project name.
                ApplicationSpace.EvroRixSaveFileDialog.FileName = ApplicationSpace.Workspace.Project.Name;
                ApplicationSpace.EvroRixSaveFileDialog.RestoreDirectory = true;
                // The action value tells the SaveClicked listener what Save means for this dialog;
                // the result arrives through the dialog's SaveClicked and CancelClicked events.
                ApplicationSpace.EvroRixSaveFileDialog.SaveFileDialogActionEnum = GlobalDefinitions.SaveFileDialogActionEnum.SaveAsProject;
                ApplicationSpace.EvroRixSaveFileDialog.ShowDialog();
            }
            catch (Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        // File/Open
        public void kryptonContextMenuItemOpen_Click(object sender, System.EventArgs e)
        {
            try
            {
                ApplicationSpace.Workspace.RecentDocumentPath = "";
                // Starts the open flow; the chosen file arrives later through
                // EvroRixOpenFileDialog_OnEvroRixOpenFileDialogOpenClicked.
                ApplicationSpace.Workspace.OpenProject();
            }
            catch (Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        // File/Close
        public void kryptonContextMenuItemClose_Click(object sender, System.EventArgs e)
        {            
            if (!this.kryptonContextMenuItemClose.Enabled)
            {
                throw new Exception("\"" + this.kryptonContextMenuItemClose.Text + "\" button is disabled!");
            }
            
            try
            {                
                // The close action depends on validity: SaveAndCloseProject when all findings are
                // valid, plain CloseProject when any is invalid.
                if (ApplicationSpace.Workspace.AreAllFindingsAndFindingContentsValid())
                {
                    ApplicationSpace.Workspace.CloseProject(GlobalDefinitions.MessageBoxActionEnum.SaveAndCloseProject); 
                }
                else
                {
                    ApplicationSpace.Workspace.CloseProject(GlobalDefinitions.MessageBoxActionEnum.CloseProject); 
                }
                 // Command states are recomputed right after the close request.
                 SetMenuControlState();                
            }
            catch (Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        // File/Import/Excel        
        public void kryptonContextMenuItemImportExcel_Click(object sender, System.EventArgs e)
        {            
            try
            {                
                // Same call as the Home tab's From Excel item; only the action value differs from
                // Replace Data Source.
                ApplicationSpace.Workspace.ImportExcel(GlobalDefinitions.OpenFileDialogActionEnum.ImportExcel);
                SetMenuControlState();
            }

            catch (Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        // File/Import/ReplaceDataSource
        public void kryptonContextMenuItemReplaceDataSource_Click(object sender, System.EventArgs e)
        {            
            try
            {                
                // Reuses the Excel import path with the ReplaceDataSource action.
                ApplicationSpace.Workspace.ImportExcel(GlobalDefinitions.OpenFileDialogActionEnum.ReplaceDataSource);
                SetMenuControlState();
            }

            catch (Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        // File/Export/All Data
        public void kryptonContextMenuItemExportAllData_Click(object sender, System.EventArgs e)
        {
            if (!this.kryptonContextMenuItemExportAllData.Enabled)
            {
                throw new Exception("\"" + this.kryptonContextMenuItemExportAllData.Text + "\" button is disabled!");
            }

            try
            {
                // false exports all data; the Filtered Data handlers pass true.
                ApplicationSpace.Workspace.ExportExcel(false);
            }
            catch (Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        // File/Export/Filtered Data
        public void kryptonContextMenuItemExportFilteredData_Click(object sender, System.EventArgs e)
        {
            if (!this.kryptonContextMenuItemExportFilteredData.Enabled)
            {
                throw new Exception("\"" + this.kryptonContextMenuItemExportAllData.Text + "\" button is disabled!");
            }

            try
            {
                ApplicationSpace.Workspace.ExportExcel(true);
            }
            catch (Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        // File/Export/Findings
        public void kryptonContextMenuItemExportFindings_Click(object sender, System.EventArgs e)
        {
            if (!this.kryptonContextMenuItemExportFindings.Enabled)
            {
                throw new Exception("\"" + this.kryptonContextMenuItemExportFindings.Text + "\" button is disabled!");
            }

            try
            {
                // Exports the findings of the whole project, the same call as the Home tab's
                // Findings item.
                ApplicationSpace.Workspace.ExportFindings(GlobalDefinitions.ExportFindingsEnum.Project);
            }
            catch (Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        public void kryptonContextMenuItemSaveToDatabase_Click(object sender, System.EventArgs e)
        {
            try
            {
                // The save dialog is reused with its own action value, starting in the dataset
                // directory and accepting any file name.
                ApplicationSpace.EvroRixSaveFileDialog.InitialDirectory = GlobalDefinitions.GetEvroRixDatasetPath();
                ApplicationSpace.EvroRixSaveFileDialog.Filter = "EvroRix Database File|*.*";
                ApplicationSpace.EvroRixSaveFileDialog.Title = "Save To Database";
                ApplicationSpace.EvroRixSaveFileDialog.SaveFileDialogActionEnum = GlobalDefinitions.SaveFileDialogActionEnum.SaveToDatabase;
                ApplicationSpace.EvroRixSaveFileDialog.ShowDialog();
            }
            catch (Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        // File/Options
        public void kryptonContextMenuItemOptions_Click(object sender, System.EventArgs e)
        {
            if (!this.kryptonContextMenuItemOptions.Enabled)
            {
                throw new Exception("\"" + this.kryptonContextMenuItemOptions.Text + "\" button is disabled!");
            }
            
            // Options are shown modally, so this handler returns only after the options form
            // closes.
            ApplicationSpace.OptionsForm.ShowDialog();
        }

        // File/Exit
        public void kryptonContextMenuItemExit_Click(object sender, System.EventArgs e)
        {
            if (!this.kryptonContextMenuItemExit.Enabled)
            {
                throw new Exception("\"" + this.kryptonContextMenuItemExit.Text + "\" button is disabled!");
            }

            // A fresh argument object per exit attempt keeps a Cancel left over from an earlier
            // attempt from affecting this one.
            m_formClosingEventArgs = new System.Windows.Forms.FormClosingEventArgs(System.Windows.Forms.CloseReason.UserClosing, false);
            this.HandleCloseLogic(m_formClosingEventArgs);

            // Only when the application is its own owner is Close called, which raises FormClosing
            // and runs mainForm_FormClosing; otherwise the form is not closed here.
            if (ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRix)
            {
                this.Close();
            }
        }

        // EvroRix/View/Show/Search Command
        public void kryptonContextMenuCheckBoxShowSearch_CheckedChanged(object sender, System.EventArgs e)
        {
            // All Windows checkboxes share this body: the checkbox Text is the page name,
            // UpdateVisibility changes the options in place, and reassigning the property runs the
            // Workspace setter again so the change reaches the page.
            KryptonContextMenuCheckBox checkBox = (KryptonContextMenuCheckBox)sender;            
            ApplicationSpace.Workspace.RibbonBarViewTabOptions.UpdateVisibility(checkBox.Text, checkBox.Checked);
            // The self-assignment only exists to run the property setter after the in-place
            // update.
            ApplicationSpace.Workspace.RibbonBarViewTabOptions = ApplicationSpace.Workspace.RibbonBarViewTabOptions;
        }

        // EvroRix/View/Show/Data Command
        public void kryptonContextMenuCheckBoxShowData_CheckedChanged(object sender, System.EventArgs e)
        {
            KryptonContextMenuCheckBox checkBox = (KryptonContextMenuCheckBox)sender;
            // Same pattern as the Search checkbox, with "Data" as the page name.
            ApplicationSpace.Workspace.RibbonBarViewTabOptions.UpdateVisibility(checkBox.Text, checkBox.Checked);
            ApplicationSpace.Workspace.RibbonBarViewTabOptions = ApplicationSpace.Workspace.RibbonBarViewTabOptions; 
        }

        // EvroRix/View/Show/DistributionFinder Command
        public void kryptonContextMenuCheckBoxShowDistributionFinder_CheckedChanged(object sender, System.EventArgs e)
        {
            KryptonContextMenuCheckBox checkBox = (KryptonContextMenuCheckBox)sender;
            // Same pattern; the page name is "Distribution Finder".
            ApplicationSpace.Workspace.RibbonBarViewTabOptions.UpdateVisibility(checkBox.Text, checkBox.Checked);
            ApplicationSpace.Workspace.RibbonBarViewTabOptions = ApplicationSpace.Workspace.RibbonBarViewTabOptions;
        }

        // EvroRix/View/Show/CurveFinder Command
        public void kryptonContextMenuCheckBoxShowCurveFinder_CheckedChanged(object sender, System.EventArgs e)
        {
            KryptonContextMenuCheckBox checkBox = (KryptonContextMenuCheckBox)sender;
            // Same pattern; the page name is "Curve Finder".
            ApplicationSpace.Workspace.RibbonBarViewTabOptions.UpdateVisibility(checkBox.Text, checkBox.Checked);
            ApplicationSpace.Workspace.RibbonBarViewTabOptions = ApplicationSpace.Workspace.RibbonBarViewTabOptions;
        }

        // EvroRix/View/Show/MultiCurveFinder Command
        public void kryptonContextMenuCheckBoxShowMultiCurveFinder_CheckedChanged(object sender, System.EventArgs e)
        {
            KryptonContextMenuCheckBox checkBox = (KryptonContextMenuCheckBox)sender;
            // Same pattern; the page name is "MultiCurve Finder".
            ApplicationSpace.Workspace.RibbonBarViewTabOptions.UpdateVisibility(checkBox.Text, checkBox.Checked);
            ApplicationSpace.Workspace.RibbonBarViewTabOptions = ApplicationSpace.Workspace.RibbonBarViewTabOptions;
        }

        // EvroRix/View/Show/DependencyFinder Command
        public void kryptonContextMenuCheckBoxShowDependencyFinder_CheckedChanged(object sender, System.EventArgs e)
        {
            KryptonContextMenuCheckBox checkBox = (KryptonContextMenuCheckBox)sender;
            // Same pattern; the page name is "Dependency Finder".
            ApplicationSpace.Workspace.RibbonBarViewTabOptions.UpdateVisibility(checkBox.Text, checkBox.Checked);
            ApplicationSpace.Workspace.RibbonBarViewTabOptions = ApplicationSpace.Workspace.RibbonBarViewTabOptions;
        }

        // EvroRix/View/Show/Findings
        private void kryptonContextMenuCheckBoxShowFindings_CheckedChanged(object sender, EventArgs e)
        {
            KryptonContextMenuCheckBox checkBox = (KryptonContextMenuCheckBox)sender;
            // Same pattern; the page name is "Findings".
            ApplicationSpace.Workspace.RibbonBarViewTabOptions.UpdateVisibility(checkBox.Text, checkBox.Checked);
            ApplicationSpace.Workspace.RibbonBarViewTabOptions = ApplicationSpace.Workspace.RibbonBarViewTabOptions;
        }

        // EvroRix/View/Workspace/Save
        public void kryptonRibbonGroupButtonWorkspaceSave_Click(object sender, System.EventArgs e)
        {
            // Writes the current layout, window position and options to disk.
            this.SaveWorkspace();
        }

        // EvroRix/View/Workspace/Restore
        public void kryptonRibbonGroupButtonWorkspaceRestore_Click(object sender, System.EventArgs e)
        {
            // false reloads the user's own saved layout, or the default one when none exists.
            this.ResetWorkspace(false);
        }

        // EvroRix/View/Workspace/Reset
        public void kryptonRibbonGroupButtonWorkspaceReset_Click(object sender, System.EventArgs e)
        {
            // true always reloads the default layout and default window positions.
            this.ResetWorkspace(true);
        }

        // EvroRix/View/ViewFilter/Show All
        public void kryptonRibbonGroupRadioButtonShowAll_Click(object sender, System.EventArgs e)
        {
            // Radio buttons and quick-access buttons share RibbonBarDataTabViewOptionChanged, so
            // both kinds of control stay in step.
            this.RibbonBarDataTabViewOptionChanged(GlobalDefinitions.DataGridViewOption.All);
        }

        // EvroRix/View/ViewFilter/Show TextOnly
        public void kryptonRibbonGroupRadioButtonShowTextOnly_Click(object sender, System.EventArgs e)
        {
            this.RibbonBarDataTabViewOptionChanged(GlobalDefinitions.DataGridViewOption.TextOnly);
        }

        // EvroRix/View/ViewFilter/Show NonText
        public void kryptonRibbonGroupRadioButtonShowNonText_Click(object sender, System.EventArgs e)
        {
            this.RibbonBarDataTabViewOptionChanged(GlobalDefinitions.DataGridViewOption.NonText);
        }

        // EvroRix/View/Shows/Unit
        public void kryptonRibbonGroupButtonUnitConversion_Click(object sender, System.EventArgs e)
        {
        }

        // EvroRix/View/Home/FromExcel
        public void kryptonContextMenuItemImportFromExcelInHomeTab_Click(object sender, System.EventArgs e)
        {
            // Identical to the File menu's From Excel item.
            try
            {
                ApplicationSpace.Workspace.ImportExcel(GlobalDefinitions.OpenFileDialogActionEnum.ImportExcel);
                SetMenuControlState();
            }

            catch (Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        // EvroRix/View/Home/ReplaceDataSource
        public void kryptonContextMenuItemReplaceDataSourceInHomeTab_Click(object sender, System.EventArgs e)
        {
            // Identical to the File menu's Replace Data Source item.
            try
            {
                ApplicationSpace.Workspace.ImportExcel(GlobalDefinitions.OpenFileDialogActionEnum.ReplaceDataSource);
                SetMenuControlState();
            }

            catch (Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        // EvroRix/View/Home/All Data
        public void kryptonContextMenuItemExportAllDataInHomeTab_Click(object sender, System.EventArgs e)
        {
            if (!this.kryptonContextMenuItemExportAllDataInHomeTab.Enabled)
            {
                throw new Exception("\"" + this.kryptonContextMenuItemExportAllDataInHomeTab.Text + "\" button is disabled!");
            }

            try
            {
                // Identical to the File menu's All Data export.
                ApplicationSpace.Workspace.ExportExcel(false);
            }
            catch (Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        // EvroRix/View/Home/Filtered Data
        public void kryptonContextMenuItemExportFilteredDataInHomeTab_Click(object sender, System.EventArgs e)
        {
            if (!this.kryptonContextMenuItemExportFilteredDataInHomeTab.Enabled)
            {
                throw new Exception("\"" + this.kryptonContextMenuItemExportFilteredDataInHomeTab.Text + "\" button is disabled!");
            }

            try
            {
                // Identical to the File menu's Filtered Data export.
                ApplicationSpace.Workspace.ExportExcel(true);
            }
            catch (Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        // EvroRix/View/Home/Findings
        public void kryptonContextMenuItemExportFindingsInHomeTab_Click(object sender, System.EventArgs e)
        {
            if (!this.kryptonContextMenuItemExportFindingsInHomeTab.Enabled)
            {
                throw new Exception("\"" + this.kryptonContextMenuItemExportFindingsInHomeTab.Text + "\" button is disabled!");
            }

            try
            {
                // Identical to the File menu's Findings export.
                ApplicationSpace.Workspace.ExportFindings(GlobalDefinitions.ExportFindingsEnum.Project);
            }
            catch (Exception exception)
            {
                ApplicationSpace.EvroRixMessageBox.Show(exception.Message);
            }
        }

        // EvroRix/View/Finding/Create Finding
        public void kryptonRibbonGroupButtonCreateFinding_Click(object sender, System.EventArgs e)
        {
            // In batch mode findings are generated at once from the current grid table and tree
            // filter conditions under the fixed name "Untitled".
            if (ApplicationSpace.ApplicationOptions.BatchFindingCreation)
            {
                ApplicationSpace.Workspace.CreateFindingsEngine.GenerateFindings(ApplicationSpace.Workspace.DataGridDataTable, ApplicationSpace.Workspace.TreeViewFilterConditions, "Untitled", null, 1);
            }
            else
            {
                // Outside batch mode the click is only recorded in the finding group options, and
                // the self-assignment runs the setter so the Workspace sees it.
                ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions.CreateFindingButtonClicked = true;
                ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions = ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions;
            }
        }
        
        private void kryptonRibbonGroupButtonCreateGroupFindings_Click(object sender, EventArgs e)
        {
            // Batch mode opens SaveFindingsForm after resetting its defaults; otherwise
            // SaveGroupFindingsForm is shown; both are modal.
            if (ApplicationSpace.ApplicationOptions.BatchFindingCreation)
            {
                ApplicationSpace.SaveFindingsForm.SetDefaultValues();
                ApplicationSpace.SaveFindingsForm.ShowDialog();         
            }
            else
            {
                ApplicationSpace.SaveGroupFindingsForm.ShowDialog();
            }
        }        

        // EvroRix/View/Calibration/Calibrate Findings
        public void kryptonRibbonGroupButtonCalibrateFindings_Click(object sender, System.EventArgs e)
        {
            // The Clicked flag and the calibrate action are set just before the modal dialog and
            // reset right after it, so they hold only while the dialog is open; FindingActionEnum
            // goes back to Create.
            ApplicationSpace.Workspace.RibbonBarHomeTabCalibrationGroupOptions.CalibrateFindingsButtonClicked = true;
            ApplicationSpace.CalibrateFindingsForm.CurrentControl = GlobalDefinitions.ApplicationControls.Findings;
            ApplicationSpace.CalibrateFindingsForm.FindingActionEnum = GlobalDefinitions.FindingActionEnum.Calibrate;
            ApplicationSpace.CalibrateFindingsForm.ReRun = false;
            ApplicationSpace.CalibrateFindingsForm.ShowDialog();
            ApplicationSpace.Workspace.RibbonBarHomeTabCalibrationGroupOptions.CalibrateFindingsButtonClicked = false;
            ApplicationSpace.CalibrateFindingsForm.FindingActionEnum = GlobalDefinitions.FindingActionEnum.Create;
        }

        /// <summary>
        /// Clears any column and row selection, stores the new view option, checks the matching
        /// radio button and unchecks the other two by hand, then handles the selected column.
        /// Finally it reassigns the options and rebuilds the column visibility menu.
        /// </summary>
        public void RibbonBarDataTabViewOptionChanged(GlobalDefinitions.DataGridViewOption viewOption)
        {                        
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions.ClearColumnRowSelection();

            ApplicationSpace.Workspace.RibbonBarHomeTabOptions.DataGridViewOption = viewOption;

            if (viewOption == GlobalDefinitions.DataGridViewOption.All)
            {
                this.kryptonRibbonGroupRadioButtonShowAll.Checked = true;
                this.kryptonRibbonGroupRadioButtonShowTextOnly.Checked = false;
                this.kryptonRibbonGroupRadioButtonShowNonText.Checked = false;
                // flag is 1 only when no column was selected; the previous column is then restored
                // and, because the selection changed from empty, the independent variable list is
                // rebuilt. Example: current "" and previous "Temp" gives flag 1, the name becomes
                // "Temp" and the rebuild runs; current "Load" gives flag 0 and no rebuild.
                int flag;
                if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName.Length > 0)
                {
                    flag = 0;
                }
                else
                {
                    flag = 1;
                }
                
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName = ApplicationSpace.Workspace.RibbonBarHomeTabOptions.PreviousSelectedColumnName;
                if (flag != 0)
                {
                    GlobalDefinitions.RebuildIndependentVariableList();
                }

                this.kryptonRibbonGroupComboBoxSelectedColumn.Enabled = true;
            }
            else if (viewOption == GlobalDefinitions.DataGridViewOption.TextOnly)
            {
                this.kryptonRibbonGroupRadioButtonShowTextOnly.Checked = true;
                this.kryptonRibbonGroupRadioButtonShowAll.Checked = false;
                this.kryptonRibbonGroupRadioButtonShowNonText.Checked = false;
                // The Text Only view clears the selected column and locks the combo box, so
                // nothing can be selected until All or Non Text is chosen again.
                ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName = "";
                this.kryptonRibbonGroupComboBoxSelectedColumn.Enabled = false;
            }
            else
            {
                this.kryptonRibbonGroupRadioButtonShowNonText.Checked = true;
                this.kryptonRibbonGroupRadioButtonShowAll.Checked = false;
                this.kryptonRibbonGroupRadioButtonShowTextOnly.Checked = false;

                // Same restore rule as the All case.
                int flag;
                if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName.Length > 0)
                {
                    flag = 0;
                }
                else
                {
                    flag = 1;
                }

                ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName = ApplicationSpace.Workspace.RibbonBarHomeTabOptions.PreviousSelectedColumnName;
                if (flag != 0)
                {
                    GlobalDefinitions.RebuildIndependentVariableList();
                }
                this.kryptonRibbonGroupComboBoxSelectedColumn.Enabled = true;
            }

            // Reassigning runs the options setter so the Workspace sees the new view option and
            // column.
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions = ApplicationSpace.Workspace.RibbonBarHomeTabOptions;            
            ApplicationSpace.Workspace.RefillColumnVisibilityMenuContextCollection(this.contextMenuStripColumnShow);
        }

        // EvroRix/View/Home/Selected column combo-box       
        public void kryptonRibbonGroupComboBoxSelectedColumn_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            // A null item, for example after SelectedIndex is set to -1, is ignored, as is the
            // already stored name; the latter stops a loop, since the options handler writes the
            // combo box Text and that can raise this event again.
            if (this.kryptonRibbonGroupComboBoxSelectedColumn.SelectedItem == null) { return; }
            if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName == this.kryptonRibbonGroupComboBoxSelectedColumn.SelectedItem.ToString())
            {
                return;
            }
            // The new name is stored, then the self-assignment runs the setter so the Workspace
            // reacts.
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions.SelectedColumnName = this.kryptonRibbonGroupComboBoxSelectedColumn.SelectedItem.ToString();
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions = ApplicationSpace.Workspace.RibbonBarHomeTabOptions;
        }

        // EvroRix/Home/Clipboard/Copy
        public void kryptonRibbonGroupButtonClipboardCopy_Click(object sender, EventArgs e)
        {
            // Same action as Ctrl+C in MainForm_KeyDown.
            ApplicationSpace.Workspace.CopyToClipboard();
        }

        // EvroRix/Home/Clipboard/Paste
        public void kryptonRibbonGroupButtonClipboardPaste_Click(object sender, EventArgs e)
        {
            // Same action as Ctrl+V in MainForm_KeyDown.
            ApplicationSpace.Workspace.PasteFromClipboard();
        }        
        
        // EvroRix/Help/Help
        public void kryptonRibbonGroupButtonHelp_Click(object sender, System.EventArgs e)
        {            
            // The help form is loaded with the help URL for the "Findings" key and shown without
            // blocking.
            ApplicationSpace.HelpForm.Navigate(ApplicationSpace.ApplicationInfo.GetHelpUrl("Findings"));
            ApplicationSpace.HelpForm.Show();            
        }

        // EvroRix/View/QATBUttonDataGridShowAll
        public void QATButtonDataGridShowAll_Click(object sender, System.EventArgs e)
        {
            // The quick-access buttons go through the same method as the View Filter radio
            // buttons.
            this.RibbonBarDataTabViewOptionChanged(GlobalDefinitions.DataGridViewOption.All);
        }

        // EvroRix/View/QATBUttonDataGridShowNonText
        public void QATButtonDataGridShowNonText_Click(object sender, System.EventArgs e)
        {
            this.RibbonBarDataTabViewOptionChanged(GlobalDefinitions.DataGridViewOption.NonText);
        }

        // EvroRix/View/QATBUttonDataGridShowTextOnly
        public void QATButtonShowTextOnly_Click(object sender, System.EventArgs e)
        {
            this.RibbonBarDataTabViewOptionChanged(GlobalDefinitions.DataGridViewOption.TextOnly);
        }
        #endregion

        #region Pallette        
        /// <summary>
        /// Matches the palette name exactly, case included; a name not in this list leaves the
        /// current global palette unchanged.
        /// </summary>
        private void ResetPallette(string newPallette)
        {
            if (newPallette == "Office 2010 Blue")
            {
                this.kryptonManager.GlobalPalette = this.kryptonPaletteOffice2010Blue;
            }
            else if (newPallette == "Office 2010 Silver")
            {
                this.kryptonManager.GlobalPalette = this.kryptonPaletteOffice2010Silver;
            }
            else if (newPallette == "Office 2010 Black")
            {
                this.kryptonManager.GlobalPalette = this.kryptonPaletteOffice2010Black;
            }
            else if (newPallette == "Office 2007 Blue")
            {
                this.kryptonManager.GlobalPalette = this.kryptonPaletteOffice2007Blue;
            }
            else if (newPallette == "Office 2007 Silver")
            {
                this.kryptonManager.GlobalPalette = this.kryptonPaletteOffice2007Silver;
            }
            else if (newPallette == "Office 2007 Black")
            {
                this.kryptonManager.GlobalPalette = this.kryptonPaletteOffice2007Black;
            }
            else if (newPallette == "Office 2003")
            {
                this.kryptonManager.GlobalPalette = this.kryptonPaletteOffice2003;
            }
            else if (newPallette == "Sparkle - Blue")
            {
                this.kryptonManager.GlobalPalette = this.kryptonPaletteSparkleBlue;
            }
            else if (newPallette == "Sparkle - Orange")
            {
                this.kryptonManager.GlobalPalette = this.kryptonPaletteSparkleOrange;
            }
            else if (newPallette == "Sparkle - Purple")
            {
                this.kryptonManager.GlobalPalette = this.kryptonPaletteSparklePurple;
            }
            else if (newPallette == "System")
            {
                this.kryptonManager.GlobalPalette = this.kryptonPaletteSystem;
            }
        }
        #endregion

        #region Close Process
        /// <summary>
        /// Stores the closing arguments and the current state, then switches to the exit state that
        /// fits the current one: TransactionalNew becomes TransactionalNewExit, TransactionalEdit
        /// or TransactionalFullEdit become TransactionalEditExit, and anything else becomes Exit.
        /// </summary>
        private void HandleCloseLogic(System.Windows.Forms.FormClosingEventArgs e)
        {
            m_formClosingEventArgs = e;
            m_preApplicationState = ApplicationSpace.ApplicationState;

            if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalNew)
            {
                ApplicationSpace.ApplicationState = GlobalDefinitions.ApplicationState.TransactionalNewExit;
            }
            else if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalEdit || ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalFullEdit)
            {
                ApplicationSpace.ApplicationState = GlobalDefinitions.ApplicationState.TransactionalEditExit;
            }
            else
            {
                ApplicationSpace.ApplicationState = GlobalDefinitions.ApplicationState.Exit;
            }

            // An open project is closed first; as in the File/Close handler, the action depends on
            // whether all findings are valid.
            if (ApplicationSpace.Workspace.Project.IsOpen)
            {
                if (ApplicationSpace.Workspace.AreAllFindingsAndFindingContentsValid())
                {
                    ApplicationSpace.Workspace.CloseProject(GlobalDefinitions.MessageBoxActionEnum.SaveAndCloseProject);
                }
                else
                {
                    ApplicationSpace.Workspace.CloseProject(GlobalDefinitions.MessageBoxActionEnum.CloseProject);
                }

                // For a plain Exit, closing completes right after the close request; for the
                // transactional exit states the save-dialog and message-box callbacks call
                // PostFormClosing.
                if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.Exit)
                {
                    this.PostFormClosing();
                }
            }
            else
            {
                // In a transactional new session with a non-empty temp file path but no open
                // project, the earlier state is restored before asking, so Cancel leaves the
                // application as it was; the answer is handled by the message-box callback with
                // the CloseApp action.
                if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalNewExit && ApplicationSpace.TempFilePathFromTP != "")
                {
                    ApplicationSpace.ApplicationState = this.m_preApplicationState;
                    ApplicationSpace.EvroRixMessageBox.MessageBoxActionEnum = GlobalDefinitions.MessageBoxActionEnum.CloseApp;
                    ApplicationSpace.EvroRixMessageBox.Show("There is no open project with findings to send back to the TruePlanner. Click 'OK' to close EvroRix application. Click 'Cancel' to return to the EvroRix application.", "Close Application", MessageBoxButtons.OKCancel, MessageBoxIcon.Question);
                }
                else
                {
                    // Nothing to close and no question to ask, so closing completes at once.
                    this.PostFormClosing();
                }
            }
        }

        public void mainForm_FormClosing(System.Object sender, System.Windows.Forms.FormClosingEventArgs e)
        {                        
            // The same close flow runs for the window's close button and for File/Exit; e is
            // stored so later callbacks can set Cancel on it.
            this.HandleCloseLogic(e);            
        }

        public void PostFormClosing()
        {
            // The form is hidden before ApplicationSpace.Clear runs.
            this.Visible = false;
            ApplicationSpace.Clear();
        }
        #endregion

        #region Config
        private void SaveKrptonLayout()
        {
            // Only a self-owned application writes its layout to the user config file.
            if (ApplicationSpace.Owner != GlobalDefinitions.ApplicationOwner.EvroRix)
            {
                return;
            }

            this.kryptonDockingManager.SaveConfigToFile(ApplicationSpace.ApplicationOptions.MyConfigFileName);
        }

        private void LoadKryptonLayout()
        {
            // When the shipped default config version is newer than the one recorded on this
            // machine, the user's config is deleted so the new default layout is used; for
            // example, version 3 against a recorded 2 deletes it.
            if (ApplicationSpace.ApplicationOptions.PRICEConfigFileVersion > ApplicationSpace.ApplicationOptions.PRICEConfigFileVersionOnUserMachine && File.Exists(ApplicationSpace.ApplicationOptions.MyConfigFileName))
            {
                File.Delete(ApplicationSpace.ApplicationOptions.MyConfigFileName);
            }

            // Check if default config XML exists, if not kill the app
            if (ApplicationSpace.ApplicationOptions.PRICEConfigFileName.Length == 0 || !File.Exists(ApplicationSpace.ApplicationOptions.PRICEConfigFileName))
            {
                // Without the default config the application cannot start; the recorded version is
                // set one below the shipped one (5 becomes 4) so the next start still treats the
                // default as newer and deletes any user config, and the form closes.
                ApplicationSpace.EvroRixMessageBox.Show("The EvroRix default config file doesn't exist! EvroRix application won't start without it.", "Default Config File Missing", MessageBoxButtons.OK, MessageBoxIcon.Error);
                ApplicationSpace.ApplicationOptions.PRICEConfigFileVersionOnUserMachine = ApplicationSpace.ApplicationOptions.PRICEConfigFileVersion - 1;
                this.Close();
                return;
            }
            
            // The user's config wins whenever it exists; otherwise the default config is loaded.
            if (ApplicationSpace.ApplicationOptions.MyConfigFileName.Length == 0 || !File.Exists(ApplicationSpace.ApplicationOptions.MyConfigFileName))
            {
                this.kryptonDockingManager.LoadConfigFromFile(ApplicationSpace.ApplicationOptions.PRICEConfigFileName);
            }
            else
            {
                this.kryptonDockingManager.LoadConfigFromFile(ApplicationSpace.ApplicationOptions.MyConfigFileName);
            }
            // Records that this machine has now seen the current default config version, so the
            // user config is not deleted on the next start.
            ApplicationSpace.ApplicationOptions.PRICEConfigFileVersionOnUserMachine = ApplicationSpace.ApplicationOptions.PRICEConfigFileVersion;
        }

        /// <summary>
        /// Writes a CustomGlobalData element with the save time as a string in the current
        /// culture's format.
        /// </summary>
        private void kryptonDockingManager_GlobalSaving(object sender, ComponentFactory.Krypton.Docking.DockGlobalSavingEventArgs e)
        {
            // Create our own new element with arbitary attributes
            e.XmlWriter.WriteStartElement("CustomGlobalData");
            e.XmlWriter.WriteAttributeString("SavedTime", System.DateTime.Now.ToString());
            e.XmlWriter.WriteEndElement();
        }

        /// <summary>
        /// Reads one element to reach the attribute and one more to move past it, as the docking
        /// manager expects handlers to consume exactly what they wrote; the save time is printed to
        /// the console.
        /// </summary>
        private void kryptonDockingManager_GlobalLoading(object sender, ComponentFactory.Krypton.Docking.DockGlobalLoadingEventArgs e)
        {
            // To read configuration data the XmlReader must be using the Read() and
            // ReadEndElement() methods to indicate which elements we have used

            // Read in our opening element
            e.XmlReader.Read();

            // Use one of our saved attributes
            Console.WriteLine("GlobalConfig was saved at {0}", e.XmlReader.GetAttribute("SavedTime"));

            // Close the element we have read up to 
            e.XmlReader.Read();
        }

        /// <summary>
        /// Only the millisecond part of the current time, 0 to 999, is stored with each page.
        /// </summary>
        private void kryptonDockingManager_PageSaving(object sender, ComponentFactory.Krypton.Docking.DockPageSavingEventArgs e)
        {
            // Create our own new element with arbitary attributes
            e.XmlWriter.WriteStartElement("CustomPageData");
            e.XmlWriter.WriteAttributeString("SavedMilliseconds", System.DateTime.Now.Millisecond.ToString());
            e.XmlWriter.WriteEndElement();
        }

        /// <summary>
        /// Mirrors PageSaving: consumes the CustomPageData element and prints its stored
        /// milliseconds.
        /// </summary>
        private void kryptonDockingManager_PageLoading(object sender, ComponentFactory.Krypton.Docking.DockPageLoadingEventArgs e)
        {
            // To read configuration data the XmlReader must be using the Read() and
            // ReadEndElement() methods to indicate which elements we have used

            // Read in our opening element
            e.XmlReader.Read();

            // Use one of our saved attributes
            Console.WriteLine("PageConfig was saved at {0}", e.XmlReader.GetAttribute("SavedMilliseconds"));

            // Close the element we have read up to 
            e.XmlReader.Read();
        }
        #endregion

        private void kryptonDockableWorkspace_WorkspaceCellAdding(object sender, WorkspaceCellEventArgs e)
        {
            // Every new workspace cell's close button hides its page instead of removing it, so
            // ShowPage and the Windows checkboxes can bring the page back.
            e.Cell.Button.CloseButtonAction = CloseButtonAction.HidePage;
        }

        /// <summary>
        /// The page title passed in is used as the page's unique name for the docking manager.
        /// </summary>
        private void ShowHidePage(string pageTitle, bool show)
        {            
            if (show)
            {
                this.kryptonDockingManager.ShowPage(pageTitle);
            }
            else
            {
                this.kryptonDockingManager.HidePage(pageTitle);
            }            
        }
        
        public void kryptonRibbonTF_AppButtonMenuOpening(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Recent documents are added only when the list is empty, that is after
            // SetDefaultValues cleared it; the options list is copied first so the loop is
            // unaffected if AddRecentDocument changes that list.
            if (this.kryptonRibbonTF.RibbonAppButton.AppButtonRecentDocs.Count == 0)
            {
                List<string> recentDocuments = new List<string>(ApplicationSpace.ApplicationOptions.RecentDocumentList);
                foreach (string document in recentDocuments)
                {
                    ApplicationSpace.Workspace.AddRecentDocument(document, false);
                }   
            }
        }                       

        public void MainForm_KeyDown(object sender, KeyEventArgs e)
        {
            // KeyPreview is on, so the form sees keys before its child controls; only Ctrl with no
            // other modifier matches, so Ctrl+Shift+C is not caught.
            if (e.Modifiers == Keys.Control && e.KeyCode == Keys.C)
            {
                ApplicationSpace.Workspace.CopyToClipboard();
                // Marking the key handled keeps the focused control from running its own copy or
                // paste as well.
                e.Handled = true;
            }
            else if (e.Modifiers == Keys.Control && e.KeyCode == Keys.V)
            {
                ApplicationSpace.Workspace.PasteFromClipboard();
                e.Handled = true;
            }
            else
            {
                // Other keys pass through to the focused control.
                e.Handled = false;
            }
        }

        private void kryptonDockableWorkspace_ActivePageChanged(object sender, ActivePageChangedEventArgs e)
        {
            // No active page, for example while pages are being rearranged, means nothing to
            // update.
            if (this.kryptonDockableWorkspace.ActivePage == null) { return; }
            string uniqueName = this.kryptonDockableWorkspace.ActivePage.UniqueName;            
            // When a page with a recorded grid becomes active, that grid's styles are applied
            // again; on Distribution Finder a focused filter-outliers button stays the active
            // control instead.
            if (ApplicationSpace.Workspace != null && ApplicationSpace.Workspace.LastHighlightedDGVInControlsDict.ContainsKey(uniqueName))
            {
                if (uniqueName == "Distribution Finder")
                {
                    if (ApplicationSpace.DistributionFinderUserControl.GetFilterOutliersButton().Focused)
                    {
                        ApplicationSpace.DistributionFinderUserControl.ActiveControl = ApplicationSpace.DistributionFinderUserControl.GetFilterOutliersButton();
                    }
                    else
                    {
                        GlobalDefinitions.SetDataGridViewControlGridStylesInControls(this.Controls, ApplicationSpace.Workspace.LastHighlightedDGVInControlsDict[uniqueName]);                    
                    }                 
                }
                else if (uniqueName != "Distribution Finder")            
                {
                    GlobalDefinitions.SetDataGridViewControlGridStylesInControls(this.Controls, ApplicationSpace.Workspace.LastHighlightedDGVInControlsDict[uniqueName]);                    
                }                
            }

            // Activating Dependency Finder or Findings switches the Create Finding option off, and
            // the self-assignment runs the setter so the ribbon follows.
            if (uniqueName == "Dependency Finder" || uniqueName == "Findings")
            {
                ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions.CreateFindingButtonEnabled = false;                
                ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions = ApplicationSpace.Workspace.RibbonBarHomeTabFindingGroupOptions;
            }
        }

        private void MainForm_VisibleChanged(object sender, EventArgs e)
        {
            // When the form becomes visible during a transactional edit with an open project that
            // has findings, the default finding is expanded and its default content opened.
            if (this.Visible)
            {
                if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalEdit || ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalFullEdit)
                {
                    if (ApplicationSpace.Workspace.Project.IsOpen && ApplicationSpace.Workspace.ProjectFindings.Count > 0)
                    {
                        TreeGridNode projectTreeGridNode =  ApplicationSpace.OpenFindingsUserControl.ExpandFindingNode(ApplicationSpace.AppParameter.DefaultFindingId);
                        ApplicationSpace.OpenFindingsUserControl.OpenFindingContent(projectTreeGridNode, ApplicationSpace.AppParameter.DefaultFindingContentId);
                        
                        // The ids are cleared after use so later visibility changes do not reopen
                        // the same finding.
                        ApplicationSpace.AppParameter.DefaultFindingId = "";
                        ApplicationSpace.AppParameter.DefaultFindingContentId = "";
                    }
                }
            }
        }

        private void kryptonRibbonGroupHelp_DialogBoxLauncherClick(object sender, EventArgs e)
        {

        }

        private void kryptonRibbonGroupButtonCheckForUpdate_Click(object sender, EventArgs e)
        {
            // Shown without blocking the main form.
            ApplicationSpace.CheckForUpdatesForm.Show();
        }

        private void kryptonRibbonGroupButtonAbout_Click(object sender, EventArgs e)
        {
            // Shown without blocking the main form.
            ApplicationSpace.AboutForm.Show();
        }

        private void contextMenuStripColumnShow_Opening(object sender, EventArgs e)
        {
            // The column menu is rebuilt each time it opens, so it always lists the current
            // columns, and its maximum size is then set.
            ApplicationSpace.Workspace.RefillColumnVisibilityMenuContextCollection(this.contextMenuStripColumnShow);
            ApplicationSpace.Workspace.SetColumnShowMaxSize(this.contextMenuStripColumnShow);            
        }

        private void contextMenuStripColumnShow_Closing(object sender, ToolStripDropDownClosingEventArgs e)
        {
            // Clicking a column item keeps the menu open so several columns can be toggled in one
            // visit; other close reasons close it normally.
            if (e.CloseReason == ToolStripDropDownCloseReason.ItemClicked)
            {
                e.Cancel = true;
            }
        }
    }
}
