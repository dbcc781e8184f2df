/*
 * Fills an About window from the application's file version information and current license
 * details. Its buttons open the website, run an external tool from the install directory, show
 * system information, or close the window.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using TrueBOE.Model;
using static TrueBOE.Model.Global;
using AldaVio.Utility;
using System.Diagnostics;

namespace TrueBOE.Views
{
    /// <summary>
    /// Interaction logic for AboutView.xaml
    /// </summary>
    public partial class AboutView : Window
    {
        public AboutView(Window owner)
        {
            InitializeComponent();
            this.Owner = owner;
            SetDefaultValues();
        }

        public void SetDefaultValues()
        {
            System.Diagnostics.FileVersionInfo versionInfo =
                TrueBOE.Model.Global.ApplicationInfo.FileVersionInfo;

            // Only the major and minor parts go into the visible version, and the build and
            // private parts are appended in brackets. So major 3, minor 2, build 5 and private 1
            // give "3.2 (build 5.1)".
            String version =
                versionInfo.ProductMajorPart.ToString() + "." + versionInfo.ProductMinorPart.ToString();

            BannerText.Text = versionInfo.ProductName;

            ProductText.Text = 
                versionInfo.FileDescription + " " + version +
                " (build " + versionInfo.ProductBuildPart.ToString() + 
                "." + versionInfo.ProductPrivatePart.ToString() + ")";

            CopyRight.Text = 
                versionInfo.LegalCopyright + " All rights reserved.";

            WebsiteLinkText.Text = TrueBOE.Model.Global.ApplicationInfo.Website;

            this.Title = versionInfo.ProductName.Replace("®", "").Replace("™", "").Replace("©", "");

            CurrentLicense.Text = TrueBOE.Model.Global.LicenseInfo.DetailInformation;

            WaringMessage.Text = TrueBOE.Model.Global.LicenseInfo.WarningMessage;
        }

        private void WebsiteLink_Click(object sender, RoutedEventArgs e)
        {
            // Process.Start hands the link text to the shell, which opens it with its default
            // handler.
            System.Diagnostics.Process.Start(WebsiteLinkText.Text);
        }
        private void Details_Click(object sender, RoutedEventArgs e)
        {
            // Runs the executable in the install directory with the -d argument.
            Utility.RunShell(ApplicationInfo.InstallDir, "LicenseClientTool.exe", true, "-d");
        }
        private void SystemInformation_Click(object sender, RoutedEventArgs e)
        {
            Utility.RunSysInfo();
        }
        private void OK_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }       
    }
}
