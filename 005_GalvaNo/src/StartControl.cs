/*
 * Builds the start page's template browser: it scans template folders, reads each template
 * package's metadata and thumbnail, and shows the results as one tile per template under a
 * FEATURED or PERSONAL tab. Initialize fills the shared Globals.FeaturedTemplates and
 * Globals.PersonalTemplates lists before the tiles are drawn from them. Setting TemplateEnum
 * redraws the tiles for the chosen list. Searches made with the search box, the magnifying glass
 * or a suggested-search link become a Selection. That Selection goes to whichever master control
 * was passed to the constructor. Tile events are either sent back as messages or trigger a redraw.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using AldaVio.Utility;

namespace GalvaNo
{
    public partial class StartControl : UserControl
    {
        #region Properties

        /// <summary>
        /// Starts at the enum type's default value, so the first real change of TemplateEnum is
        /// what triggers a redraw through the setter.
        /// </summary>
        Globals.TEMPLATES_TYPE _templateEnum = new Globals.TEMPLATES_TYPE();
        public Globals.TEMPLATES_TYPE TemplateEnum
        {
            get
            {
                return _templateEnum;
            }
            set
            {
                // Assigning the current value again does nothing, so a redraw is never repeated
                // for the same tab.
                if (_templateEnum != value)
                {
                    _templateEnum = value;
                    FillFlowLayoutPanelTemplates();
                }
            }
        }
        /// <summary>
        /// These flags record which tab is selected, so the hover handlers leave the selected tab's
        /// blue text alone.
        /// </summary>
        public bool ButtonFeaturedClicked { get; set; }
        public bool ButtonPersonalClicked { get; set; }

        #endregion

        #region Constructors
        /// <summary>
        /// Only one of these two owners is set, depending on the constructor used; SearchClicked
        /// picks its route by checking which one is not null.
        /// </summary>
        private NewMasterControl _newMasterControl = null;
        private StartMasterControl _startMasterControl = null;
        public StartControl(NewMasterControl newMasterControl)
        {
            InitializeComponent();
            _newMasterControl = newMasterControl;
            Initialize();
        }

        public StartControl(StartMasterControl startMasterControl)
        {
            InitializeComponent();
            _startMasterControl = startMasterControl;
            Initialize();
        }

        /// <summary>
        /// Order matters: the template lists must be filled before FillFlowLayoutPanelTemplates
        /// reads them from Globals, and SetControlValues puts the grey placeholder into the search
        /// box before any focus handling runs.
        /// </summary>
        public void Initialize()
        {
            SetControlValues();
            FillTemplates();
            FillFlowLayoutPanelTemplates();
            FillSuggestSeachButtons();
            EnableDisableControls();
        }

        private void SetControlValues()
        {
            // Replaces the designer's Arial font with the system menu font family at size 10.
            textBoxSearch.Font = new Font(System.Drawing.SystemFonts.MenuFont.FontFamily, 10);
            textBoxSearch.Text = Globals.GetDisplayName(26424, "Click magnifying glass to show all or search for specific templates");
            textBoxSearch.ForeColor = Color.Gray;
            // Focus handlers are wired here rather than in the designer; they swap the placeholder
            // text in and out.
            textBoxSearch.GotFocus += new EventHandler(textBoxSearch_GotFocus);
            textBoxSearch.LostFocus += new EventHandler(textBoxSearch_LostFocus);
            buttonFeatured.Text = Globals.GetDisplayName(26426, "FEATURED");
            buttonPersonal.Text = Globals.GetDisplayName(26427, "PERSONAL");
            AldaVio.Utility.Image.AdjustButtonImageSize(buttonSearch, -1);
        }

        private void textBoxSearch_GotFocus(object sender, EventArgs e)
        {
            RemovePlaceHolderString();
        }

        private void textBoxSearch_LostFocus(object sender, EventArgs e)
        {
            SetPlaceHolderString();
        }

        /// <summary>
        /// Restores the grey placeholder only when the box is empty, so text the user typed
        /// survives losing focus.
        /// </summary>
        private void SetPlaceHolderString()
        {
            if (textBoxSearch.Text == "")
            {
                textBoxSearch.Text = Globals.GetDisplayName(26424, "Click magnifying glass to show all or search for specific templates");
                textBoxSearch.ForeColor = Color.Gray;
            }
        }

        private void RemovePlaceHolderString()
        {
            // Compares against the same localized string used to set the placeholder, so if a user
            // typed exactly that sentence it is also cleared on focus.
            if (textBoxSearch.Text == Globals.GetDisplayName(26424, "Click magnifying glass to show all or search for specific templates"))
            {
                textBoxSearch.Text = "";
                textBoxSearch.ForeColor = SystemColors.WindowText;
            }
        }
        #endregion

        #region Methods

        private void FillTemplates()
        {
            FillFeaturedTemplates();
            FillPersonalTemplates();
        }

        /// <summary>
        /// The featured list is rebuilt from scratch each time, with the synthetic blank project
        /// always at index 0, ahead of any scanned files.
        /// </summary>
        private void FillFeaturedTemplates()
        {
            Globals.FeaturedTemplates.Clear();
            //1.Blank template
            Template blankTemplate = new Template();
            // The blank entry has no LocalPath or package; only its type, name and title are set,
            // and the title copies the name.
            blankTemplate.Type = Globals.TEMPLATE_TYPE.BLANK;
            blankTemplate.Name = Globals.GetDisplayName(25021, "Blank Project");
            blankTemplate.Title = blankTemplate.Name;
            Globals.FeaturedTemplates.Add(blankTemplate);

            //2.GetList
            Globals.FeaturedTemplates.AddRange(GetTemplateList(Globals.TemplatesLocation.FeaturedTemplateLocation));
        }

        private void FillPersonalTemplates()
        {
            // The shared list is emptied and then the variable is pointed at a new list, so code
            // still holding the old list object sees it empty.
            Globals.PersonalTemplates.Clear();
            Globals.PersonalTemplates = GetTemplateList(Globals.TemplatesLocation.PersonalTemplateLocation);
        }

        /// <summary>
        /// Scans each existing folder recursively for files with the template extension and turns
        /// each readable package into a Template. Folders that do not exist are skipped silently. A
        /// file that fails at any step is logged and left out, and the remaining files are still
        /// processed.
        /// </summary>
        private List<Template> GetTemplateList(List<string> templatePathList)
        {
            List<Template> templates = new List<Template>();
            foreach (string templatePath in templatePathList)
            {
                if (Directory.Exists(templatePath))
                {
                    foreach (string templateFile in Directory.GetFiles(templatePath, "*" + Globals.TemplateExtension, SearchOption.AllDirectories))
                    {
                        Template template = new Template();
                        template.LocalPath = templateFile;
                        // The file path alone decides whether the template counts as downloaded or
                        // user-created.
                        if (Globals.TemplatesLocation.IsDownloadedTemplate(template.LocalPath))
                        {
                            template.Type = Globals.TEMPLATE_TYPE.DOWNLOADED;
                        }
                        else
                        {
                            template.Type = Globals.TEMPLATE_TYPE.USERCREATE;
                        }

                        try
                        {
                            FileInfo fileInfo = new FileInfo(templateFile);
                            // Size and LastUsedTime come from the file system, not from the
                            // package contents.
                            template.Size = Globals.GetFileSize(fileInfo.Length);
                            template.LastUsedTime = fileInfo.LastWriteTime;

                            //Get template info from the template file
                            //Open the template file
                            using (FileStream fileStream = new FileStream(templateFile, FileMode.Open, FileAccess.Read))
                            {
                                // The template is read as a zip package that holds core and app
                                // property parts plus an optional thumbnail.
                                using (ZipArchive zipArchive = new ZipArchive(fileStream, ZipArchiveMode.Read))
                                {
                                    // Each part is looked up first with a forward slash and then
                                    // with a backslash, because the archive may store entry names
                                    // with either separator.
                                    string docPropsCoreEntryName = Globals.DocProps + "/" + Globals.CoreXML;
                                    ZipArchiveEntry coreEntry = zipArchive.GetEntry(docPropsCoreEntryName);
                                    if (coreEntry == null)
                                    {
                                        docPropsCoreEntryName = Globals.DocProps + "\\" + Globals.CoreXML;
                                        coreEntry = zipArchive.GetEntry(docPropsCoreEntryName);
                                        if (coreEntry == null)
                                        {
                                            // Missing core or app parts are reported by throwing,
                                            // so the catch below logs the file and it is not
                                            // added.
                                            throw new Exception("Can't get CoreEntry");
                                        }
                                    }

                                    string docPropsAppEntryName = Globals.DocProps + "/" + Globals.AppXML;
                                    ZipArchiveEntry appEntry = zipArchive.GetEntry(docPropsAppEntryName);
                                    if (appEntry == null)
                                    {
                                        docPropsAppEntryName = Globals.DocProps + "\\" + Globals.AppXML;
                                        appEntry = zipArchive.GetEntry(docPropsAppEntryName);
                                        if (appEntry == null)
                                        {
                                            throw new Exception("Can't get AppEntry");
                                        }
                                    }

                                    string docPropsThumbnailEntryName = Globals.DocProps + "/" + Globals.ImageFileName + Globals.ImageExtension;
                                    ZipArchiveEntry thumbnailEntry = zipArchive.GetEntry(docPropsThumbnailEntryName);
                                    // The thumbnail is optional; a null entry here leads to the
                                    // default image resource below.
                                    if (thumbnailEntry == null) //Template before version 12
                                    {
                                        docPropsThumbnailEntryName = Globals.DocProps + "\\" + Globals.ImageFileName + Globals.ImageExtension;
                                        thumbnailEntry = zipArchive.GetEntry(docPropsThumbnailEntryName);
                                    }

                                    //Read the entries
                                    Stream coreEntryStream = coreEntry.Open();
                                    // Any parse failure inside the two readers, such as a missing
                                    // root element or a non-numeric revision, also ends in the
                                    // catch and skips the file.
                                    using (XmlReader xmlReader = XmlReader.Create(coreEntryStream))
                                    {
                                        ReadTemplateCoreInfo(xmlReader, template, Path.GetFileNameWithoutExtension(templateFile));
                                    }

                                    Stream appEntryStream = appEntry.Open();
                                    using (XmlTextReader xmlReader = new XmlTextReader(appEntryStream))
                                    {
                                        // With namespace processing off, element names are matched
                                        // as written, so the plain XPath names in
                                        // ReadTemplateAppInfo work even if the part declares a
                                        // default namespace; a null resolver stops any external
                                        // resources from being fetched.
                                        xmlReader.Namespaces = false;
                                        xmlReader.XmlResolver = null;
                                        ReadTemplateAppInfo(xmlReader, template);
                                    }

                                    //Image
                                    if (thumbnailEntry == null)
                                    {
                                        template.Image = GalvaNo.Properties.Resources.defaultTemplate;
                                    }
                                    else
                                    {
                                        Stream thumbnailEntryStream = thumbnailEntry.Open();
                                        // The thumbnail is copied into a MemoryStream that is left
                                        // open, because a GDI+ image made with Image.FromStream
                                        // needs its stream for as long as the image lives, while
                                        // the zip entry stream closes with the archive.
                                        MemoryStream thumbnailMemoryStream = new MemoryStream();
                                        thumbnailEntryStream.CopyTo(thumbnailMemoryStream);
                                        thumbnailEntryStream.Dispose();
                                        thumbnailMemoryStream.Position = 0;
                                        template.Image = System.Drawing.Image.FromStream(thumbnailMemoryStream);
                                    }

                                    // The first file seen with a given Title and Version wins and
                                    // later duplicates are dropped. The order follows the path
                                    // list and then the order in which files are enumerated. For
                                    // example, a downloaded and a user-created copy that both have
                                    // Title "Radar" and version 3 produce a single tile.
                                    if (templates.FirstOrDefault(item => item.Title == template.Title && item.Version == template.Version) == null) //Do not have both downloaded and Studio templates: now is downloaded template but before could be studio
                                    {
                                        templates.Add(template);
                                    }
                                }
                            }

                        }
                        catch (Exception e)
                        {
                            // The log is written with WriteAllText, so each failure replaces the
                            // file's content and templates.log holds only the most recent failure
                            // message.
                            string logFilePath = Globals.GetAppDataPath();
                            string errorMsg = DateTime.Now.ToString() + Environment.NewLine;
                            errorMsg += "Can not open file: " + templateFile + Environment.NewLine;
                            errorMsg += "Reason: " + e.Message;
                            File.WriteAllText(Path.Combine(logFilePath, "templates.log"), errorMsg);
                        }
                    }
                }

            }

            return templates;
        }

        /// <summary>
        /// Fills the descriptive fields from the package's core properties part, using namespace
        /// prefixes mapped to the standard Dublin Core and package core-properties URIs.
        /// </summary>
        private void ReadTemplateCoreInfo(XmlReader xmlReader, Template template, string fileName)
        {
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.Load(xmlReader);

            XmlNamespaceManager XmlNamespaceManager = new XmlNamespaceManager(xmlDoc.NameTable);
            XmlNamespaceManager.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance");
            XmlNamespaceManager.AddNamespace("dcmitype", "http://purl.org/dc/dcmitype/");
            XmlNamespaceManager.AddNamespace("dcterms", "http://purl.org/dc/terms/");
            XmlNamespaceManager.AddNamespace("dc", "http://purl.org/dc/elements/1.1/");
            XmlNamespaceManager.AddNamespace("cp", "http://schemas.openxmlformats.org/package/2006/metadata/core-properties");

            // If the root element is absent this is null, and the first SelectSingleNode below
            // throws; GetTemplateList then catches it and skips the file.
            XmlNode nodeCoreProperties = xmlDoc.SelectSingleNode("cp:coreProperties", XmlNamespaceManager);
            //Title(fileName)
            template.Name = fileName.Trim();
            // Name always comes from the trimmed file name, whatever the title says, and Value
            // rebuilds the file name by adding the extension back.
            template.Value = template.Name + Globals.TemplateExtension;
            //Title
            XmlNode nodeTitle = nodeCoreProperties.SelectSingleNode("dc:title", XmlNamespaceManager);
            if (nodeTitle != null)
            {
                template.Title = nodeTitle.InnerText;
            }
            else
            {
                // Missing fields fall back in different ways: Title uses the file-based name,
                // Category and Description use the Globals defaults, and Subject, Author and
                // Keywords keep whatever the Template already had.
                template.Title = template.Name;
            }
            //Subject
            XmlNode nodeSubject = nodeCoreProperties.SelectSingleNode("dc:subject", XmlNamespaceManager);
            if (nodeSubject != null)
            {
                template.Subject = nodeSubject.InnerText;
            }
            //Creator
            XmlNode nodeCreator = nodeCoreProperties.SelectSingleNode("dc:creator", XmlNamespaceManager);
            if (nodeCreator != null)
            {
                template.Author = nodeCreator.InnerText;
            }
            //Category
            XmlNode nodeCategory = nodeCoreProperties.SelectSingleNode("cp:category", XmlNamespaceManager);
            if (nodeCategory != null)
            {
                template.Category = nodeCategory.InnerText;
            }
            else
            {
                template.Category = Globals.UnCategorized;
            }
            //Keywords
            XmlNode nodeKeywords = nodeCoreProperties.SelectSingleNode("cp:keywords", XmlNamespaceManager);
            if (nodeKeywords != null)
            {
                template.Keywords = nodeKeywords.InnerText;
            }

            //Description
            XmlNode nodeDescription = nodeCoreProperties.SelectSingleNode("dc:description", XmlNamespaceManager);
            if (nodeDescription != null)
            {
                template.Description = nodeDescription.InnerText;
            }
            else
            {
                template.Description = Globals.DefaultDescription;
            }

            //Revision
            XmlNode nodeRevision = nodeCoreProperties.SelectSingleNode("cp:revision", XmlNamespaceManager);
            if (nodeRevision != null)
            {
                // The revision is parsed with the invariant culture; text that is not an integer
                // throws a FormatException and the file is skipped. With no revision node, Version
                // keeps its default, which also feeds the Title plus Version duplicate check.
                template.Version = Convert.ToInt32(nodeRevision.InnerText, CultureInfo.InvariantCulture);
            }
        }

        /// <summary>
        /// Reads the Manager and Company values from the app properties part and trims both. A
        /// missing Properties root makes nodeProperties null, so the next call throws and the file
        /// is skipped.
        /// </summary>
        private static void ReadTemplateAppInfo(XmlReader xmlReader, Template template)
        {
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.Load(xmlReader);

            XmlNode nodeProperties = xmlDoc.SelectSingleNode("Properties");
            XmlNode nodeManager = nodeProperties.SelectSingleNode("Manager");
            if (nodeManager != null)
            {
                template.Manager = nodeManager.InnerText.Trim();
            }
            XmlNode nodeCompany = nodeProperties.SelectSingleNode("Company");
            if (nodeCompany != null)
            {
                template.Company = nodeCompany.InnerText.Trim();
            }
        }

        //For temporary suggest searchs:
        private List<string> GetSuggestSearchCateoryList(List<Template> templates)
        {
            // The templates argument is ignored; the same five category names are returned every
            // time.
            return new List<string>() { "Aircraft", "Unmanned Air Vehicles", "Ships and Maritime", "Electronics", "Surface Vehicles" };
        }
     
         /// <summary>
         /// Rebuilds the suggested-search row: a bold grey label first, then one link-styled button
         /// per category, capped at Globals.MaxSuggestedSeachesNum by Take.
         /// </summary>
         private void FillSuggestSeachButtons()
        {
            flowLayoutPanelSuggestedSearches.Controls.Clear();
            //Suggest searches
            Label label = new Label()
            {
                Text = Globals.GetDisplayName(26423, "Suggested searches:"),
                AutoSize = true,
                Margin = new Padding(3, 7, 3, 3),
                Font = new Font(System.Drawing.SystemFonts.MenuFont.FontFamily, 9, FontStyle.Bold),
                ForeColor = Color.DimGray,
                BackColor = Color.Transparent
            };
            flowLayoutPanelSuggestedSearches.Controls.Add(label);

            foreach (var item in GetSuggestSearchCateoryList(Globals.FeaturedTemplates).Take(Globals.MaxSuggestedSeachesNum))
            {
                Button button = new Button();
                button.Text = item.ToString();
                // Tag holds the same text as the caption; the click handler reads Text, not Tag.
                button.Tag = button.Text;
                button.FlatStyle = FlatStyle.Flat;
                button.FlatAppearance.BorderSize = 0;
                button.AutoSize = true;
                // Transparent hover and press colours make the button look like a link, so only
                // the underline set in button_MouseEnter shows the hover.
                button.FlatAppearance.MouseDownBackColor = Color.Transparent;
                button.FlatAppearance.MouseOverBackColor = Color.Transparent;
                button.MouseEnter += new EventHandler(button_MouseEnter);
                button.MouseLeave += new EventHandler(button_MouseLeave);
                button.Click += new EventHandler(buttonSuggestedSearch_Click);
                button.Font = new Font(System.Drawing.SystemFonts.MenuFont.FontFamily, 9, FontStyle.Bold);
                button.ForeColor = Color.DimGray;
                button.BackColor = Color.Transparent;

                flowLayoutPanelSuggestedSearches.Controls.Add(button);
            }
        }

        private void button_MouseLeave(object sender, EventArgs e)
        {
            Button button = (Button)sender;
            // Builds a new Font from the current one, so the family and size stay and only the
            // underline is removed; bold is kept to match the designer styling.
            button.Font = new Font(button.Font, FontStyle.Bold);
        }

        private void button_MouseEnter(object sender, EventArgs e)
        {
            Button button = (Button)sender;
            button.Font = new Font(button.Font, FontStyle.Bold | FontStyle.Underline);
        }

        private void buttonSuggestedSearch_Click(object sender, EventArgs e)
        {
            Button button = (Button)sender;
            // The button's caption becomes the category, and the search box text becomes the
            // keywords, even when it is still the placeholder; SearchClicked clears that case.
            Selection selection = new Selection(button.Text, textBoxSearch.Text);
            SearchClicked(selection);
        }
        //For temporary suggest searchs-End

        private void RemoveAllButtons()
        {
            // Buttons are gathered first and removed in a second loop, because removing items from
            // Controls while enumerating it would change the collection mid-loop. The label is not
            // a Button, so it stays.
            List<Control> controlsToRemove = new List<Control>();
            foreach (Control item in flowLayoutPanelSuggestedSearches.Controls)
            {
                if (item is Button)
                {
                    controlsToRemove.Add(item);
                }
            }

            foreach (Control item in controlsToRemove)
            {
                flowLayoutPanelSuggestedSearches.Controls.Remove(item);
            }
        }
        private void buttonFeatured_Click(object sender, EventArgs e)
        {
            // Clicking the tab that is already active returns early, so its colours, flags and the
            // selected title are left untouched.
            if (TemplateEnum == Globals.TEMPLATES_TYPE.FEATURED)
            {
                return;
            }

            // Assigning TemplateEnum redraws the tiles through the property setter; the lines
            // after it only update tab colours, hover flags and the shared selection.
            TemplateEnum = Globals.TEMPLATES_TYPE.FEATURED;
            buttonFeatured.ForeColor = Color.Blue;
            ButtonFeaturedClicked = true;
            ButtonPersonalClicked = false;
            buttonPersonal.ForeColor = Color.Black;
            // Clears the shared selected-template title, because the previously selected tile is
            // not in the newly shown list.
            Globals.CurrentlySelectedTemplateTitle = "";
        }

        private void buttonPersonal_Click(object sender, EventArgs e)
        {
            if (TemplateEnum == Globals.TEMPLATES_TYPE.PERSONAL)
            {
                return;
            }

            TemplateEnum = Globals.TEMPLATES_TYPE.PERSONAL;
            buttonPersonal.ForeColor = Color.Blue;
            ButtonPersonalClicked = true;
            ButtonFeaturedClicked = false;
            buttonFeatured.ForeColor = Color.Black;
            Globals.CurrentlySelectedTemplateTitle = "";
        }

        /// <summary>
        /// Rescans only the featured folders after a download, then redraws whichever tab is
        /// active; the personal list is not reloaded here.
        /// </summary>
        public void TemplateDownloaded()
        {
            FillFeaturedTemplates();
            FillFlowLayoutPanelTemplates();
        }
        private void FillFlowLayoutPanelTemplates()
        {
            flowLayoutPanelTemplates.Controls.Clear();
            // Any TemplateEnum value other than FEATURED shows the personal list.
            if (TemplateEnum == Globals.TEMPLATES_TYPE.FEATURED)
            {
                UpdateFlowLayoutPanel(Globals.FeaturedTemplates);
            }
            else
            {
                UpdateFlowLayoutPanel(Globals.PersonalTemplates);
            }
        }
        private void buttonSearch_Click(object sender, EventArgs e)
        {
            // The magnifying glass searches across all categories with whatever is in the box; the
            // placeholder text is dropped later in SearchClicked.
            Selection selection = new Selection(Globals.GetDisplayName(26454, "All Categories"), textBoxSearch.Text);
            SearchClicked(selection);
        }

        private void SearchClicked(Selection selection)
        {
            if (selection == null)
            {
                return;
            }
            // The search box still shows the placeholder sentence, so it is treated as no
            // keywords. For example, clicking the magnifying glass without typing sends "All
            // Categories" with empty keywords, meaning show everything.
            if (selection.Keywords == Globals.GetDisplayName(26424, "Click magnifying glass to show all or search for specific templates"))
            {
                selection.Keywords = "";
            }
            // The wait cursor is shown while the synchronous switch runs and reset at the end; if
            // neither owner is set, nothing happens except the cursor change.
            this.Cursor = Cursors.WaitCursor;
            
            if (_newMasterControl != null)
            {
                _newMasterControl.SwitchControls(selection);
            }
            else if (_startMasterControl != null)
            {
                // When hosted by the start master control, the app first switches to the file
                // control's NEW view. It then walks down to that view's NewMasterControl to hand
                // over the selection, and the step is skipped if either lookup returns null.
                _startMasterControl.MasterControl.MasterControlChanged(typeof(FileMasterControl), Globals.FILECONTROL_TYPE.NEW);
                var fileMasterControl = _startMasterControl.MasterControl.GetFileMasterControl();
                if (fileMasterControl != null)
                {
                    var newMasterControl = fileMasterControl.GetNewMasterControl();
                    if (newMasterControl != null)
                    {
                        newMasterControl.SwitchControls(selection);
                    }
                }
            }
            
            this.Cursor = Cursors.Default;
        }


        /// <summary>
        /// Public so callers can show any subset, such as search results. Pinned flags are
        /// refreshed before Globals.GetOrderedTemplateList decides the order, so pinned templates
        /// are placed by their current state.
        /// </summary>
        public void UpdateFlowLayoutPanel(List<Template> filteredTemplates)
        {
            flowLayoutPanelTemplates.Controls.Clear();
            Globals.UpdateTemplatesPinnedInformation(filteredTemplates);
            foreach (Template template in Globals.GetOrderedTemplateList(filteredTemplates))
            {
                TemplateSummaryControl templateSummaryControl = new TemplateSummaryControl(template);
                // Every tile gets the same five handlers, so this control reacts to downloads,
                // local use, pin changes, flashing and selection clicks on any tile.
                templateSummaryControl.templateDownloadedHandler += templateSummaryControl_templateDownloadedHandler;
                templateSummaryControl.templateUseLocalHandler += templateSummaryControl_templateUseLocalHandler;
                templateSummaryControl.templatePinnedHandler += templateSummaryControl_templatePinnedHandler;
                templateSummaryControl.templateFlashHandler += templateSummaryControl_templateFlashHandler;
                templateSummaryControl.controlClicked += templateSummaryControl_controlClicked;

                flowLayoutPanelTemplates.Controls.Add(templateSummaryControl);
            }
            // Update forces an immediate repaint of the rebuilt panel rather than waiting for the
            // next paint cycle.
            flowLayoutPanelTemplates.Update();
        }

        private void templateSummaryControl_controlClicked(object sender, EventArgs e)
        {
            // After any tile is clicked, all tiles in the panel get their background recoloured,
            // so only the current selection stands out.
            Globals.UpdateTemplateSummaryControlsBackgroundColor(flowLayoutPanelTemplates);
        }

        private void templateSummaryControl_templateUseLocalHandler(object sender, Globals.TemplateEventArgs e)
        {
            // Local use and download are not handled here; the chosen template is sent back
            // through DotNetMessage with its own message code.
            DotNetMessage.SendMessageBack(DotNetMessage.DOTNETMESSAGE_NEW_USELOCAL, 0, e.Template);
        }

        private void templateSummaryControl_templateDownloadedHandler(object sender, Globals.TemplateEventArgs e)
        {
            DotNetMessage.SendMessageBack(DotNetMessage.DOTNETMESSAGE_NEW_USEDOWNLOADED, 0, e.Template);
        }

        private void templateSummaryControl_templatePinnedHandler(object sender, Globals.TemplateEventArgs e)
        {
            // A pin change rebuilds the tiles so the ordering reflects the pin. The rebuild uses
            // the whole list of the active tab, so any filtered subset shown earlier through
            // UpdateFlowLayoutPanel is replaced.
            if (TemplateEnum == Globals.TEMPLATES_TYPE.FEATURED)
            {
                UpdateFlowLayoutPanel(Globals.FeaturedTemplates);
            }
            else
            {
                UpdateFlowLayoutPanel(Globals.PersonalTemplates);
            }
        }

        private void templateSummaryControl_templateFlashHandler(object sender, Globals.TemplateEventArgs e)
        {
            // Tiles to flash are found by template name within the panel.
            Globals.FlashTemplateBackGround(flowLayoutPanelTemplates, e.Template.Name);
        }

        private void buttonFeatured_MouseEnter(object sender, EventArgs e)
        {
            // Hover colouring applies only to the tab that is not selected, so the selected tab
            // keeps its blue text while the mouse passes over it.
            if (ButtonFeaturedClicked == false)
            {
                buttonFeatured.ForeColor = Color.DarkTurquoise;
            }
        }

        private void buttonFeatured_MouseLeave(object sender, EventArgs e)
        {
            if (ButtonFeaturedClicked == false)
            {
                buttonFeatured.ForeColor = Color.Black;
            }
        }

        private void buttonPersonal_MouseEnter(object sender, EventArgs e)
        {
            if (ButtonPersonalClicked == false)
            {
                buttonPersonal.ForeColor = Color.DarkTurquoise;
            }
        }

        private void buttonPersonal_MouseLeave(object sender, EventArgs e)
        {
            if (ButtonPersonalClicked == false)
            {
                buttonPersonal.ForeColor = Color.Black;
            }
        }

        /// <summary>
        /// Forces the search area on and the suggested-search row visible each time Initialize
        /// runs.
        /// </summary>
        private void EnableDisableControls()
        {
            panelSearch.Enabled = true;
            flowLayoutPanelSuggestedSearches.Visible = true;
        }



        private void textBoxSearch_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Character 13 is the carriage return sent by the Enter key, so pressing Enter runs
            // the same all-categories search as the magnifying glass.
            if (e.KeyChar == (char)13)
            {
                Selection selection = new Selection(Globals.GetDisplayName(26454, "All Categories"), textBoxSearch.Text);
                SearchClicked(selection);
            }
        }

        /// <summary>
        /// Public entry point for the same Enter-key search, for hosts that catch the key before
        /// the text box does.
        /// </summary>
        public void EnterKeyPressed()
        {
            Selection selection = new Selection(Globals.GetDisplayName(26454, "All Categories"), textBoxSearch.Text);
            SearchClicked(selection);
        }

        private void tableLayoutPanelNewControl_MouseDown(object sender, MouseEventArgs e)
        {
            MouseDownToResetPlaceHolderString();
        }

        private void flowLayoutPanelTemplates_MouseDown(object sender, MouseEventArgs e)
        {
            MouseDownToResetPlaceHolderString();
        }

        /// <summary>
        /// Clicking empty space restores the placeholder if the box is empty and then clears
        /// ActiveControl. The text box loses focus as a result, so the next click into it fires
        /// GotFocus again and removes the placeholder.
        /// </summary>
        public void MouseDownToResetPlaceHolderString()
        {
            SetPlaceHolderString();
            this.ActiveControl = null;
        }


        #endregion
    }

}
