/*
 * A dialog with two check boxes whose values the caller reads back from the public fields after it
 * closes. The fields change only when OK is pressed. Cancel closes the dialog and leaves the
 * values the constructor received.
 */
using System;
using System.Windows.Forms;

namespace LicenseClientTool
{
    // The options behind the password: legacy licensing and whether server licences may be chosen.
    public partial class LicenseOptions : Form
    {
        /// <summary>
        /// Results for the caller. They hold the initial values until OK copies in the boxes'
        /// states.
        /// </summary>
        public bool m_useLegacy = false;
        public bool m_allowServer = false;

        public LicenseOptions(bool useLegacy, bool allowServer)
        {
            InitializeComponent();
            m_useLegacy = useLegacy;
            m_allowServer = allowServer;
            checkBoxUseLegacy.Checked = useLegacy;
            checkBoxAllowServer.Checked = allowServer;
        }

        /// <summary>
        /// Copies the states before closing, so the caller sees them once ShowDialog returns OK.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            m_useLegacy = checkBoxUseLegacy.Checked;
            m_allowServer = checkBoxAllowServer.Checked;
            this.DialogResult = DialogResult.OK;
            Close();
        }
    }
}
