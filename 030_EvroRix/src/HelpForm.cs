using System;
using System.Windows.Forms;

namespace EvroRix
{
    /// <summary>
    /// Shows a help page. Closing only hides it, so the one instance is shown again.
    /// </summary>
    public class HelpForm : Form
    {
        private readonly WebBrowser m_webBrowser = new WebBrowser { Dock = DockStyle.Fill };

        public HelpForm()
        {
            Text = "Help";
            Size = new System.Drawing.Size(900, 700);
            Controls.Add(m_webBrowser);
            FormClosing += (sender, e) =>
            {
                if (e.CloseReason == CloseReason.UserClosing)
                {
                    e.Cancel = true;
                    Hide();
                }
            };
        }

        public void Navigate(string url)
        {
            m_webBrowser.Navigate(url);
        }
    }
}
