/*
 * Shows a heading above a content panel that holds either a StartControl or a SearchControl for a
 * given Selection. Construction starts with the StartControl, and SwitchControls swaps between the
 * two views, disposing the old one each time. Enter is forwarded to the visible view. Esc either
 * sends a cancel message back to the host or returns to the start screen through the owning
 * MasterControl.
 */
using System.Drawing;
using System.Windows.Forms;

namespace GalvaNo
{
    public partial class NewMasterControl : UserControl
    {
        #region Member variables

        private MasterControl _masterControl = null;

        #endregion

        #region Constructors and destructor

        public NewMasterControl(MasterControl masterControl)
        {
            InitializeComponent();

            _masterControl = masterControl;

            // Replaces the font set in the designer with the system menu font family at 28 points,
            // and takes the label text from Globals.GetDisplayName.
            labelNew.Font = new Font(SystemFonts.MenuFont.FontFamily, 28);
            labelNew.Text = Globals.GetDisplayName(26313, "New");
      
            Initialize();
        }

        #endregion

        #region Public methods

        public void Initialize()
        {
            SwitchControls(null);
        }

        public void EnterKeyPressed()
        {
            if (panelNewMasterControl.Controls.Count > 0)
            {
                Control control = panelNewMasterControl.Controls[0];
                if (control.GetType() == typeof(StartControl))
                {
                    ((StartControl)control).EnterKeyPressed();
                }
                else if (control.GetType() == typeof(SearchControl))
                {
                    ((SearchControl)control).EnterKeyPressed();
                }
            }
        }

        public void EscKeyPressed()
        {
            // When opened from the file menu, or when the start screen is disabled, there is no
            // start screen to return to, so Esc cancels through the host. Otherwise it switches
            // the owner to StartMasterControl.
            if (Globals.ProjectState.IsFromFileMenu || !Globals.GetShowStartScreenFlag())
            {
                DotNetMessage.SendMessageBack(DotNetMessage.DOTNETMESSAGE_CANCEL, 0, null);
            }
            else
            {
                _masterControl.MasterControlChanged(typeof(StartMasterControl), Globals.FILECONTROL_TYPE.UNKNOWN);
            }
        }

        public void SwitchControls(Selection selection)
        {
            // The old children are copied out before Clear so they can still be disposed after
            // removal. Unlike MasterControl, this panel does not cache its views, so each switch
            // builds a new one.
            Globals.CurrentlySelectedTemplateTitle = "";
            Control[] oldControls = new Control[panelNewMasterControl.Controls.Count];
            panelNewMasterControl.Controls.CopyTo(oldControls, 0);
            panelNewMasterControl.Controls.Clear();
            foreach (Control oldControl in oldControls)
            {
                oldControl.Dispose();
            }

            // A null selection means the start view, which is what Initialize asks for; any other
            // selection opens a search view bound to it.
            if (selection == null)
            {
                StartControl control = new StartControl(this);
                control.Dock = DockStyle.Fill;

                panelNewMasterControl.Controls.Add(control);
            }
            else
            {
                SearchControl control = new SearchControl(this);
                control.Selection = selection;
                control.Dock = DockStyle.Fill;

                panelNewMasterControl.Controls.Add(control);
            }
        }

        public void TemplateDownloaded()
        {
            if (panelNewMasterControl.Controls.Count > 0 && panelNewMasterControl.Controls[0].GetType() == typeof(StartControl))
            {
                ((StartControl)panelNewMasterControl.Controls[0]).TemplateDownloaded();
            }
        }

        #endregion

        #region Overrides

        /// <summary>
        /// Disposes the designer components container, because the designer partial of this class
        /// defines no Dispose.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion
    }
}
