using System.Windows.Forms;

namespace GalvaNo
{
    /// <summary>
    /// The start page the host shows before any project is open: the templates of StartControl.
    /// </summary>
    public class StartMasterControl : UserControl
    {
        private readonly MasterControl _masterControl;
        private readonly StartControl _startControl;

        public StartMasterControl(MasterControl masterControl)
        {
            _masterControl = masterControl;
            _startControl = new StartControl(this);
            _startControl.Dock = DockStyle.Fill;
            Controls.Add(_startControl);
        }

        public MasterControl MasterControl
        {
            get { return _masterControl; }
        }

        public void EnterKeyPressed()
        {
            _startControl.EnterKeyPressed();
        }

        /// <summary>
        /// Escape closes the start page: the host is told the user cancelled.
        /// </summary>
        public void EscKeyPressed()
        {
            DotNetMessage.SendMessageBack(DotNetMessage.DOTNETMESSAGE_CANCEL, 0, null);
        }
    }
}
