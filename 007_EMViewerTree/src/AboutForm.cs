/*
 * Shows an About dialog built from the running assembly's file version data and a license text
 * passed in by the caller, with buttons that start two helper programs. The constructor fills the
 * labels, and the click handlers hand off to RunShell. RunShell starts a process with the given
 * working directory and can block until it exits. The details and system-information handlers both
 * call it in waiting mode, so the form stays unresponsive until the started program ends.
 */
namespace EMViewerTree
{
    /// <summary>
    /// Display copyright and license information
    /// </summary>
    public class AboutForm : System.Windows.Forms.Form
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components;

        /// <summary>
        /// label displaying product name and version
        /// </summary>
        private System.Windows.Forms.Label aboutBannerLabel;

        /// <summary>
        /// label describing product
        /// </summary>
        private System.Windows.Forms.Label aboutProductLabel;

        /// <summary>
        /// copyright label
        /// </summary>
        private System.Windows.Forms.Label aboutCopyrightLabel;

        /// <summary>
        /// web site link
        /// </summary>
        private System.Windows.Forms.LinkLabel aboutLinkLabel;

        /// <summary>
        /// group box showing license details
        /// </summary>
        private System.Windows.Forms.GroupBox aboutGroupLicenseInfo;

        /// <summary>
        /// button which runs LicenseClientTool.exe GIU
        /// </summary>
        private System.Windows.Forms.Button aboutLicenseDetailsBtn;

        /// <summary>
        /// ok button
        /// </summary>
        private System.Windows.Forms.Button aboutOkBtn;

        /// <summary>
        /// button which runs msinfo32.exe
        /// </summary>
        private System.Windows.Forms.Button aboutSysInfoBtn;

        /// <summary>
        /// The same string serves as the link label's text and as the target opened when the link
        /// is clicked.
        /// </summary>
        string webSite = "www.product-site.example";
        private System.Windows.Forms.Label aboutLicenseLabel;
        private System.Windows.Forms.Label aboutWarningLabel;

        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.PictureBox pictureBox2;
        /// <summary>
        /// Install folder given to the constructor, used as the license tool's working directory
        /// and as the prefix of its path.
        /// </summary>
        string m_installDir  = "";

        /// <summary>
        /// Constructs a new instance of the AboutForm class, containing title and copyright information as well
        /// as license information.
        /// </summary>
        public AboutForm(string licenseInfo, string installDir)
        {
            // Must run first: it creates the labels that the following lines assign to.
            InitializeComponent();
            // Get application informarion from application itself
            System.Diagnostics.FileVersionInfo appInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(
                                                            System.Reflection.Assembly.GetExecutingAssembly().Location);
            // Construct product version
            string productShortVersion = appInfo.ProductMajorPart.ToString() + "." + appInfo.ProductMinorPart.ToString();
            // Banner displays product name and version
            aboutBannerLabel.Text = appInfo.ProductName;

            aboutProductLabel.Text = appInfo.FileDescription + " " + productShortVersion + " (build " + appInfo.ProductBuildPart.ToString() + "." + appInfo.ProductPrivatePart.ToString() + ")";
            // Copyright Label 
            aboutCopyrightLabel.Text = appInfo.LegalCopyright;
            aboutCopyrightLabel.Text += " All rights reserved.";
            // Link to webSite
            aboutLinkLabel.Text = webSite;

            // The title bar gets the product name with the ®, ™ and © signs removed, so "Name®"
            // becomes "Name".
            this.Text = appInfo.ProductName.Replace("®", "").Replace("™", "").Replace("©", "");

            // GroupBox LicenseInfo Contains Label license
            aboutLicenseLabel.Text = licenseInfo;
            m_installDir = installDir;
        }

        /// <summary>
        /// Event handler called when aboutLicenseDetailsBtn is clicked.
        /// </summary>
        private void aboutLicenseDetailsBtn_Click(object sender, System.EventArgs e)
        {
            // Both buttons stay disabled while RunShell waits for the tool to exit, and are turned
            // back on once it returns.
            aboutOkBtn.Enabled = false;
            aboutLicenseDetailsBtn.Enabled = false;
            RunShell(m_installDir, m_installDir + "\\LicenseClientTool.exe ", true, "-d");
            aboutOkBtn.Enabled = true;
            aboutLicenseDetailsBtn.Enabled = true;
        }

        /// <summary>
        /// Event handler called when aboutOkBtn is clicked.
        /// </summary>
        private void aboutOkBtn_Click(object sender, System.EventArgs e)
        {
            this.Close();			
        }

        /// <summary>
        /// System information event handler calls shell to run windows MSInfo32
        /// </summary>
        private void aboutSysInfoBtn_Click(object sender, System.EventArgs e)
        {
            string isPath = string.Empty;
            object isValue = null;

            // Finds the MSInfo executable path by reading the MSInfo key's Path value first, then
            // the MSInfo value under Shared Tools Location.
            Microsoft.Win32.RegistryKey sysInfoKey = Microsoft.Win32.Registry.LocalMachine;
            if (sysInfoKey != null)
            {
                sysInfoKey = sysInfoKey.OpenSubKey(@"Software\Microsoft\Shared Tools\MSInfo", false);
                if (sysInfoKey != null)
                {
                    isValue = sysInfoKey.GetValue("Path");
                }

                // Takes the second registry location only when the first key is missing or has no
                // Path value.
                if (isValue == null)
                {
                    sysInfoKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\Shared Tools Location", false);
                    if (sysInfoKey != null)
                    {
                        isValue = sysInfoKey.GetValue("MSInfo");
                        if (isValue != null)
                        {
                            isPath = isValue.ToString();
                        }
                    }
                }
                else
                {
                    isPath = isValue.ToString();
                }

                // If neither registry location gave a value, isPath is still empty, and FileInfo
                // throws ArgumentException, so nothing is started.
                try
                {
                    System.IO.FileInfo infoFile = new System.IO.FileInfo(isPath);
                    if (infoFile.Exists)
                    {
                        // Cuts the path at its last backslash to get the folder, so
                        // "C:\a\b\msinfo32.exe" becomes "C:\a\b" (RunShell adds the trailing
                        // backslash back).
                        int i = isPath.LastIndexOf("\\");
                        isPath = isPath.Substring(0, i);
                        RunShell(isPath, infoFile.FullName, true, "-d");
                    }
                }
                catch (System.ArgumentException)
                {
                    isPath = string.Empty;
                }
            }
        }

        /// <summary>
        /// Event handler for web site link.
        /// </summary>
        private void aboutLinkLabel_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
        {
            System.Diagnostics.Process.Start(webSite);
        }

        /// <summary>
        /// run a command line command
        /// </summary>
        void RunShell(string directory, string fileName, bool waitForExit, string argList)
        {
            try
            {
                // UseShellExecute is false, so fileName is started as an executable path, with
                // WorkingDirectory set to the directory plus a trailing backslash.
                System.Diagnostics.Process process = System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(fileName, argList)
                {
                    CreateNoWindow = false,
                    UseShellExecute = false,
                    WorkingDirectory = directory + "\\"
                });
                if (process == null)
                {
                    throw new System.ApplicationException(@"Error in RunShell " + process.StartInfo.FileName + process.StartInfo.Arguments);
                }
                if (waitForExit)
                {
                    // 3600000 ms is one hour; a process still running after that is reported as a
                    // timeout.
                    if (process.WaitForExit(3600000) == false)
                    {
                        throw new System.ApplicationException(@"Timeout ( >1 hr. ) in RunShell " + process.StartInfo.FileName + process.StartInfo.Arguments);
                    }
                    int rtCode = process.ExitCode;
                    // A nonzero exit code is turned into an exception, so only a clean exit passes
                    // without error.
                    if (rtCode != 0)
                    {
                        throw new System.ApplicationException(@"Error " + rtCode.ToString() + " in RunShell " + process.StartInfo.FileName + process.StartInfo.Arguments);
                    }
                }
            }
            catch (System.Exception ex)
            {
                // Every exception thrown above, including the timeout and exit-code errors, ends
                // here and is only read into a local, so callers never get an exception from
                // RunShell.
                string s = ex.Message;
            }
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            // Managed components are released only on an explicit dispose, not during
            // finalization.
            if( disposing )
            {
                if (components != null) 
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(AboutForm));
            this.aboutBannerLabel = new System.Windows.Forms.Label();
            this.aboutProductLabel = new System.Windows.Forms.Label();
            this.aboutCopyrightLabel = new System.Windows.Forms.Label();
            this.aboutLinkLabel = new System.Windows.Forms.LinkLabel();
            this.aboutGroupLicenseInfo = new System.Windows.Forms.GroupBox();
            this.aboutLicenseDetailsBtn = new System.Windows.Forms.Button();
            this.aboutLicenseLabel = new System.Windows.Forms.Label();
            this.aboutWarningLabel = new System.Windows.Forms.Label();
            this.aboutOkBtn = new System.Windows.Forms.Button();
            this.aboutSysInfoBtn = new System.Windows.Forms.Button();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.pictureBox2 = new System.Windows.Forms.PictureBox();
            this.aboutGroupLicenseInfo.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).BeginInit();
            this.SuspendLayout();
            // 
            // aboutBannerLabel
            // 
            this.aboutBannerLabel.AutoSize = true;
            this.aboutBannerLabel.Font = new System.Drawing.Font("Arial", 15.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.aboutBannerLabel.Location = new System.Drawing.Point(57, 17);
            this.aboutBannerLabel.Name = "aboutBannerLabel";
            this.aboutBannerLabel.Size = new System.Drawing.Size(152, 24);
            this.aboutBannerLabel.TabIndex = 0;
            this.aboutBannerLabel.Text = "BANNER TEXT";
            // 
            // aboutProductLabel
            // 
            this.aboutProductLabel.AutoSize = true;
            this.aboutProductLabel.Font = new System.Drawing.Font("Arial", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.aboutProductLabel.Location = new System.Drawing.Point(28, 69);
            this.aboutProductLabel.Name = "aboutProductLabel";
            this.aboutProductLabel.Size = new System.Drawing.Size(99, 15);
            this.aboutProductLabel.TabIndex = 1;
            this.aboutProductLabel.Text = "PRODUCT TEXT";
            // 
            // aboutCopyrightLabel
            // 
            this.aboutCopyrightLabel.AutoSize = true;
            this.aboutCopyrightLabel.Font = new System.Drawing.Font("Arial", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.aboutCopyrightLabel.Location = new System.Drawing.Point(28, 86);
            this.aboutCopyrightLabel.Name = "aboutCopyrightLabel";
            this.aboutCopyrightLabel.Size = new System.Drawing.Size(62, 15);
            this.aboutCopyrightLabel.TabIndex = 2;
            this.aboutCopyrightLabel.Text = "Copyright ";
            // 
            // aboutLinkLabel
            // 
            this.aboutLinkLabel.AutoSize = true;
            this.aboutLinkLabel.Font = new System.Drawing.Font("Arial", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.aboutLinkLabel.Location = new System.Drawing.Point(28, 111);
            this.aboutLinkLabel.Name = "aboutLinkLabel";
            this.aboutLinkLabel.Size = new System.Drawing.Size(72, 15);
            this.aboutLinkLabel.TabIndex = 3;
            this.aboutLinkLabel.TabStop = true;
            this.aboutLinkLabel.Text = "website link";
            this.aboutLinkLabel.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.aboutLinkLabel_LinkClicked);
            // 
            // aboutGroupLicenseInfo
            // 
            this.aboutGroupLicenseInfo.Controls.Add(this.aboutLicenseDetailsBtn);
            this.aboutGroupLicenseInfo.Controls.Add(this.aboutLicenseLabel);
            this.aboutGroupLicenseInfo.Font = new System.Drawing.Font("Arial", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.aboutGroupLicenseInfo.Location = new System.Drawing.Point(12, 139);
            this.aboutGroupLicenseInfo.Name = "aboutGroupLicenseInfo";
            this.aboutGroupLicenseInfo.Size = new System.Drawing.Size(452, 68);
            this.aboutGroupLicenseInfo.TabIndex = 4;
            this.aboutGroupLicenseInfo.TabStop = false;
            this.aboutGroupLicenseInfo.Text = "License Information";
            // 
            // aboutLicenseDetailsBtn
            // 
            this.aboutLicenseDetailsBtn.Location = new System.Drawing.Point(371, 30);
            this.aboutLicenseDetailsBtn.Name = "aboutLicenseDetailsBtn";
            this.aboutLicenseDetailsBtn.Size = new System.Drawing.Size(75, 23);
            this.aboutLicenseDetailsBtn.TabIndex = 1;
            this.aboutLicenseDetailsBtn.Text = "Details...";
            this.aboutLicenseDetailsBtn.UseVisualStyleBackColor = true;
            this.aboutLicenseDetailsBtn.Click += new System.EventHandler(this.aboutLicenseDetailsBtn_Click);
            // 
            // aboutLicenseLabel
            // 
            this.aboutLicenseLabel.Font = new System.Drawing.Font("Arial", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.aboutLicenseLabel.Location = new System.Drawing.Point(6, 25);
            this.aboutLicenseLabel.Name = "aboutLicenseLabel";
            this.aboutLicenseLabel.Size = new System.Drawing.Size(359, 32);
            this.aboutLicenseLabel.TabIndex = 0;
            this.aboutLicenseLabel.Text = "current licensee\r\nlicense expiration\r\n";
            // 
            // aboutWarningLabel
            // 
            this.aboutWarningLabel.Location = new System.Drawing.Point(9, 231);
            this.aboutWarningLabel.Name = "aboutWarningLabel";
            this.aboutWarningLabel.Size = new System.Drawing.Size(328, 73);
            this.aboutWarningLabel.TabIndex = 5;
            this.aboutWarningLabel.Text = resources.GetString("aboutWarningLabel.Text");
            // 
            // aboutOkBtn
            // 
            this.aboutOkBtn.Location = new System.Drawing.Point(353, 231);
            this.aboutOkBtn.Name = "aboutOkBtn";
            this.aboutOkBtn.Size = new System.Drawing.Size(111, 23);
            this.aboutOkBtn.TabIndex = 6;
            this.aboutOkBtn.Text = "OK";
            this.aboutOkBtn.UseVisualStyleBackColor = true;
            this.aboutOkBtn.Click += new System.EventHandler(this.aboutOkBtn_Click);
            // 
            // aboutSysInfoBtn
            // 
            this.aboutSysInfoBtn.Location = new System.Drawing.Point(353, 260);
            this.aboutSysInfoBtn.Name = "aboutSysInfoBtn";
            this.aboutSysInfoBtn.Size = new System.Drawing.Size(111, 23);
            this.aboutSysInfoBtn.TabIndex = 7;
            this.aboutSysInfoBtn.Text = "System Information";
            this.aboutSysInfoBtn.UseVisualStyleBackColor = true;
            this.aboutSysInfoBtn.Click += new System.EventHandler(this.aboutSysInfoBtn_Click);
            // 
            // pictureBox1
            // 
            this.pictureBox1.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("pictureBox1.BackgroundImage")));
            this.pictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.pictureBox1.InitialImage = ((System.Drawing.Image)(resources.GetObject("pictureBox1.InitialImage")));
            this.pictureBox1.Location = new System.Drawing.Point(12, 12);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(36, 35);
            this.pictureBox1.TabIndex = 8;
            this.pictureBox1.TabStop = false;
            // 
            // pictureBox2
            // 
            this.pictureBox2.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("pictureBox2.BackgroundImage")));
            this.pictureBox2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.pictureBox2.Location = new System.Drawing.Point(12, 218);
            this.pictureBox2.Name = "pictureBox2";
            this.pictureBox2.Size = new System.Drawing.Size(452, 2);
            this.pictureBox2.TabIndex = 9;
            this.pictureBox2.TabStop = false;
            // 
            // AboutForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(472, 313);
            this.Controls.Add(this.pictureBox2);
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.aboutSysInfoBtn);
            this.Controls.Add(this.aboutOkBtn);
            this.Controls.Add(this.aboutWarningLabel);
            this.Controls.Add(this.aboutGroupLicenseInfo);
            this.Controls.Add(this.aboutLinkLabel);
            this.Controls.Add(this.aboutCopyrightLabel);
            this.Controls.Add(this.aboutProductLabel);
            this.Controls.Add(this.aboutBannerLabel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "AboutForm";
            this.Text = "About suite title";
            this.aboutGroupLicenseInfo.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion
    }
}
