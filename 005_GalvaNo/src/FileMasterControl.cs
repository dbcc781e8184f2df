using System.Drawing;
using System.Windows.Forms;

namespace GalvaNo
{
    /// <summary>
    /// The File page: a blue menu column on the left and the page of the chosen item on the
    /// right. Only the New item is this control's own page; the host draws the others.
    /// </summary>
    public class FileMasterControl : UserControl
    {
        private readonly MasterControl _masterControl;
        private readonly Panel _panelMenu = new Panel();
        private readonly Panel _panelPage = new Panel();
        private readonly Button _buttonBack = new Button();
        private readonly Button _buttonNew = new Button();
        private NewMasterControl _newMasterControl = null;
        private Globals.FILECONTROL_TYPE _fileControlType = Globals.FILECONTROL_TYPE.UNKNOWN;

        public FileMasterControl(MasterControl masterControl, Globals.FILECONTROL_TYPE fileControlType)
        {
            _masterControl = masterControl;

            _panelMenu.Dock = DockStyle.Left;
            _panelMenu.Width = 150;
            _panelMenu.BackColor = Globals.BlueBackgroudColor;
            foreach (Button button in new Button[] { _buttonNew, _buttonBack })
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
            _buttonBack.Click += (sender, e) => DotNetMessage.SendMessageBack(DotNetMessage.DOTNETMESSAGE_CANCEL, 0, null);
            _buttonNew.Text = Globals.GetDisplayName(26313, "New");
            _buttonNew.Font = new Font(SystemFonts.MenuFont.FontFamily, 12);
            _buttonNew.Click += (sender, e) => SwitchControl(Globals.FILECONTROL_TYPE.NEW);

            _panelPage.Dock = DockStyle.Fill;
            _panelPage.BackColor = Color.White;
            Controls.Add(_panelPage);
            Controls.Add(_panelMenu);

            SwitchControl(fileControlType);
            EnableDisableControls();
        }

        public void SwitchControl(Globals.FILECONTROL_TYPE fileControlType)
        {
            _fileControlType = fileControlType;
            _panelPage.Controls.Clear();
            _buttonNew.BackColor = fileControlType == Globals.FILECONTROL_TYPE.NEW ? Globals.FileControlItemSelectedColor : Globals.BlueBackgroudColor;

            if (fileControlType == Globals.FILECONTROL_TYPE.NEW)
            {
                if (_newMasterControl == null)
                {
                    _newMasterControl = new NewMasterControl(_masterControl);
                    _newMasterControl.Dock = DockStyle.Fill;
                }
                _panelPage.Controls.Add(_newMasterControl);
            }
        }

        /// <summary>
        /// The back arrow returns to the open project, so it shows only while one is open.
        /// </summary>
        public void EnableDisableControls()
        {
            _buttonBack.Visible = Globals.ProjectState.IsOpened;
        }

        public NewMasterControl GetNewMasterControl()
        {
            return _fileControlType == Globals.FILECONTROL_TYPE.NEW ? _newMasterControl : null;
        }

        public void EnterKeyPressed()
        {
            if (GetNewMasterControl() != null)
            {
                _newMasterControl.EnterKeyPressed();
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
                DotNetMessage.SendMessageBack(DotNetMessage.DOTNETMESSAGE_CANCEL, 0, null);
            }
        }
    }
}
