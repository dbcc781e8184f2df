/*
 * Builds the File page in code. A menu column holds Open, New and back buttons, and a page panel
 * shows either the Open page or a NewMasterControl. The Open page is built once in the
 * constructor; the NewMasterControl is created on first use and then kept. Choices go to the
 * native host through DotNetMessage.SendMessageBack. The back arrow and Esc send
 * DOTNETMESSAGE_CANCEL. Opening sends DOTNETMESSAGE_OPEN with the place as param and a place
 * string, connection name or "" as path. _fileControlType and _place record the current page and
 * place, and the Enter and Esc calls and OpenSelected act on them.
 */
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace GalvaNo
{
    /// <summary>
    /// The File page: a blue menu column on the left and the page of the chosen item on the
    /// right. The New and Open items are this control's own pages; the host draws the others.
    /// </summary>
    public class FileMasterControl : UserControl
    {
        /// <summary>
        /// Used only to create the New page.
        /// </summary>
        private readonly MasterControl _masterControl;
        private readonly Panel _panelMenu = new Panel();
        private readonly Panel _panelPage = new Panel();
        private readonly Button _buttonBack = new Button();
        private readonly Button _buttonNew = new Button();
        private readonly Button _buttonOpen = new Button();
        /// <summary>
        /// Null until the New page is first shown. It is kept afterwards, so its state survives
        /// switching to Open and back.
        /// </summary>
        private NewMasterControl _newMasterControl = null;
        /// <summary>
        /// Any value other than NEW or OPEN leaves the page empty with neither menu button
        /// highlighted.
        /// </summary>
        private Globals.FILECONTROL_TYPE _fileControlType = Globals.FILECONTROL_TYPE.UNKNOWN;

        // The Open page: the places on the left, what the chosen place holds on the right.
        private readonly Panel _panelOpen = new Panel();
        private readonly Label _labelPlace = new Label();
        private readonly Button _buttonBrowse = new Button();
        private readonly ListView _listViewOpen = new ListView();
        /// <summary>
        /// Filled by CreateOpenPage and read by ShowPlace for the highlight and the heading. The
        /// indexer in ShowPlace throws for a place without a button, such as UNKNOWN.
        /// </summary>
        private readonly Dictionary<Globals.PLACESWITCH, Button> _placeButtons = new Dictionary<Globals.PLACESWITCH, Button>();
        /// <summary>
        /// Decides in OpenSelected whether a row is browsed or sent to the host. ADDAPLACE never
        /// becomes the current place.
        /// </summary>
        private Globals.PLACESWITCH _place = Globals.PLACESWITCH.UNKNOWN;

        public FileMasterControl(MasterControl masterControl, Globals.FILECONTROL_TYPE fileControlType)
        {
            _masterControl = masterControl;

            _panelMenu.Dock = DockStyle.Left;
            _panelMenu.Width = 150;
            _panelMenu.BackColor = Globals.BlueBackgroudColor;
            // Each button docks to the top after the ones before it, so the column reads back
            // arrow, New, Open from the top down.
            foreach (Button button in new Button[] { _buttonOpen, _buttonNew, _buttonBack })
            {
                button.Dock = DockStyle.Top;
                button.Height = 40;
                button.FlatStyle = FlatStyle.Flat;
                button.FlatAppearance.BorderSize = 0;
                button.FlatAppearance.MouseOverBackColor = Globals.FileControlItemEnterColor;
                button.ForeColor = Color.White;
                button.TextAlign = ContentAlignment.MiddleLeft;
                _panelMenu.Controls.Add(button);
            }
            _buttonBack.Text = "\u2190";
            _buttonBack.Font = new Font(SystemFonts.MenuFont.FontFamily, 16);
            // With a null template, SendMessageBack passes "" as the path.
            _buttonBack.Click += (sender, e) => DotNetMessage.SendMessageBack(DotNetMessage.DOTNETMESSAGE_CANCEL, 0, null);
            _buttonNew.Text = Globals.GetDisplayName(26313, "New");
            _buttonNew.Font = new Font(SystemFonts.MenuFont.FontFamily, 12);
            _buttonNew.Click += (sender, e) => SwitchControl(Globals.FILECONTROL_TYPE.NEW);
            _buttonOpen.Text = "Open";
            _buttonOpen.Font = _buttonNew.Font;
            _buttonOpen.Click += (sender, e) => SwitchControl(Globals.FILECONTROL_TYPE.OPEN);

            _panelPage.Dock = DockStyle.Fill;
            _panelPage.BackColor = Color.White;
            // Docking lays out the last control added first, so the menu takes its 150 pixels on
            // the left before the page fills the rest.
            Controls.Add(_panelPage);
            Controls.Add(_panelMenu);

            // Must come before SwitchControl: showing OPEN adds _panelOpen and calls ShowPlace,
            // which reads _placeButtons, and that dictionary would still be empty.
            CreateOpenPage();
            SwitchControl(fileControlType);
            EnableDisableControls();
        }

        private void CreateOpenPage()
        {
            _panelOpen.Dock = DockStyle.Fill;
            Label labelOpen = new Label() { Text = "Open", Dock = DockStyle.Top, Height = 100, Padding = new Padding(3, 15, 3, 0) };
            labelOpen.Font = new Font(SystemFonts.MenuFont.FontFamily, 28);

            Panel panelPlaces = new Panel() { Dock = DockStyle.Left, Width = 220 };
            // Docked to the top in turn, so the last one added stands first.
            Globals.PLACESWITCH[] places = { Globals.PLACESWITCH.ADDAPLACE, Globals.PLACESWITCH.DATABASE, Globals.PLACESWITCH.COMPUTER, Globals.PLACESWITCH.RECENTPROJECTS };
            // Paired with places by index, so both arrays must keep the same length and order.
            string[] names = { "Add a Place", "Database", "Computer", "Recent Projects" };
            for (int i = 0; i < places.Length; i++)
            {
                // Copied into a local so each click handler captures its own place. A lambda
                // reading places[i] would see i after the loop ends, equal to 4, and index past
                // the array.
                Globals.PLACESWITCH place = places[i];
                Button button = new Button() { Text = names[i], Dock = DockStyle.Top, Height = 40, FlatStyle = FlatStyle.Flat, TextAlign = ContentAlignment.MiddleLeft };
                button.Font = new Font(SystemFonts.MenuFont.FontFamily, 12);
                button.FlatAppearance.BorderSize = 0;
                button.FlatAppearance.MouseOverBackColor = Globals.ItemEnterColor;
                button.Click += (sender, e) => ShowPlace(place);
                panelPlaces.Controls.Add(button);
                // Add throws if a place is listed twice.
                _placeButtons.Add(place, button);
            }

            _labelPlace.Dock = DockStyle.Top;
            _labelPlace.Height = 40;
            _labelPlace.Font = new Font(SystemFonts.MenuFont.FontFamily, 16);
            _buttonBrowse.Dock = DockStyle.Top;
            _buttonBrowse.Height = 34;
            _buttonBrowse.Text = "Browse...";
            _buttonBrowse.FlatStyle = FlatStyle.Flat;
            _buttonBrowse.TextAlign = ContentAlignment.MiddleLeft;
            // An empty InitialDirectory leaves the starting folder to the dialog.
            _buttonBrowse.Click += (sender, e) => Browse("");
            _listViewOpen.Dock = DockStyle.Fill;
            _listViewOpen.View = View.Details;
            _listViewOpen.FullRowSelect = true;
            _listViewOpen.MultiSelect = false;
            // Keeps the chosen row highlighted when focus leaves the list, for example when Enter
            // arrives through the host.
            _listViewOpen.HideSelection = false;
            _listViewOpen.BorderStyle = BorderStyle.None;
            _listViewOpen.HeaderStyle = ColumnHeaderStyle.Nonclickable;
            _listViewOpen.Columns.Add("Name", 220);
            _listViewOpen.Columns.Add("Location", 370);
            // The host hands Enter in through EnterKeyPressed, so only the mouse is caught here.
            _listViewOpen.MouseDoubleClick += (sender, e) => OpenSelected();

            Panel panelItems = new Panel() { Dock = DockStyle.Fill, Padding = new Padding(20, 0, 0, 0) };
            panelItems.Controls.Add(_listViewOpen);
            panelItems.Controls.Add(_buttonBrowse);
            // Reverse docking order again: the label takes the top, Browse goes under it, and the
            // list fills the remainder. On _panelOpen, the title spans the top and the places sit
            // below it on the left.
            panelItems.Controls.Add(_labelPlace);
            _panelOpen.Controls.Add(panelItems);
            _panelOpen.Controls.Add(panelPlaces);
            _panelOpen.Controls.Add(labelOpen);
        }

        public void SwitchControl(Globals.FILECONTROL_TYPE fileControlType)
        {
            _fileControlType = fileControlType;
            // Clear removes the pages without disposing them, so _newMasterControl and _panelOpen
            // can be added again later.
            _panelPage.Controls.Clear();
            _buttonNew.BackColor = fileControlType == Globals.FILECONTROL_TYPE.NEW ? Globals.FileControlItemSelectedColor : Globals.BlueBackgroudColor;
            _buttonOpen.BackColor = fileControlType == Globals.FILECONTROL_TYPE.OPEN ? Globals.FileControlItemSelectedColor : Globals.BlueBackgroudColor;

            if (fileControlType == Globals.FILECONTROL_TYPE.NEW)
            {
                if (_newMasterControl == null)
                {
                    _newMasterControl = new NewMasterControl(_masterControl);
                    _newMasterControl.Dock = DockStyle.Fill;
                }
                _panelPage.Controls.Add(_newMasterControl);
            }
            else if (fileControlType == Globals.FILECONTROL_TYPE.OPEN)
            {
                _panelPage.Controls.Add(_panelOpen);
                // Each time the Open page is shown it returns to Recent Projects and reloads the
                // list.
                ShowPlace(Globals.PLACESWITCH.RECENTPROJECTS);
            }
        }

        /// <summary>
        /// Lists what the place holds: the recent projects, the folders they lie in, or the
        /// database connections. Adding a place is the host's: it is told at once.
        /// </summary>
        private void ShowPlace(Globals.PLACESWITCH place)
        {
            // Neither the highlight nor _place changes; the host gets param ADDAPLACE and an empty
            // path.
            if (place == Globals.PLACESWITCH.ADDAPLACE)
            {
                DotNetMessage.SendMessageBack(DotNetMessage.DOTNETMESSAGE_OPEN, (int)place, "", null);
                return;
            }
            _place = place;
            foreach (KeyValuePair<Globals.PLACESWITCH, Button> placeButton in _placeButtons)
            {
                placeButton.Value.BackColor = placeButton.Key == place ? Globals.ItemSelectedColor : Color.White;
            }
            _labelPlace.Text = _placeButtons[place].Text;
            // Browse is shown only for Computer, whose rows are folders to browse from.
            _buttonBrowse.Visible = place == Globals.PLACESWITCH.COMPUTER;
            _listViewOpen.Items.Clear();

            // Each row's Tag and first column hold the connection name, which OpenSelected sends
            // as the path.
            if (place == Globals.PLACESWITCH.DATABASE)
            {
                foreach (string connectionName in Globals.GetConnectionNameList())
                {
                    _listViewOpen.Items.Add(new ListViewItem(new string[] { connectionName, "" }) { Tag = connectionName });
                }
                return;
            }
            // Folders already listed are compared as exact strings. For example, two recent
            // projects in the same folder give one row, placed where that folder first appears.
            List<string> folders = new List<string>();
            foreach (string path in Globals.GetRecentProjects())
            {
                string folder = Path.GetDirectoryName(path);
                if (place == Globals.PLACESWITCH.RECENTPROJECTS)
                {
                    // The Tag holds the computer place string that the host receives, not the bare
                    // path.
                    _listViewOpen.Items.Add(new ListViewItem(new string[] { Path.GetFileNameWithoutExtension(path), Globals.GenerateDisplayPath(path, Globals.PLACE_TYPE.COMPUTER) }) { Tag = Globals.ConstructComputerPlaceString(path) });
                }
                else if (!folders.Contains(folder))
                {
                    folders.Add(folder);
                    // The Tag holds the folder itself, so OpenSelected starts the file dialog
                    // there.
                    _listViewOpen.Items.Add(new ListViewItem(new string[] { Path.GetFileName(folder), folder }) { Tag = folder });
                }
            }
        }

        /// <summary>
        /// A recent project or a connection goes back to the host; a folder is browsed for a
        /// project.
        /// </summary>
        private void OpenSelected()
        {
            // With nothing selected, Enter or a double-click does nothing.
            if (_listViewOpen.SelectedItems.Count == 0)
            {
                return;
            }
            // Every row added by ShowPlace has a string Tag.
            string value = (string)_listViewOpen.SelectedItems[0].Tag;
            if (_place == Globals.PLACESWITCH.COMPUTER)
            {
                // For Computer, a row only gives the starting folder; the project the user picks
                // is what gets sent.
                Browse(value);
            }
            else
            {
                DotNetMessage.SendMessageBack(DotNetMessage.DOTNETMESSAGE_OPEN, (int)_place, value, null);
            }
        }

        private void Browse(string folder)
        {
            using (OpenFileDialog dialog = new OpenFileDialog())
            {
                // The extension is used both in the label and as the pattern, so only project
                // files are listed.
                dialog.Filter = "Projects (*" + Globals.TPPRJExtension + ")|*" + Globals.TPPRJExtension;
                dialog.InitialDirectory = folder;
                // Cancelling the dialog sends nothing to the host.
                if (dialog.ShowDialog(this) == DialogResult.OK)
                {
                    DotNetMessage.SendMessageBack(DotNetMessage.DOTNETMESSAGE_OPEN, (int)Globals.PLACESWITCH.COMPUTER, Globals.ConstructComputerPlaceString(dialog.FileName), null);
                }
            }
        }

        /// <summary>
        /// The back arrow returns to the open project, so it shows only while one is open.
        /// </summary>
        public void EnableDisableControls()
        {
            // This runs only in the constructor and when called, so the visibility follows the
            // project state only as of the last call.
            _buttonBack.Visible = Globals.ProjectState.IsOpened;
        }

        public NewMasterControl GetNewMasterControl()
        {
            // Returns null whenever the New page is not showing, even if it has been created, so
            // key presses go only to the page in view.
            return _fileControlType == Globals.FILECONTROL_TYPE.NEW ? _newMasterControl : null;
        }

        public void EnterKeyPressed()
        {
            if (GetNewMasterControl() != null)
            {
                _newMasterControl.EnterKeyPressed();
            }
            else if (_fileControlType == Globals.FILECONTROL_TYPE.OPEN)
            {
                OpenSelected();
            }
        }

        public void EscKeyPressed()
        {
            if (GetNewMasterControl() != null)
            {
                _newMasterControl.EscKeyPressed();
            }
            else
            {
                // Esc on any page other than New, including Open, goes to the host as a cancel.
                DotNetMessage.SendMessageBack(DotNetMessage.DOTNETMESSAGE_CANCEL, 0, null);
            }
        }
    }
}
