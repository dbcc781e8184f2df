/*
 * Error dialog that shows a message and its details in two read-only text boxes; SetData fills
 * them, OK closes it.
 */
using System;
using System.Windows.Forms;

namespace SSDSAddIn
{
    public partial class ErrorMsg : Form
    {
        public ErrorMsg()
        {
            InitializeComponent();
            this.rtb_Error.ReadOnly = true;
            this.rtb_Details.ReadOnly = true;
        }

        public void SetData (string err, string details)
        {
            // Read-only is lifted only for the assignment and then restored, so users still cannot
            // edit.
            this.rtb_Error.ReadOnly = false;
            this.rtb_Error.Text = err;
            this.rtb_Error.ReadOnly = true;

            this.rtb_Details.ReadOnly = false;
            this.rtb_Details.Text = details;
            this.rtb_Details.ReadOnly = true;
        }

        private void btn_OK_Click(object sender, EventArgs e)
        {
            this.Close();
        }
    }
}
