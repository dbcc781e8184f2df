/*
 * Hosts a docked WebBrowser that shows the HTML update report that CheckForUpdatesEngine builds
 * for the product name and version passed to the constructor. The report is built once on
 * construction and again on every VisibleChanged event, and each build downloads and parses the
 * update list afresh. Navigations to URLs that contain the host text checked in the Navigating
 * handler are cancelled inside the control and handed to Process.Start instead.
 */
using Microsoft.Win32;
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;

namespace GalvaNo
{
    public class CheckForUpdatesControl : UserControl
    {
        private string m_productName;
        private string m_productVersion;

        private IContainer components = null;
        private WebBrowser webBrowserCheckForUpdates;

        public CheckForUpdatesControl(string productName, string productVersion)
        {
            InitializeComponent();

            m_productName = productName;
            m_productVersion = productVersion;
            
            ShowUpdates();
        }

        private void ShowUpdates()
        {
            CheckForUpdatesEngine checkForUpdatesEngine = new CheckForUpdatesEngine(Globals.CloudDrive);

            DisplayHtml(checkForUpdatesEngine.GetVersionUpdateMessages(m_productName, m_productVersion, true));
        }

        private void DisplayHtml(string html)
        {
            // Loads a blank page and empties its document before DocumentText is set, so no
            // earlier report stays in the control.
            webBrowserCheckForUpdates.Navigate("about:blank");
            if (webBrowserCheckForUpdates.Document != null)
            {
                webBrowserCheckForUpdates.Document.Write(string.Empty);
            }
            webBrowserCheckForUpdates.DocumentText = html;
        }
        private void webBrowserCheckForUpdates_Navigating(object sender, WebBrowserNavigatingEventArgs e)
        {
            // Setting DocumentText navigates to about:blank, which lacks the host text and so
            // renders in place; only links containing it leave the control.
            if (e.Url.ToString().Contains("www.contoso.example"))
            {
                e.Cancel = true;
                Process.Start(e.Url.ToString());
            }
        }

        private void CheckForUpdatesControl_VisibleChanged(object sender, EventArgs e)
        {
            // VisibleChanged fires on hide as well as show, so hiding the control also runs a full
            // check.
            ShowUpdates();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.webBrowserCheckForUpdates = new WebBrowser();
            this.SuspendLayout();
            // 
            // webBrowserCheckForUpdates
            // 
            this.webBrowserCheckForUpdates.Dock = DockStyle.Fill;
            this.webBrowserCheckForUpdates.Location = new Point(0, 0);
            this.webBrowserCheckForUpdates.MinimumSize = new Size(20, 20);
            this.webBrowserCheckForUpdates.Name = "webBrowserCheckForUpdates";
            this.webBrowserCheckForUpdates.ScriptErrorsSuppressed = true;
            this.webBrowserCheckForUpdates.Size = new Size(724, 493);
            this.webBrowserCheckForUpdates.TabIndex = 0;
            this.webBrowserCheckForUpdates.Navigating += new WebBrowserNavigatingEventHandler(this.webBrowserCheckForUpdates_Navigating);
            // 
            // CheckForUpdatesControl
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(this.webBrowserCheckForUpdates);
            this.Name = "CheckForUpdatesControl";
            this.Size = new Size(724, 493);
            this.VisibleChanged += new EventHandler(this.CheckForUpdatesControl_VisibleChanged);
            this.ResumeLayout(false);
        }
    }
}
