/*
 * Hosts two WPF tree views, a button filter tree and a property tree, and turns workspace events
 * into searches over the shared ApplicationSpace.Workspace state. Most events call DoSearch. When
 * the project action is Search, with no category and no distribution column selected, it first
 * gathers conditions from both trees into Workspace.TreeViewFilterConditions. It then runs
 * LinqQuery against EvroRixQueryDataTable and writes the result tables back to workspace
 * properties. Other events only push workspace tables and conditions back into the trees as data
 * sources. Which workspace properties receive the results depends on the project action and on
 * whether a category is selected.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using System.Data;
using ApplicationState = EvroRix.GlobalDefinitions.ApplicationState;
namespace EvroRix
{
    /// <summary>
    /// This is a Search Form class to collect all search criterias from users.
    /// </summary>
    public class SearchUserControl : EvroRixBaseControl
    {

        /// <summary>
        /// Constructor
        /// </summary>
        public SearchUserControl()
        {
            // Must run before the subscriptions below, because it creates
            // myTreeViewWithButtonFilter and myTreeViewNYS, and the handlers attached at the end
            // of this constructor would otherwise hit null fields.
            InitializeComponent();

            // My own events
            ApplicationSpace.Workspace.OnImportExcelFinished += new Workspace.ImportExcelFinishedEventHandler(Workspace_OnImportExcelFinished); ;
            ApplicationSpace.ApplicationOptions.OnDataGridSettingChanged += new AppOptions.DataGridSettingChangedEventHandler(ApplicationOptions_OnDataGridSettingChanged);
            ApplicationSpace.Workspace.OnSaveClicked += new Workspace.SaveClickedEventHandler(Workspace_OnSaveClicked);
            ApplicationSpace.Workspace.OnOpenClicked += new Workspace.OpenClickedEventHandler(Workspace_OnOpenClicked);
            ApplicationSpace.Workspace.OnTreeViewFilterConditionsChanged += new Workspace.TreeViewFilterConditionsChangedEventHandler(Workspace_OnTreeViewFilterConditionsChanged);
            ApplicationSpace.Workspace.OnTreeViewPropertyDataTableChanged += new Workspace.TreeViewPropertyDataTableChangedEventHandler(Workspace_OnTreeViewPropertyDataTableChanged);
            ApplicationSpace.Workspace.OnTreeViewCategoryDataTableChanged += new Workspace.TreeViewCategoryDataTableChangedEventHandler(Workspace_OnTreeViewCategoryDataTableChanged);
            ApplicationSpace.Workspace.OnDitributionFinderOptionsChanged += new Workspace.DitributionFinderOptionsChangedEventHandler(Workspace_OnDitributionFinderOptionsChanged);
            myTreeViewWithButtonFilter.MyWpfButtonClick += new EventHandler(myTreeViewWithButtonFilter_MyWpfButtonClick);
            myTreeViewWithButtonFilter.MyWpfAddMoreButtonClick += myTreeViewWithButtonFilter_MyWpfAddMoreButtonClick;
            // Set all the default values
            SetDefaultValues();
        }

        #region Public Methods

        /// <summary>
        /// Restore to default values
        /// </summary>
        public void SetDefaultValues()
        {
            // Resets both hosted trees. It is called from the constructor after every handler is
            // attached.
            myTreeViewNYS.SetDefaultValues();
            myTreeViewWithButtonFilter.SetDefaultValues();
        }
        /// <summary>
        /// Gives callers direct access to the property tree hosted in the lower panel.
        /// </summary>
        public MyTreeView GetMyTreeViewControl()
        {
            return myTreeViewNYS;
        }

        /// <summary>
        /// Gives callers direct access to the button filter tree hosted in the upper panel.
        /// </summary>
        public MyTreeViewWithButton GetMyTreeViewWithButtonControl()
        {
            return myTreeViewWithButtonFilter;
        }
        #endregion

        #region Private Methods

        /// <summary>
        /// Init the form
        /// </summary>
        private void Search_Load(object sender, System.EventArgs e)
        {
            // Set page title
            this.PageTitle = "Search EvroRix Database";
        }

        #endregion


        #region Event Handling

        /// <summary>
        /// Import, grid-setting change and open all rerun the same search. DoSearchLogic decides
        /// from the project action where the results land.
        /// </summary>
        void Workspace_OnImportExcelFinished(object sender, EventArgs e)
        {
            DoSearch();
        }
        void ApplicationOptions_OnDataGridSettingChanged(object sender, EventArgs e)
        {
            DoSearch();
        }
        void Workspace_OnSaveClicked(object sender, EventArgs e)
        {
            // This runs a search even for save. DoSearchLogic then sends the result rows to
            // EvroRixDBDataTable rather than to the grid.
            DoSearch();
        }
        void Workspace_OnOpenClicked(object sender, EventArgs e)
        {
            DoSearch();
        }
        /// <summary>
        /// The three handlers below do not search; they only rebind the trees to the current
        /// workspace conditions and tables.
        /// </summary>
        void Workspace_OnTreeViewFilterConditionsChanged(object sender, EventArgs e)
        {
            UpdateFilterConditionsContext();
        }
        void Workspace_OnTreeViewPropertyDataTableChanged(object sender, EventArgs e)
        {
             UpdatePropertyDataContext();
        }
        void Workspace_OnTreeViewCategoryDataTableChanged(object sender, EventArgs e)
        {
            UpdateCategoryDataContext();
        }
        /// <summary>
        /// When user wants to redo the distribution finder
        /// </summary>
        void Workspace_OnDitributionFinderOptionsChanged(object sender, EventArgs e)
        {
            // Order matters: the distribution range is written into the conditions first.
            // DoSearchLogic then skips UpdateFilterConditions because SelectedColumnName is
            // non-empty, so the trees cannot overwrite that range before the query runs.
            ChangeFilterCondtionsByDistributionFinderOptions();
            DoSearch();
        }
        /// <summary>
        /// Distribution finder changes the filter conditions
        /// So we need to update the filter conditions here to find the new result
        /// </summary>
        private void ChangeFilterCondtionsByDistributionFinderOptions()
        {
            // This holds a reference to the live Conditions dictionary, so the edits below change
            // workspace state directly.
            Dictionary<GlobalDefinitions.ParentItem, GlobalDefinitions.ChildItem> filterCondication = ApplicationSpace.Workspace.TreeViewFilterConditions.Conditions;
            GlobalDefinitions.DistributionFinderOptions options = ApplicationSpace.Workspace.DistributionFinderOptions;
            // Without a property table or a Name column, no value type can be resolved. The method
            // returns with the conditions unchanged, and the caller still searches.
            if (ApplicationSpace.Workspace.TreeViewPropertyDataTable == null ||
                !ApplicationSpace.Workspace.TreeViewPropertyDataTable.Columns.Contains("Name"))
            {
                return;
            }
            // ToTable(true, ...) keeps distinct Name/ValueType pairs. Making Name the primary key
            // lets Rows.Find look up a column's type, and setting that key throws if one Name
            // appears with two different ValueTypes.
            DataTable valueTypeTable =
            ApplicationSpace.Workspace.TreeViewPropertyDataTable.DefaultView.ToTable(true,
                                                              new string[] { "Name", "ValueType" });
            valueTypeTable.PrimaryKey = new DataColumn[] { valueTypeTable.Columns["Name"] };


            bool exist = false;
            // Entries are matched by ParentItem.Name rather than by dictionary key. Min and Max
            // are changed in place on the ChildItem, which must be a reference type for this to
            // compile.
            foreach (KeyValuePair<GlobalDefinitions.ParentItem, GlobalDefinitions.ChildItem> kp in filterCondication)
            {
                // Example: SelectedColumnName "X" with Minimum 1 and Maximum 5 sets the existing
                // "X" entry to Min 1 and Max 5 and stops scanning.
                if (kp.Key.Name == options.SelectedColumnName)
                {
                    // Change the filter condtitions to perform the distribution search
                    kp.Value.Min = options.Minimum;
                    kp.Value.Max = options.Maximum;
                    exist = true;
                    break;
                }

            }
            if (!exist)
            {
                GlobalDefinitions.ParentItem curParentItem = new GlobalDefinitions.ParentItem();
                GlobalDefinitions.ChildItem curChildItem = new GlobalDefinitions.ChildItem();
                curParentItem.Name = options.SelectedColumnName;
                // With no grid table, the new condition is discarded and nothing is added.
                if (ApplicationSpace.Workspace.DataGridDataTable == null)
                {
                    return;
                }

                DataRow typeRow = valueTypeTable.Rows.Find(options.SelectedColumnName);
                if (typeRow != null)
                {
                    curParentItem.ValueType = Convert.ToInt16(typeRow["ValueType"]);
                }
                else
                {
                    // We don't support this type yet
                    throw new Exception("Non support value type!!!");
                }

                // Change the filter condtitions to perform the distribution search
                curChildItem.Min = options.Minimum;
                curChildItem.Max = options.Maximum;
                filterCondication.Add(curParentItem, curChildItem);
            }
            // Assigns the same object back through the property setter, so any setter logic runs
            // after the in-place edits; the object itself is unchanged.
            ApplicationSpace.Workspace.TreeViewFilterConditions = ApplicationSpace.Workspace.TreeViewFilterConditions;
        }

        private void UpdatePropertyDataContext()
        {
            // Binds the property tree to the current conditions plus the property table.
            MyDataStruct actionStruct = new MyDataStruct();
            actionStruct.FilterConditions = ApplicationSpace.Workspace.TreeViewFilterConditions;
            actionStruct.DataSource = ApplicationSpace.Workspace.TreeViewPropertyDataTable;
            myTreeViewNYS.DataSource = actionStruct;

        }
        private void UpdateCategoryDataContext()
        {
            // Binds the filter tree to the current conditions plus the category table.
            MyDataStruct actionStruct = new MyDataStruct();
            actionStruct.FilterConditions = ApplicationSpace.Workspace.TreeViewFilterConditions;
            actionStruct.DataSource = ApplicationSpace.Workspace.TreeViewCategoryDataTable;
            myTreeViewWithButtonFilter.DataSource = actionStruct;
        }
        private void UpdateFilterConditionsContext()
        {
            // Only FilterConditions is set, so the filter tree's DataSource struct carries no
            // table here.
            MyDataStruct actionStruct = new MyDataStruct();
            actionStruct.FilterConditions = ApplicationSpace.Workspace.TreeViewFilterConditions;
            myTreeViewWithButtonFilter.DataSource = actionStruct;
        }
        /// <summary>
        /// Update filter conditions and do the search
        /// </summary>
        public void DoSearch()
        {
            // The wait cursor covers the synchronous query and table updates in DoSearchLogic.
            Cursor.Current = Cursors.WaitCursor;
 
            DoSearchLogic();

            Cursor.Current = Cursors.Default;
           
        }

        #endregion

        void myTreeViewWithButtonFilter_MyWpfButtonClick(object sender, EventArgs e)
        {
            // Clearing the category sends the next search down the property/result path, and lets
            // UpdateFilterConditions run when the action is Search.
            ApplicationSpace.Workspace.TreeViewFilterConditions.PropertiesFromDataGrid = false;
            ApplicationSpace.Workspace.TreeViewFilterConditions.SelectedCategory = string.Empty;
            ApplicationSpace.Workspace.TreeViewFilterConditions.CategoryValues = string.Empty;
            DoSearch();
        }
        void myTreeViewWithButtonFilter_MyWpfAddMoreButtonClick(object sender, EventArgs e)
        {
            // A non-empty SelectedCategory makes DoSearchLogic skip UpdateFilterConditions and put
            // Tables[0] into TreeViewCategoryDataTable.
            ApplicationSpace.Workspace.TreeViewFilterConditions.PropertiesFromDataGrid = true;
            ApplicationSpace.Workspace.TreeViewFilterConditions.SelectedCategory = myTreeViewWithButtonFilter.CategoryString;
            List<String> tagTexts = myTreeViewWithButtonFilter.GetTextItemList(ApplicationSpace.Workspace.TreeViewFilterConditions.SelectedCategory);
            ApplicationSpace.Workspace.TreeViewFilterConditions.CategoryValues = string.Empty;
            // Builds a comma-separated list with each item wrapped in two single quotes on each
            // side. For example, items A and B give ''A'',''B''. No items leaves the string empty.
            if (tagTexts.Count > 0)
            {
                ApplicationSpace.Workspace.TreeViewFilterConditions.CategoryValues +=
                "''" + tagTexts[0] + "''";
                for (int i = 1; i < tagTexts.Count; i++)
                {
               
                    ApplicationSpace.Workspace.TreeViewFilterConditions.CategoryValues += ",''" + tagTexts[i] + "''";
                }
            }
            DoSearch();
        }
        /// <summary>
        /// Returns the filter tree's text items for the category currently stored in the workspace
        /// conditions.
        /// </summary>
        public List<String> GetTextItemList()
        {
            return myTreeViewWithButtonFilter.GetTextItemList(ApplicationSpace.Workspace.TreeViewFilterConditions.SelectedCategory);
        }
        private void UpdateFilterConditions()
        {
            // Copies the HideEmptyColumns option into the conditions on every search, so option
            // changes take effect without any separate sync step.
            ApplicationSpace.Workspace.TreeViewFilterConditions.HideEmptyColumn = ApplicationSpace.ApplicationOptions.HideEmptyColumns;
            
            // The keyword box belongs to the property tree; it is skipped when that tree returns
            // null.
            System.Windows.Controls.TextBox tb = myTreeViewNYS.GetKeywordTextBoxControl();

            if(tb!=null)
                ApplicationSpace.Workspace.TreeViewFilterConditions.AddSearchString(tb.Text);
            // The filter tree writes its own entries into Conditions first. Entries from the
            // property tree are then added with Dictionary.Add, which throws if a key is already
            // present.
            myTreeViewWithButtonFilter.UpdateFilterCondition(ApplicationSpace.Workspace.TreeViewFilterConditions.Conditions);
            foreach (KeyValuePair<GlobalDefinitions.ParentItem, GlobalDefinitions.ChildItem> kp in myTreeViewNYS.GetUpdatedItems(ApplicationSpace.Workspace.TreeViewFilterConditions.TypeGrouping))
            {
                ApplicationSpace.Workspace.TreeViewFilterConditions.Conditions.Add(kp.Key, kp.Value);
            }
            // Assigns the same object back through the setter, as in the distribution path, after
            // the in-place additions.
            ApplicationSpace.Workspace.TreeViewFilterConditions = ApplicationSpace.Workspace.TreeViewFilterConditions;        
        }
        /// <summary>
        /// Runs the filter query with LINQ to Objects
        /// and hands the results to the workspace.
        /// </summary>
        private void DoSearchLogic()
        {
            // With no conditions object there is nothing to query, and no workspace table is
            // touched.
            if(ApplicationSpace.Workspace.TreeViewFilterConditions == null)
            {
                return;
            }
            // Tree contents are gathered only for a plain Search. Save, Export, a selected
            // category or a distribution column all query with the conditions as they already
            // stand.
            if (ApplicationSpace.Workspace.TreeViewFilterConditions.SelectedCategory == string.Empty &&
                    ApplicationSpace.Workspace.DistributionFinderOptions.SelectedColumnName.Length == 0 &&
                    ApplicationSpace.Workspace.Project.ProjectActionEnum == GlobalDefinitions.ProjectActionEnum.Search)
            {
                UpdateFilterConditions();
            }

            DataSet localDataSet = null;
            LinqQuery linq = new LinqQuery(ApplicationSpace.Workspace.TreeViewFilterConditions,
                                           ApplicationSpace.Workspace.EvroRixQueryDataTable);
            localDataSet = linq.GetFilterQueryResultAsDataSet();
             
            DataTable dtResult = null;
            DataTable dtProperty = null;
            DataTable dtCategory = null;
            // A null or empty data set goes to the else branch, which clears all three display
            // tables.
            if (localDataSet != null && localDataSet.Tables.Count > 0)
            {
                
                // With no category, one table means property data only and two mean property plus
                // result rows. Any other count leaves both null.
                if(ApplicationSpace.Workspace.TreeViewFilterConditions.SelectedCategory == string.Empty)
                {
                    if(localDataSet.Tables.Count == 1)
                    {
                        dtProperty = localDataSet.Tables[0];
                        dtResult = null;
                    }
                    else if(localDataSet.Tables.Count == 2)
                    {
                        dtProperty = localDataSet.Tables[0];
                        dtResult = localDataSet.Tables[1];
                    }
                }
                else
                {
                    // A selected category uses only the first table, as category data.
                    dtCategory = localDataSet.Tables[0];
                }
                
                // For Save, SaveAs and Export, only the result rows are stored, in
                // EvroRixDBDataTable. The trees and grid are left as they were.
                if(ApplicationSpace.Workspace.Project.ProjectActionEnum == GlobalDefinitions.ProjectActionEnum.Save ||
                    ApplicationSpace.Workspace.Project.ProjectActionEnum == GlobalDefinitions.ProjectActionEnum.SaveAs ||
                    ApplicationSpace.Workspace.Project.ProjectActionEnum == GlobalDefinitions.ProjectActionEnum.Export)
                {
                    ApplicationSpace.Workspace.EvroRixDBDataTable = dtResult;
                }
                else
                {
                    // In the category case dtProperty is null, so the property table is cleared.
                    ApplicationSpace.Workspace.TreeViewPropertyDataTable = dtProperty;
                    // The grid is replaced only when no category is selected, so a category search
                    // keeps the current grid rows.
                    if(ApplicationSpace.Workspace.TreeViewFilterConditions.SelectedCategory == string.Empty)
                    {
                        ApplicationSpace.Workspace.DataGridDataTable = dtResult;
           
                    }
                    // dtCategory is null unless a category was selected, so this clears the
                    // category table after plain searches.
                    ApplicationSpace.Workspace.TreeViewCategoryDataTable = dtCategory;
                }
            }
            else
            {
                ApplicationSpace.Workspace.TreeViewPropertyDataTable = null;
                ApplicationSpace.Workspace.DataGridDataTable = null;
                ApplicationSpace.Workspace.TreeViewCategoryDataTable = null;
            }
            // Reset the content
            if(ApplicationSpace.Workspace.FindingContent != null &&
                (ApplicationSpace.ApplicationState != GlobalDefinitions.ApplicationState.TransactionalEdit) )
            {
                // The finding content is reset after each search, except during TransactionalEdit,
                // where it is kept.
                ApplicationSpace.Workspace.FindingContent.SetDefault();
            }

            // Menu states are refreshed last so they reflect the tables just assigned.
            ApplicationSpace.Workspace.UpdateMenuStates();
        }

        /// <summary>
        /// Reads a DataSet through Recordset.ReadDataSet on the configured connection. Any
        /// exception yields null, so callers must null-check the result.
        /// </summary>
        private DataSet GetQueryResultAsDataSet(string queryString)
        {
            DataSet returnDataSet = new DataSet();
            try
            {
                returnDataSet = Recordset.ReadDataSet(ApplicationSpace.ApplicationOptions.Connections.Connection,
                                                                    queryString);
            }
            catch{
                returnDataSet = null;
            }

            return returnDataSet;
        }
      
        #region designer implementation

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

		
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            // Managed components are released only on an explicit dispose. The base class is
            // disposed in every case.
            if( disposing )
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

        #endregion

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.kryptonPanelSearch = new ComponentFactory.Krypton.Toolkit.KryptonPanel();
            this.kryptonGroupBoxYourSearch = new ComponentFactory.Krypton.Toolkit.KryptonGroupBox();
            this.mySplitContainerSearch = new EvroRix.MySplitContainer();
            this.myTreeViewWithButtonFilter = new EvroRix.MyTreeViewWithButton();
            this.myTreeViewNYS = new EvroRix.MyTreeView();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonPanelSearch)).BeginInit();
            this.kryptonPanelSearch.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonGroupBoxYourSearch)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonGroupBoxYourSearch.Panel)).BeginInit();
            this.kryptonGroupBoxYourSearch.Panel.SuspendLayout();
            this.kryptonGroupBoxYourSearch.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.mySplitContainerSearch)).BeginInit();
            this.mySplitContainerSearch.Panel1.SuspendLayout();
            this.mySplitContainerSearch.Panel2.SuspendLayout();
            this.mySplitContainerSearch.SuspendLayout();
            this.SuspendLayout();
            // 
            // kryptonPanelSearch
            // 
            this.kryptonPanelSearch.Controls.Add(this.kryptonGroupBoxYourSearch);
            this.kryptonPanelSearch.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonPanelSearch.Location = new System.Drawing.Point(0, 0);
            this.kryptonPanelSearch.Name = "kryptonPanelSearch";
            this.kryptonPanelSearch.Size = new System.Drawing.Size(292, 548);
            this.kryptonPanelSearch.TabIndex = 0;
            // 
            // kryptonGroupBoxYourSearch
            // 
            this.kryptonGroupBoxYourSearch.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonGroupBoxYourSearch.Location = new System.Drawing.Point(3, 0);
            this.kryptonGroupBoxYourSearch.Name = "kryptonGroupBoxYourSearch";
            // 
            // kryptonGroupBoxYourSearch.Panel
            // 
            this.kryptonGroupBoxYourSearch.Panel.Controls.Add(this.mySplitContainerSearch);
            this.kryptonGroupBoxYourSearch.Size = new System.Drawing.Size(286, 545);
            this.kryptonGroupBoxYourSearch.TabIndex = 0;
            this.kryptonGroupBoxYourSearch.Values.Heading = "Your Search";
            // 
            // mySplitContainerSearch
            // 
            this.mySplitContainerSearch.Cursor = System.Windows.Forms.Cursors.Default;
            this.mySplitContainerSearch.Dock = System.Windows.Forms.DockStyle.Fill;
            this.mySplitContainerSearch.Location = new System.Drawing.Point(0, 0);
            this.mySplitContainerSearch.Name = "mySplitContainerSearch";
            this.mySplitContainerSearch.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // mySplitContainerSearch.Panel1
            // 
            this.mySplitContainerSearch.Panel1.Controls.Add(ApplicationSpace.ElementHostFilter);
            // 
            // mySplitContainerSearch.Panel2
            // 
            this.mySplitContainerSearch.Panel2.Controls.Add(ApplicationSpace.ElementHostNYS);
            this.mySplitContainerSearch.Size = new System.Drawing.Size(282, 521);
            this.mySplitContainerSearch.SplitterDistance = 179;
            this.mySplitContainerSearch.TabIndex = 0;
            // 
            // ApplicationSpace.ElementHostFilter
            // 
            ApplicationSpace.ElementHostFilter.Dock = System.Windows.Forms.DockStyle.Fill;
            ApplicationSpace.ElementHostFilter.Location = new System.Drawing.Point(0, 0);
            ApplicationSpace.ElementHostFilter.Name = "elementHostFilter";
            ApplicationSpace.ElementHostFilter.Size = new System.Drawing.Size(282, 179);
            ApplicationSpace.ElementHostFilter.TabIndex = 2;
            ApplicationSpace.ElementHostFilter.Text = "elementHostFilter";
            ApplicationSpace.ElementHostFilter.Child = this.myTreeViewWithButtonFilter;
            // 
            // ApplicationSpace.ElementHostNYS
            // 
            ApplicationSpace.ElementHostNYS.Dock = System.Windows.Forms.DockStyle.Fill;
            ApplicationSpace.ElementHostNYS.Location = new System.Drawing.Point(0, 0);
            ApplicationSpace.ElementHostNYS.Name = "elementHostNYS";
            ApplicationSpace.ElementHostNYS.Size = new System.Drawing.Size(282, 337);
            ApplicationSpace.ElementHostNYS.TabIndex = 0;
            ApplicationSpace.ElementHostNYS.Text = "elementHostNYS";
            ApplicationSpace.ElementHostNYS.Child = this.myTreeViewNYS;
            // 
            // SearchUserControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.kryptonPanelSearch);
            this.Name = "SearchUserControl";
            this.Size = new System.Drawing.Size(292, 548);
            this.Load += new System.EventHandler(this.Search_Load);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonPanelSearch)).EndInit();
            this.kryptonPanelSearch.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonGroupBoxYourSearch.Panel)).EndInit();
            this.kryptonGroupBoxYourSearch.Panel.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonGroupBoxYourSearch)).EndInit();
            this.kryptonGroupBoxYourSearch.ResumeLayout(false);
            this.mySplitContainerSearch.Panel1.ResumeLayout(false);
            this.mySplitContainerSearch.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.mySplitContainerSearch)).EndInit();
            this.mySplitContainerSearch.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private global::ComponentFactory.Krypton.Toolkit.KryptonPanel kryptonPanelSearch;
        private global::ComponentFactory.Krypton.Toolkit.KryptonGroupBox kryptonGroupBoxYourSearch;
        private MySplitContainer mySplitContainerSearch;
        /// <summary>
        /// The property tree, shown in the lower split panel through
        /// ApplicationSpace.ElementHostNYS, which also supplies the keyword box.
        /// </summary>
        private MyTreeView myTreeViewNYS;
        /// <summary>
        /// The filter tree, shown in the upper split panel through
        /// ApplicationSpace.ElementHostFilter. Its two button events clear or set the category
        /// before searching.
        /// </summary>
        private MyTreeViewWithButton myTreeViewWithButtonFilter;
    }

}
