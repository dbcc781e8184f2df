/*
 * Builds a read-only text report of the licence settings it is handed, then one line per product
 * saying whether that product is licensed. For a server licence the report shows the server and
 * port. For any other type it compares the version read from the licence content with the
 * application's own version. Products also feeds LicenseBorrow's product list, so entries added
 * here appear there too.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using LicenseManager;

namespace LicenseClientTool
{
    // Check License: shows the chosen licence settings and, for each product, whether its licence checks out.
    public partial class LicenseDetails : Form
    {
        // The products whose licences the licence library knows, by the name shown.
        public static readonly KeyValuePair<string, int>[] Products =
        {
            new KeyValuePair<string, int>("TrueMapper", CPLicenseManager.FRAMEWORK_ENTITY_TYPE_TRUEMAPPER_M),
            new KeyValuePair<string, int>("TrueExplorer", CPLicenseManager.FRAMEWORK_ENTITY_TYPE_TRUEEXPLORER_M),
            new KeyValuePair<string, int>("EvroRix", CPLicenseManager.FRAMEWORK_ENTITY_TYPE_EVRORIX_M),
            new KeyValuePair<string, int>("BOE Express", CPLicenseManager.FRAMEWORK_ENTITY_TYPE_BOEEXPRESS_M)
        };

        /// <summary>
        /// Filled by the constructor and read only when the form loads, so the report reflects the
        /// values passed in at creation.
        /// </summary>
        private string m_licenseType;
        private string m_serverName;
        private string m_portNumber;
        private string m_licenseContent;

        public LicenseDetails(string licenseType, string serverName, string portNumber, string licenseContent)
        {
            InitializeComponent();
            m_licenseType = licenseType;
            m_serverName = serverName;
            m_portNumber = portNumber;
            m_licenseContent = licenseContent;
        }

        private void LicenseDetails_Load(object sender, EventArgs e)
        {
            List<string> lines = new List<string>();
            lines.Add("License type: " + m_licenseType);
            // Server licences are identified by comparing exact strings with the library's
            // constant.
            if (m_licenseType == CPLicenseManager.LICENSETYPE_STRING_SERVER_M)
            {
                lines.Add("Server: " + m_serverName + ", port " + m_portNumber);
            }
            else
            {
                // A null or empty version is shown as "none", next to the application's version
                // for comparison.
                string version = CPLicenseManager.GetVersion(m_licenseContent);
                lines.Add("License version: " + (String.IsNullOrEmpty(version) ? "none" : version) + " (this application: " + CPLicenseManager.GetCurrentVersion() + ")");
            }
            // The empty entry becomes a blank line between the settings and the product list.
            lines.Add("");
            foreach (KeyValuePair<string, int> product in Products)
            {
                string errorMessage;
                // An exception from one product is caught, so the remaining products are still
                // listed. The exception's message takes the place of the error text.
                try
                {
                    errorMessage = new CPLicenseManager(product.Value, 1033).GetErrorMessage();
                }
                catch (Exception ex)
                {
                    errorMessage = ex.Message;
                }
                // An empty message reads "licensed", for example "TrueMapper: licensed". Any other
                // text is shown as the reason.
                lines.Add(product.Key + ": " + (String.IsNullOrEmpty(errorMessage) ? "licensed" : errorMessage));
            }
            // Each entry becomes its own line in the multi-line box.
            txtBoxDetails.Text = string.Join(Environment.NewLine, lines.ToArray());
            // Leaves no text selected and puts the caret at the start.
            txtBoxDetails.Select(0, 0);
        }
    }
}
