/*
 * Loads the saved license settings through CPLicenseManager, lets the user choose between a
 * license file on this machine and a license server, and writes that choice back. On load the
 * settings go into the m_ fields, then into the controls, and then controls are shown, hidden,
 * enabled or disabled from the legacy and server flags and the checked radio button. OK validates
 * the inputs, copies the text boxes back into the fields and writes them. Import checks a chosen
 * .lic file's version before keeping its path and content. A password-guarded options dialog can
 * change the legacy and server flags, and m_skipToDetails runs the license check at load and
 * closes the form afterwards.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using System.Reflection;
using LicenseManager;
using System.Linq;
using System.Text.RegularExpressions;
using System.Timers;

namespace LicenseClientTool
{
    public partial class LicenseClientTool : Form
    {
        /// <summary>
        /// Only Less and Greater make Import refuse a file; Blank asks the user whether to
        /// continue, and Error returns without any message.
        /// </summary>
        private enum VersionCheck
        {
            VersionError = 0,           //We had an error.
            VersionBlank = 1,           //We didn't have a version so we can't tell what the license is.
            VersionEqual = 2,           //Matching versions. 
            VersionLess = 3,            //The license being read in has a version less than the application's.
            VersionGreater = 4          //The license being read in has a version greater than the application's.
        }
        /// <summary>
        /// The controls exist after this call, but they are filled only when the form loads, so a
        /// caller can still set m_skipToDetails between construction and showing.
        /// </summary>
        public LicenseClientTool()
        {
            InitializeComponent();
        }

        /// <summary>
        /// In legacy mode EnableDisableControls disables the license type group, Details and
        /// Borrow, and ValidateInputs skips every check.
        /// </summary>
        public bool m_useLegacy = false;
        /// <summary>
        /// When false, HandleServerControls hides the server controls and forces the node-locked
        /// choice.
        /// </summary>
        public bool m_allowServer = false;
        /// <summary>
        /// Set from the saved license type string, kept in step by both radio handlers, and turned
        /// back into a type string by GetLicenseType.
        /// </summary>
        public bool m_serverChecked = false;
        public bool m_isPrice = false;

        /// <summary>
        /// Each of these holds the values read at load until OK copies the text boxes into them
        /// just before writing.
        /// </summary>
        public string m_originalLicenseFile = "";
        public string m_serverName = "";
        public string m_portNumber = "";
        /// <summary>
        /// Set by Import to the chosen file's text and passed to the details dialog and to the
        /// registry write; switching to server mode does not clear it.
        /// </summary>
        public string m_licenseContent = "";

        /// <summary>
        /// Load clicks Details only when that button is enabled, which is never the case in legacy
        /// mode, and btnDetails_Click then closes the form.
        /// </summary>
        public bool m_skipToDetails = false;                            // Just run the details and exit.

        /// <summary>
        /// The order matters: the fields must be read before the controls are filled, and the
        /// enabled state depends on which radio button ends up checked.
        /// </summary>
        private void LicenseClientTool_Load(object sender, EventArgs e)
        {
            ReadLicenseInfoFromRegistry();
            SetInitialControlValues();
            EnableDisableControls();
            // InvokeOnClick goes through btnDetails_Click, so the form closes once the details
            // dialog is dismissed.
            if (m_skipToDetails && btnDetails.Enabled)
                this.InvokeOnClick(btnDetails, new EventArgs());
        }

        private void SetInitialControlValues()
        {
            FileVersionInfo fvi = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location);
            string version = fvi.ProductMajorPart.ToString() + "." + fvi.ProductMinorPart.ToString();
            this.Text = this.Text + " " + version;
            txtBoxHostIds.Text = GetHostIds();
            txtBoxPortNumber.Text = m_portNumber;
            txtBoxServerName.Text = m_serverName;
            txtBoxLicensePath.Text = m_originalLicenseFile;
            // Setting Checked fires the CheckedChanged handlers, which rewrite m_serverChecked and
            // call EnableDisableControls.
            radioBtnNodeLocked.Checked = (m_serverChecked == false);
            radioBtnServer.Checked = (m_serverChecked == true);
            // If servers are not allowed, this overrides a saved server choice and switches back
            // to node-locked.
            HandleServerControls();     // Call prior to enabling/disabling server controls.
        }

        /// <summary>
        /// Handles visibility only; whether the visible controls are enabled is decided afterwards
        /// by EnableDisableControls.
        /// </summary>
        private void HandleServerControls()
        {
            if (m_allowServer == true)      // User has allowed server selection via options.
            {
                radioBtnServer.Show();
                lblServerName.Show();
                txtBoxServerName.Show();
                lblPortNumber.Show();
                txtBoxPortNumber.Show();
                btnBorrow.Show();
            }
            else
            {
                // Reset our server options for this option to be false.
                radioBtnNodeLocked.Checked = true;
                // Each of these assignments fires a radio handler, so m_serverChecked ends up
                // false.
                radioBtnServer.Checked = false;

                radioBtnServer.Hide();
                lblServerName.Hide();
                txtBoxServerName.Hide();
                lblPortNumber.Hide();
                txtBoxPortNumber.Hide();
                btnBorrow.Hide();
            }
        }

        private string GetHostIds()
        {
            return CPLicenseManager.GetHostIdDisplayBox();
        }

        /// <summary>
        /// Decides enabled state from m_useLegacy and the checked radio; in the legacy branch the
        /// host id group is left as it is.
        /// </summary>
        private void EnableDisableControls()
        {
            if (m_useLegacy == true)
            {
                grpBoxLicenseType.Enabled = false;
                radioBtnNodeLocked.Enabled = false;
                lblLicensePath.Enabled = false;
                txtBoxLicensePath.Enabled = false;
                btnBrowse.Enabled = false;

                radioBtnServer.Enabled = false;
                lblServerName.Enabled = false;
                txtBoxServerName.Enabled = false;
                lblPortNumber.Enabled = false;
                txtBoxPortNumber.Enabled = false;
                btnBorrow.Enabled = false;

                btnDetails.Enabled = false;
                btnOK.Enabled = true;
            }
            else
            {
                grpHostIds.Enabled = true;
                txtBoxHostIds.Enabled = true;
                grpBoxLicenseType.Enabled = true;
                radioBtnNodeLocked.Enabled = true;

                // We can always run a server license check/borrow.
                bool serverLicense = false;

                radioBtnServer.Enabled = true;

                lblLicensePath.Enabled = radioBtnNodeLocked.Checked;
                txtBoxLicensePath.Enabled = radioBtnNodeLocked.Checked;
                btnBrowse.Enabled = radioBtnNodeLocked.Checked;

                lblServerName.Enabled = (radioBtnServer.Checked && (!serverLicense));
                txtBoxServerName.Enabled = (radioBtnServer.Checked && (!serverLicense));
                lblPortNumber.Enabled = (radioBtnServer.Checked && (!serverLicense));
                txtBoxPortNumber.Enabled = (radioBtnServer.Checked && (!serverLicense));
                btnBorrow.Enabled = radioBtnServer.Checked;

                btnDetails.Enabled = true;

                // OK is disabled only when neither license type is checked.
                if ((radioBtnNodeLocked.Checked == false) && (radioBtnServer.Checked == false))
                {
                    btnOK.Enabled = false;
                }
                else
                {
                    btnOK.Enabled = true;
                }
            }
        }

        /// <summary>
        /// Gathers every problem before showing them together in one message box, separated by
        /// blank lines, and returns false; for example, server mode with an empty name and port
        /// "80a" reports two lines.
        /// </summary>
        private bool ValidateInputs()
        {
            bool retVal = true;

            if (m_useLegacy == true)
                return retVal;

            string errorMessage = "";
            string newLine = "\r\n\r\n";
            List<string> errorLines = new List<string>();

            // Validate the node lock file.
            if (radioBtnNodeLocked.Checked == true)
            {
                if (txtBoxLicensePath.Text.Length == 0)
                {
                    string licenseEmptyError = "License path is empty!!!";
                    errorLines.Add(licenseEmptyError);
                }
                else
                {
                    // The empty case is handled above, so this reports only a non-empty path that
                    // names no existing file.
                    if (System.IO.File.Exists(txtBoxLicensePath.Text) == false)
                    {
                        string licenseNotExistError = ("License file: " + txtBoxLicensePath.Text + " doesn't not exist!!!");
                        errorLines.Add(licenseNotExistError);
                    }
                }
            }

            // Validate the server stuff.
            if (radioBtnServer.Checked == true)
            {
                if (txtBoxServerName.Text.Length == 0)
                {
                    string serverNameEmptyError = ("Server name is empty!!!");
                    errorLines.Add(serverNameEmptyError);
                }
                if (txtBoxPortNumber.Text.Length == 0)
                {
                    string portNumberEmptyError = ("Port number is empty!!!");
                    errorLines.Add(portNumberEmptyError);
                }
                else
                {
                    int portNumber = 0;
                    // Only checks that the text parses as an Int32, so a value such as "-1"
                    // passes; no range is applied.
                    bool portNumberIntegerParse = int.TryParse(txtBoxPortNumber.Text, out portNumber);
                    if (portNumberIntegerParse == false)
                    {
                        string portNumberNotIntegerError = ("Server port number \"" + txtBoxPortNumber.Text + "\" is not an integer!!!");
                        errorLines.Add(portNumberNotIntegerError);
                    }
                }
            }

            if (errorLines.Count > 0)
            {
                string errorLinesStr = string.Join(newLine, errorLines.ToArray());
                errorMessage += errorLinesStr;
            }

            if (errorMessage.Length > 0)
            {
                string errorTitle = ("License Inputs validation failed!!!");
                MessageBox.Show(errorMessage, errorTitle);
                retVal = false;
            }

            return retVal;
        }

        /// <summary>
        /// Writes the fields rather than the text boxes, so btnOK_Click copies the text boxes into
        /// the fields first.
        /// </summary>
        public bool WriteLicenseInfoToRegistry()
        {
            string licenseType = GetLicenseType();
            bool success = CPLicenseManager.WriteLicenseInfoToRegistry(licenseType, m_originalLicenseFile, m_portNumber, m_serverName, m_useLegacy, m_allowServer, m_licenseContent);
            return success;
        }

        /// <summary>
        /// The fields are copied whether or not info.success is set. Any type string other than the
        /// server one, including an empty string, selects node-locked.
        /// </summary>
        public bool ReadLicenseInfoFromRegistry()
        {
            CPLicenseRegInfo info = CPLicenseManager.ReadLicenseInfoFromRegistry();
            string licenseType = info.licenseType;
            m_originalLicenseFile = info.originalLicenseFile;
            m_portNumber = info.portNumber;
            m_serverName = info.serverName;
            m_useLegacy = info.useLegacy;
            m_allowServer = info.allowServer;
            m_licenseContent = info.licenseContent;
            m_isPrice = info.isPrice;
            if (licenseType == CPLicenseManager.LICENSETYPE_STRING_SERVER_M)
            {
                m_serverChecked = true;
            }
            else
            {
                m_serverChecked = false;
            }
            return info.success;
        }

        /// <summary>
        /// Both radio handlers fire on each change and set the same value, so their order does not
        /// matter.
        /// </summary>
        private void radioBtnNodeLocked_CheckedChanged(object sender, EventArgs e)
        {
            m_serverChecked = (radioBtnNodeLocked.Checked == false);
            EnableDisableControls();
        }

        private void radioBtnServer_CheckedChanged(object sender, EventArgs e)
        {
            m_serverChecked = radioBtnServer.Checked;
            EnableDisableControls();
        }

        /// <summary>
        /// If the write fails, the form stays open with the new values already copied into the
        /// fields; no message is shown here.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            if (ValidateInputs() == false)
                return;

            m_originalLicenseFile = txtBoxLicensePath.Text;
            m_serverName = txtBoxServerName.Text;
            m_portNumber = txtBoxPortNumber.Text;
            if (WriteLicenseInfoToRegistry() == false)
                return;
            Close();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            Close();
        }

        private void btnBrowse_Click(object sender, EventArgs e)
        {
            OpenFileDialog openFileDialog = new OpenFileDialog();

            openFileDialog.Filter = "license files (*.lic)|*.lic";
            openFileDialog.FilterIndex = 1;
            openFileDialog.RestoreDirectory = true;

            if (openFileDialog.ShowDialog() == DialogResult.OK)
            {
                // The contents are read before the version check so that the same text can be kept
                // as m_licenseContent.
                string fileContents = CPLicenseManager.GetFileContents(openFileDialog.FileName);
                VersionCheck versionValid = CheckValidVersion(fileContents);

                if (versionValid == VersionCheck.VersionError)
                    return;

                if ((versionValid == VersionCheck.VersionLess) || (versionValid == VersionCheck.VersionGreater))
                {
                    MessageBox.Show("The file '" + openFileDialog.FileName + "' has a version that is not compatible with this application.", "Invalid License File");
                    return;
                }

                if (versionValid == VersionCheck.VersionBlank)
                {
                    if (System.Windows.Forms.DialogResult.No == MessageBox.Show("The file '" + openFileDialog.FileName + "' does not have a version number. You may continue, but you may have unpredictable results.\n\nDo you wish to continue?", "Cannot Find File Version", MessageBoxButtons.YesNo))
                        return;
                }

                // The path and content change together only after every check passes; cancelling
                // the dialog keeps the previous ones.
                txtBoxLicensePath.Text = openFileDialog.FileName;
                m_licenseContent = fileContents;
            }
        }

        /// <summary>
        /// Versions are compared as strings with culture-sensitive CompareTo, not as numbers. With
        /// a current version of "2.1", a license version of "2.0" gives Less. Since both Less and
        /// Greater are rejected, only an exact match is accepted. Error is returned only when
        /// CompareTo reports 0 for two strings that == found different.
        /// </summary>
        private VersionCheck CheckValidVersion(string licenseContent)
        {
            string currentVersion = CPLicenseManager.GetCurrentVersion();
            string version = CPLicenseManager.GetVersion(licenseContent);

            if (String.IsNullOrEmpty(version))
                return VersionCheck.VersionBlank;

            if (version == currentVersion)
                return VersionCheck.VersionEqual;

            if (version.CompareTo(currentVersion) < 0)
                return VersionCheck.VersionLess;

            if (version.CompareTo(currentVersion) > 0)
                return VersionCheck.VersionGreater;

            return VersionCheck.VersionError;
        }

        /// <summary>
        /// The options dialog opens only after the password dialog returns OK, and it is prefilled
        /// with the current flags. HandleServerControls runs first because it may force node-locked
        /// before the enabled state is computed.
        /// </summary>
        private void btnOptions_Click(object sender, EventArgs e)
        {
            LicensePassword pass = new LicensePassword();
            DialogResult SelectedOption = pass.ShowDialog();
            if (SelectedOption == System.Windows.Forms.DialogResult.OK)
            {
                LicenseOptions options = new LicenseOptions(m_useLegacy, m_allowServer);
                if (options.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    m_useLegacy = options.m_useLegacy;
                    m_allowServer = options.m_allowServer;
                    HandleServerControls();     // Call prior to enabling/disabling server controls.
                    EnableDisableControls();
                }
            }
        }

        private string GetLicenseType()
        {
            if (m_serverChecked == true)
                return CPLicenseManager.LICENSETYPE_STRING_SERVER_M;
            else
                return CPLicenseManager.LICENSETYPE_STRING_NODELOCKED_M;
        }

        /// <summary>
        /// Uses the live text boxes, so unsaved server settings can be checked, but the license
        /// content comes from the last import or from the registry.
        /// </summary>
        private void btnDetails_Click(object sender, EventArgs e)
        {
            string licenseType = GetLicenseType();
            string serverName = txtBoxServerName.Text;
            string portNumberString = txtBoxPortNumber.Text;

            LicenseDetails details = new LicenseDetails(licenseType, serverName, portNumberString, m_licenseContent);
            details.ShowDialog();
            if (m_skipToDetails == true)
            {
                Close();
            }
        }

        /// <summary>
        /// Unlike Details, no license content is passed to the borrow dialog.
        /// </summary>
        private void btnBorrow_Click(object sender, EventArgs e)
        {
            string licenseType = GetLicenseType();
            string serverName = txtBoxServerName.Text;
            string portNumberString = txtBoxPortNumber.Text;

            LicenseBorrow borrow = new LicenseBorrow(licenseType, serverName, portNumberString);
            borrow.ShowDialog();
        }

        private void btnCopy_Click(object sender, EventArgs e)
        {
            Clipboard.SetText(this.txtBoxHostIds.Text);
        }

        /// <summary>
        /// Drops everything up to and including the first colon, then matches the 8-4-4-4-12 hex
        /// pattern with optional braces. For example, "HOST:12345678-aaaa-bbbb-cccc-1234567890ab"
        /// sets newString to the part after "HOST:" and returns true.
        /// </summary>
        public static bool IsValidGuidString(string srcString, out string newString)
        {
            newString = srcString;
            int colonIndex = srcString.IndexOf(":");
            if (colonIndex > -1)
            {
                newString = srcString.Remove(0, colonIndex + 1);
            }

            bool retVal = false;
            Regex guidRegEx = new Regex("^(\\{){0,1}[0-9a-fA-F]{8}\\-[0-9a-fA-F]{4}\\-[0-9a-fA-F]{4}\\-[0-9a-fA-F]{4}\\-[0-9a-fA-F]{12}(\\}){0,1}$", RegexOptions.Compiled);
            if (newString != null && guidRegEx.IsMatch(newString))
            {
                retVal = true;
            }
            return retVal;
        }

        /// <summary>
        /// Shows the text modally in a ScrollingMessageBox.
        /// </summary>
        public static void ShowMessageBox(string text, string title)
        {
            ScrollingMessageBox messageBox = new ScrollingMessageBox(text, title);
            messageBox.ShowDialog();
        }


    }
}
