/*
 * Lets the user search a list of project templates by keyword and category, fetching the list once
 * and filtering it locally afterwards. Assigning the Selection property is the single entry point:
 * it mirrors the keywords into the text box and calls SearchingTemplates, which either starts the
 * background worker or shows results straight from the cached list. The worker runs
 * GetAllTemplatesAndFillCategories, which merges online and featured templates into _allTemplates
 * and builds the category table; on completion ShowSearchingResults binds that table, filters the
 * templates and fills the flow panel with one summary control per match. The search button doubles
 * as a stop button while the worker is busy, and the "no Internet" label follows the cached
 * connection check.
 */
using GalvaNo.Properties;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using AldaVio.Utility;

namespace GalvaNo
{
    public partial class SearchControl : UserControl
    {
        /// <summary>
        /// Owner control; the Home button hands control back to it through SwitchControls.
        /// </summary>
        private NewMasterControl _newMasterControl;
        /// <summary>
        /// Current category and keywords; read when the worker completes, so results always reflect
        /// the selection at completion time rather than at start.
        /// </summary>
        private Selection _selection;
        private AbortableBackgroundWorker _backgroundWorker;
        /// <summary>
        /// Empty until the first fetch completes; an empty list is what makes SearchingTemplates
        /// start a fetch.
        /// </summary>
        private List<Template> _allTemplates;
        /// <summary>
        /// Null until FilterTemplates first runs; ShowSearchingResults treats null like an empty
        /// result.
        /// </summary>
        private List<Template> _filteredTemplates;
        /// <summary>
        /// Written by the worker in DoWork and read on the UI thread in ShowSearchingResults after
        /// the worker completes.
        /// </summary>
        private DataTable _categoryDataTable;
        /// <summary>
        /// Cached result of the last connection test; it stays false until a test succeeds and is
        /// reset to false when the online fetch throws, so a later search retries.
        /// </summary>
        private bool _lastInternetConnectionCheck;

        public SearchControl(NewMasterControl newMasterControl)
        {

            InitializeComponent();
            // The label starts hidden and is only shown after a completed fetch when online search
            // is enabled but no connection was found.
            _lastInternetConnectionCheck = false;
            labelNoInternet.Text = Globals.GetDisplayName(26425, "No Internet connection. Local templates search only.");
            labelNoInternet.Visible = false;
            _newMasterControl = newMasterControl;
            _allTemplates = new List<Template>();

            Globals.FixTextboxBorderStyleIssue(textBoxSearch);
            flowLayoutPanelTemplates.Dock = DockStyle.Fill;

            // The worker is wired up here, before any Selection assignment can trigger a search.
            _backgroundWorker = new AbortableBackgroundWorker();
            _backgroundWorker.DoWork += _backgroundWorker_DoWork;
            _backgroundWorker.RunWorkerCompleted += new RunWorkerCompletedEventHandler(_backgroundWorker_RunWorkerCompleted);

            buttonHome.Font = new Font(SystemFonts.MenuFont.FontFamily, 10, FontStyle.Regular);
            buttonHome.Text = Globals.GetDisplayName(26434, "Home");

            labelCategory.Font = new Font(SystemFonts.MenuFont.FontFamily, 12, FontStyle.Regular);
            labelCategory.Text = Globals.GetDisplayName(26435, "Category");
            // Initial selection is all categories with empty keywords; nothing is searched until
            // Selection is assigned.
            _selection = new Selection(Globals.GetDisplayName(26454, "All Categories"), "");

            AldaVio.Utility.Image.AdjustButtonImageSize(buttonHome, -1);
        }

        public NewMasterControl NewMasterControl
        {
            get { return _newMasterControl; }
        }

        public MyDataGridView GetCategoryDataGridView()
        {
            return dataGridViewCategory;
        }

        public Selection Selection
        {
            get { return _selection; }
            // Assigning the property, even with the same object, is what triggers a search, which
            // is why callers mutate _selection and then assign it back.
            set
            {
                _selection = value;
                textBoxSearch.Text = _selection.Keywords;
                SearchingTemplates();
            }
        }

        public AbortableBackgroundWorker BackgroundWorker
        {
            get { return _backgroundWorker; }
        }

        /// <summary>
        /// Runs on a worker thread; it fills both _allTemplates and _categoryDataTable for the
        /// completion handler.
        /// </summary>
        private void _backgroundWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            _categoryDataTable = GetAllTemplatesAndFillCategories();
        }

        private void _backgroundWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // The worker can finish after the control has been disposed, and touching its child
            // controls then would fail.
            if (IsDisposed)
                return;

            if (e.Cancelled)
                ShowCancelMessage();
            else if (e.Error != null)
            {
                MessageBox.Show(e.Error.Message);
            }
            else
            {
                // Results are shown only on normal completion; cancel and error paths leave the
                // previous template list unbound.
                ShowSearchingResults();
            }
            // Restores the search icon that SearchingTemplates swapped for the stop icon when the
            // fetch started.
            AldaVio.Utility.Image.SetButtonImage(buttonSearch, Resources.search.ToBitmap(), new Size(16, 16));

            // The label reflects the connection state only when online search is enabled;
            // otherwise it keeps its current visibility.
            if (Globals.SearchOnlineTemplates)
            {
                if (!_lastInternetConnectionCheck)
                {
                    labelNoInternet.Visible = true;
                }
                else
                {
                    labelNoInternet.Visible = false;
                }
            }
        }

        private void buttonSearch_Click(object sender, EventArgs e)
        {
            ButtonSearchClicked(textBoxSearch.Text);
        }

        private void textBoxSearch_KeyDown(object sender, KeyEventArgs e)
        {
            // Pressing Enter in the box runs the same search as the button.
            if (e.KeyCode == Keys.Return || e.KeyCode == Keys.Return)
            {
                ButtonSearchClicked(textBoxSearch.Text);
            }
        }

        /// <summary>
        /// While a fetch is running the button acts as stop and the typed keywords are ignored;
        /// otherwise the keywords are stored and the Selection setter is reused to run the search.
        /// </summary>
        private void ButtonSearchClicked(String keywords)
        {
            if (_backgroundWorker.IsBusy)
                _backgroundWorker.Abort();
            else
            {
                _selection.Keywords = keywords;
                Selection = _selection;
            }
        }

        private void buttonHome_MouseEnter(object sender, EventArgs e)
        {
            buttonHome.BackColor = Color.LightBlue;
        }

        private void buttonHome_MouseLeave(object sender, EventArgs e)
        {
            buttonHome.BackColor = Color.Transparent;
        }

        private void buttonHome_Click(object sender, EventArgs e)
        {
            // Passing null to the owner switches away from this search view.
            _newMasterControl.SwitchControls(null);
        }

        /// <summary>
        /// Decides between fetching and filtering the cached list. A fetch happens when nothing has
        /// been loaded yet, or when online search is enabled, the last check found no connection
        /// and a fresh check now finds one; every other case just refilters.
        /// </summary>
        private void SearchingTemplates()
        {
            if (_selection == null)
                return;
            bool shouldSearch = false;

            if (_allTemplates.Count == 0)
            {
                shouldSearch = true;
            }
            else
            {
                // Example: the first fetch ran offline and loaded only featured templates; a later
                // search detects a connection and refetches so online templates are added.
                if (Globals.SearchOnlineTemplates && !_lastInternetConnectionCheck)
                {
                    _lastInternetConnectionCheck = Globals.DetectInternetConnection();
                    if (_lastInternetConnectionCheck)
                        shouldSearch = true;
                }
            }

            if (shouldSearch)
            {
                // The stop icon is set even when the worker is already busy; the running fetch
                // will then show results for the latest _selection when it completes.
                AldaVio.Utility.Image.SetButtonImage(buttonSearch, Resources.stopSearch.ToBitmap(), new Size(16, 16));
                if (!_backgroundWorker.IsBusy)
                {
                    ShowSearchingMessage();
                    _backgroundWorker.RunWorkerAsync();
                }
            }
            else
                ShowSearchingResults();
        }

        /// <summary>
        /// Rebinding the grid raises DataBindingComplete, which reselects the current category row
        /// before the templates are filtered.
        /// </summary>
        private void ShowSearchingResults()
        {
            dataGridViewCategory.DataSource = _categoryDataTable;
            FilterTemplates(_selection);
            if (_filteredTemplates == null || _filteredTemplates.Count == 0)
            {
                ShowNotFoundMessage();
            }
            else
            {
                UpdateFlowLayoutPanelTemplate();

            }
        }

        /// <summary>
        /// Swaps the message area for the template list and makes the category column visible
        /// again.
        /// </summary>
        private void UpdateFlowLayoutPanelTemplate()
        {
            UpdateFlowLayoutPanel(_filteredTemplates);
            richTextBoxSearch.Visible = false;
            pictureBoxDownloading.Visible = false;
            labelCategory.Visible = true;
            dataGridViewCategory.Visible = true;
            flowLayoutPanelTemplates.Visible = true;
        }

        /// <summary>
        /// Hides the results and category grid and shows the progress text and animation.
        /// </summary>
        public void ShowSearchingMessage()
        {
            labelCategory.Visible = false;
            dataGridViewCategory.Visible = false;
            flowLayoutPanelTemplates.Visible = false;

            // SelectionFont set after ResetText applies to the text appended next.
            richTextBoxSearch.ResetText();
            richTextBoxSearch.SelectionFont = new Font(SystemFonts.MenuFont.FontFamily, 10, FontStyle.Bold);
            richTextBoxSearch.AppendText(Globals.GetDisplayName(26429, "SEARCHING PRICE ONLINE TEMPLATES..."));
            richTextBoxSearch.Visible = true;

            pictureBoxDownloading.Image = Resources.downloading;
            pictureBoxDownloading.SizeMode = PictureBoxSizeMode.StretchImage;
            pictureBoxDownloading.Visible = true;

            // Repaints at once so the message appears before the UI thread returns to start the
            // worker.
            panelFlowLayoutPanel.Refresh();
        }

        /// <summary>
        /// Keeps the category grid visible so the user can pick another category, unlike the cancel
        /// message, which hides it.
        /// </summary>
        public void ShowNotFoundMessage()
        {
            labelCategory.Visible = true;
            dataGridViewCategory.Visible = true;
            flowLayoutPanelTemplates.Visible = false;
            pictureBoxDownloading.Visible = false;


            richTextBoxSearch.ResetText();
            String noTemplate = Globals.GetDisplayName(26430, "We couldn't find any PRICE templates that matched");
            // Example: keywords "tax" with an empty category give '... matched "tax"'; with
            // category "Finance" the text becomes '... matched "tax" in category "Finance"'.
            if (_selection.Category.Length == 0)
            {
                noTemplate = noTemplate + " \"" + _selection.Keywords + "\"";
            }
            else
            {
                noTemplate = noTemplate + " \"" + _selection.Keywords + "\" " + Globals.GetDisplayName(26455, "in category") + " \"" + _selection.Category + "\"";
            }

            richTextBoxSearch.SelectionFont = new Font(SystemFonts.MenuFont.FontFamily, 10, FontStyle.Bold);
            richTextBoxSearch.AppendText(noTemplate);
            richTextBoxSearch.AppendText(Environment.NewLine);

            richTextBoxSearch.AppendText(Environment.NewLine);
            richTextBoxSearch.SelectionFont = new Font(SystemFonts.MenuFont.FontFamily, 10, FontStyle.Regular);
            richTextBoxSearch.AppendText(Globals.GetDisplayName(26431, "To broaden your search"));
            richTextBoxSearch.AppendText(Environment.NewLine);
            richTextBoxSearch.AppendText(Environment.NewLine);
            // The indent applies to the two bullet lines appended after it.
            richTextBoxSearch.SelectionIndent = 10;
            richTextBoxSearch.SelectionFont = new Font(SystemFonts.MenuFont.FontFamily, 10, FontStyle.Regular);
            richTextBoxSearch.AppendText("> " + Globals.GetDisplayName(26432, "Try another phrase"));
            richTextBoxSearch.AppendText(Environment.NewLine);
            richTextBoxSearch.SelectionFont = new Font(SystemFonts.MenuFont.FontFamily, 10, FontStyle.Regular);
            richTextBoxSearch.AppendText("> " + Globals.GetDisplayName(26433, "Check your spelling"));

            richTextBoxSearch.Visible = true;

            panelFlowLayoutPanel.Refresh();
        }


        /// <summary>
        /// Shown when the worker reports cancellation; it hides the grid and list since no new data
        /// was produced.
        /// </summary>
        public void ShowCancelMessage()
        {
            labelCategory.Visible = false;
            dataGridViewCategory.Visible = false;
            flowLayoutPanelTemplates.Visible = false;
            pictureBoxDownloading.Visible = false;

            richTextBoxSearch.ResetText();
            String noTemplate = Globals.GetDisplayName(26467, "The search operation is canceled");

            richTextBoxSearch.SelectionFont = new Font(SystemFonts.MenuFont.FontFamily, 10, FontStyle.Bold);
            richTextBoxSearch.AppendText(noTemplate);

            richTextBoxSearch.Visible = true;

            panelFlowLayoutPanel.Refresh();
        }


        /// <summary>
        /// Rebuilds the panel from scratch: existing summary controls are cleared and a new one is
        /// created and wired for each template.
        /// </summary>
        private void UpdateFlowLayoutPanel(List<Template> filteredTemplateList)
        {
            flowLayoutPanelTemplates.Controls.Clear();
            // Pinned flags are refreshed before the list is ordered for display.
            Globals.UpdateTemplatesPinnedInformation(filteredTemplateList);
            foreach (Template template in Globals.GetOrderedTemplateList(filteredTemplateList))
            {
                TemplateSummaryControl templateSummaryControl = new TemplateSummaryControl(template);
                templateSummaryControl.templateDownloadedHandler +=
                    templateSummaryControl_templateDownloadedHandler;
                templateSummaryControl.templateUseLocalHandler +=
                    templateSummaryControl_templateUseLocalHandler;
                templateSummaryControl.templatePinnedHandler +=
                    templateSummaryControl_templatePinnedHandler;
                templateSummaryControl.templateFlashHandler +=
                    templateSummaryControl_templateFlashHandler;
                templateSummaryControl.controlClicked += templateSummaryControl_controlClicked;
                flowLayoutPanelTemplates.Controls.Add(templateSummaryControl);
            }
            flowLayoutPanelTemplates.Update();
        }

        /// <summary>
        /// Any click on a summary control recolours all controls in the panel so that only the
        /// current state is highlighted.
        /// </summary>
        private void templateSummaryControl_controlClicked(object sender, EventArgs e)
        {
            Globals.UpdateTemplateSummaryControlsBackgroundColor(flowLayoutPanelTemplates);
        }

        /// <summary>
        /// Runs on the worker thread. Online templates are fetched only when online search is
        /// enabled and a connection is found; they are merged with the featured templates and a
        /// category table with counts is built from the result.
        /// </summary>
        private DataTable GetAllTemplatesAndFillCategories()
        {
            // The online pass filters against this fixed all-categories selection, not the user's,
            // so the user's choice is applied later by FilterTemplates on the cached list.
            Selection wholeSelection = new Selection(Globals.GetDisplayName(26454, "All Categories"), "");
            String templatesIndexFileName = Globals.TemplatesIndexFile + Globals.TemplatesIndexFileExtension;
            // The downloaded index is written to the system temp folder under the index file name
            // plus its extension.
            String templatesIndexFile = System.IO.Path.GetTempPath() + templatesIndexFileName;
            String imageCacheFolder = System.IO.Path.Combine(Globals.TemplatesLocation.DownloadTemplatePath, Globals.ImageCacheFolderName);
            List<Template> onlineTemplates = new List<Template>();

            if (Globals.SearchOnlineTemplates)
            {
                if (!_lastInternetConnectionCheck)
                {
                    _lastInternetConnectionCheck = Globals.DetectInternetConnection();
                }
                if (_lastInternetConnectionCheck)
                {
                    try
                    {
                        // When the index file is downloaded its entries are parsed; otherwise the
                        // list comes from TemplatesEngine.ListTemplate.
                        if (Globals.CloudDrive.GetFile(templatesIndexFileName, templatesIndexFile))
                        {
                            foreach (Template template in TemplatesEngine.GetTemplates(templatesIndexFile, Globals.AppVersion, imageCacheFolder))
                            {
                                if (wholeSelection.Category == Globals.GetDisplayName(26454, "All Categories"))
                                {
                                    if (wholeSelection.Keywords.Length == 0)
                                    {
                                        onlineTemplates.Add(template);
                                    }
                                    else if (Globals.ListContains(template.Keywords.Split(Globals.SPLIT_SEPARATOR).ToList(), wholeSelection.Keywords, StringComparison.OrdinalIgnoreCase))
                                    {
                                        onlineTemplates.Add(template);
                                    }
                                    else if (template.Title.IndexOf(wholeSelection.Keywords, StringComparison.OrdinalIgnoreCase) >= 0)
                                    {
                                        onlineTemplates.Add(template);
                                    }
                                }
                                else if (!String.IsNullOrEmpty(template.Category) && Globals.ListContains(template.Category.ToLower().Split(Globals.SPLIT_SEPARATOR).ToList(), wholeSelection.Category, StringComparison.OrdinalIgnoreCase))
                                {
                                    if (wholeSelection.Keywords.Length == 0)
                                    {
                                        onlineTemplates.Add(template);
                                    }
                                    else if (Globals.ListContains(template.Keywords.Split(Globals.SPLIT_SEPARATOR).ToList(), wholeSelection.Keywords, StringComparison.OrdinalIgnoreCase))
                                    {
                                        onlineTemplates.Add(template);
                                    }
                                    else if (template.Title.IndexOf(wholeSelection.Keywords, StringComparison.OrdinalIgnoreCase) >= 0)
                                    {
                                        onlineTemplates.Add(template);
                                    }
                                }
                            }
                        }
                        else
                        {
                            onlineTemplates = TemplatesEngine.ListTemplate(wholeSelection);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure in the online part discards partial results and marks the
                        // connection as down, so the next search retries the online fetch.
                        MessageBox.Show(ex.Message);
                        onlineTemplates.Clear();
                        _lastInternetConnectionCheck = false;
                    }
                }
            }
            var blankProjectName = Globals.GetDisplayName(25021, "Blank Project");
            // Featured templates titled as the blank project are left out of the searchable list.
            _allTemplates = GenereateAllTemplates(onlineTemplates, Globals.FeaturedTemplates.Where(item => item.Title != blankProjectName).ToList<Template>());

            DataTable dataTable = new DataTable();
            dataTable.Columns.Add("Name", typeof(string));
            dataTable.Columns.Add("Count", typeof(int));
            // One row per category with its count, in the order GetOrderedCategories returns.
            foreach (var kvp in Globals.GetOrderedCategories(_allTemplates))
            {
                var count = Convert.ToInt32(kvp.Value);
                dataTable.Rows.Add(kvp.Key, count);
            }
            // An "All Categories" row holding the total is inserted at index 0. Example: 5
            // templates in two categories give three rows, the first being ("All Categories", 5).
            DataRow firstRow = dataTable.NewRow();
            firstRow["Name"] = Globals.GetDisplayName(26454, "All Categories");
            firstRow["Count"] = _allTemplates.Count;
            dataTable.Rows.InsertAt(firstRow, 0);

            return dataTable;
        }

        /// <summary>
        /// Local templates come first; an online template is added only if no local one has the
        /// same title and version. Example: local A v1, B v2 and online A v1, A v2, C v1 give A v1,
        /// B v2, A v2, C v1.
        /// </summary>
        private List<Template> GenereateAllTemplates(List<Template> onlineTemplates, List<Template> localTemplates)
        {
            List<Template> allTemplates = new List<Template>();
            allTemplates.AddRange(localTemplates);
            foreach (var onlineTemplate in onlineTemplates)
            {
                var match = localTemplates.FirstOrDefault(item => item.Title == onlineTemplate.Title && item.Version == onlineTemplate.Version);
                if (match == null)
                    allTemplates.Add(onlineTemplate);
            }
            return allTemplates;
        }

        /// <summary>
        /// Sets _filteredTemplates from _allTemplates; a null selection leaves the previous result
        /// in place.
        /// </summary>
        public void FilterTemplates(Selection selection)
        {
            if (selection == null)
                return;

            if (selection.Category == Globals.GetDisplayName(26454, "All Categories"))
            {
                if (selection.Keywords.Length == 0)
                {
                    // All categories with no keywords copies the full list so later changes to
                    // _filteredTemplates leave _allTemplates untouched.
                    _filteredTemplates = new List<Template>(_allTemplates);
                }
                else
                {
                    // Keywords match as a case-insensitive substring of either the template's
                    // keyword string or its title; for example "inv" matches the title "Invoice".
                    _filteredTemplates = _allTemplates.Where(template =>
                       template.Keywords.IndexOf(selection.Keywords, StringComparison.OrdinalIgnoreCase) >= 0 ||
                       template.Title.IndexOf(selection.Keywords, StringComparison.OrdinalIgnoreCase) >= 0).ToList();
                }
            }
            else
            {
                if (selection.Keywords.Length == 0)
                {
                    // A category must equal one of the template's separator-split categories,
                    // ignoring case; partial category names do not match.
                    _filteredTemplates = _allTemplates.Where(template =>
                        template.Category.Split(Globals.SPLIT_SEPARATOR).ToList().Contains(selection.Category, StringComparer.OrdinalIgnoreCase)
                        ).ToList();
                }
                else
                {
                    _filteredTemplates = _allTemplates.Where(template =>
                        template.Category.Split(Globals.SPLIT_SEPARATOR).ToList().Contains(selection.Category, StringComparer.OrdinalIgnoreCase) &&
                        (template.Keywords.IndexOf(selection.Keywords, StringComparison.OrdinalIgnoreCase) >= 0
                        || template.Title.IndexOf(selection.Keywords, StringComparison.OrdinalIgnoreCase) >= 0)).ToList();
                }
            }
        }

        void templateSummaryControl_templateUseLocalHandler(object sender, Globals.TemplateEventArgs e)
        {
            // The template is sent back through DotNetMessage to be used from its local copy.
            DotNetMessage.SendMessageBack(DotNetMessage.DOTNETMESSAGE_NEW_USELOCAL, 0, e.Template);
        }

        private void templateSummaryControl_templateDownloadedHandler(object sender, Globals.TemplateEventArgs e)
        {
            // A null template is treated as a failed download and shows the no-Internet label
            // instead of sending a message.
            if (e.Template != null)
            {
                labelNoInternet.Visible = false;
                DotNetMessage.SendMessageBack(DotNetMessage.DOTNETMESSAGE_NEW_USEDOWNLOADED, 0, e.Template);
            }
            else
            {
                labelNoInternet.Visible = true;
            }
        }

        private void templateSummaryControl_templatePinnedHandler(object sender, Globals.TemplateEventArgs e)
        {
            // Rebuilding the panel refreshes pinned flags and reorders the controls after a pin
            // changes.
            UpdateFlowLayoutPanel(_filteredTemplates);
        }

        private void templateSummaryControl_templateFlashHandler(object sender, Globals.TemplateEventArgs e)
        {
            Globals.FlashTemplateBackGround(flowLayoutPanelTemplates, e.Template.Name);
        }

        /// <summary>
        /// Only left clicks on data rows count; the header row has index -1.
        /// </summary>
        public void dataGridViewCategory_CellMouseUp(object sender, DataGridViewCellMouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left && e.RowIndex >= 0)
            {
                var category = dataGridViewCategory.Rows[e.RowIndex].Cells["Name"].Value.ToString();
                var keywords = textBoxSearch.Text;

                // Rows other than the current selection's category lose their highlight and
                // selection before the clicked row is selected.
                foreach (DataGridViewRow row in dataGridViewCategory.Rows)
                {
                    if (row.Cells["Name"].Value.ToString() != _selection.Category)
                    {
                        row.DefaultCellStyle.BackColor = SystemColors.Window;
                        row.Selected = false;
                    }
                }
                dataGridViewCategory.Rows[e.RowIndex].Selected = true;
                // A new search runs only when the category or the text box keywords differ from
                // the stored selection, so clicking the active category again does nothing.
                if (_selection.Category != category || _selection.Keywords != keywords)
                {
                    _selection.Category = category;
                    _selection.Keywords = keywords;
                    Selection = _selection;
                }
            }
        }


        private void dataGridViewCategory_CellMouseEnter(object sender, DataGridViewCellEventArgs e)
        {
            if (e.RowIndex >= 0 && e.ColumnIndex >= 0)
            {
                // Hover colouring skips the selected category's row so its style is not
                // overwritten.
                if (dataGridViewCategory.Rows[e.RowIndex].Cells["Name"].Value.ToString() != _selection.Category)
                    dataGridViewCategory.Rows[e.RowIndex].DefaultCellStyle.BackColor = Color.LightSkyBlue;
            }
        }

        private void dataGridViewCategory_CellMouseLeave(object sender, DataGridViewCellEventArgs e)
        {
            if (e.RowIndex >= 0 && e.ColumnIndex >= 0)
            {
                // Mirrors the enter handler, restoring the default colour on every row except the
                // selected category.
                if (dataGridViewCategory.Rows[e.RowIndex].Cells["Name"].Value.ToString() != _selection.Category)
                    dataGridViewCategory.Rows[e.RowIndex].DefaultCellStyle.BackColor = SystemColors.Window;
            }
        }

        /// <summary>
        /// Lets the owner forward an Enter key press into the same search path as the button.
        /// </summary>
        public void EnterKeyPressed()
        {
            ButtonSearchClicked(textBoxSearch.Text);
        }

        /// <summary>
        /// Runs after each rebind of the category table.
        /// </summary>
        private void dataGridViewCategory_DataBindingComplete(object sender, DataGridViewBindingCompleteEventArgs e)
        {
            dataGridViewCategory.Columns["Count"].DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight;
            foreach (DataGridViewRow row in dataGridViewCategory.Rows)
            {
                // Selects the first row whose name occurs in the selection's category, ignoring
                // case; for "All Categories" that is row 0, the total row.
                if (_selection.Category.IndexOf(row.Cells["Name"].Value.ToString(), StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    row.Selected = true;
                    break;
                }
            }

        }
    }
}
