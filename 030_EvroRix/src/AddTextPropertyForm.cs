/*
 * Code-behind of a dialog that shows a public checked list for the caller to fill. The constructor
 * empties the list, and OK or Cancel set DialogResult before closing so the caller can see which
 * button was pressed.
 */
using System;
using System.Windows.Forms;

namespace EvroRix
{
    public partial class AddTextPropertyForm : ComponentFactory.Krypton.Toolkit.KryptonForm
    {
        public AddTextPropertyForm()
        {
            InitializeComponent();

            this.SetDefaultValues();
        }

        public void SetDefaultValues()
        {
            this.kryptonCheckedListAddMore.Items.Clear();
        }

        private void addPropCancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        private void addPropOK_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.OK;
            this.Close();
        }
    }
}
