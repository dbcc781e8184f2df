using System.Windows.Forms;

namespace LicenseClientTool
{
    // A message box for long texts: the text scrolls in a read-only box.
    public partial class ScrollingMessageBox : Form
    {
        public ScrollingMessageBox(string text, string title)
        {
            InitializeComponent();
            this.Text = title;
            txtBoxMessage.Text = text;
            txtBoxMessage.Select(0, 0);
        }
    }
}
