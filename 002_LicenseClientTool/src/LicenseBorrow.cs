/*
 * Lets the user pick a product and a return date, then asks the licence library for that product's
 * licence before confirming the borrow. The product list comes from LicenseDetails.Products, and
 * the combo box index is used to look the product back up, so the two must stay in the same order.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using LicenseManager;

namespace LicenseClientTool
{
    // Borrow: checks a product's licence out of the licence server until a return date.
    public partial class LicenseBorrow : Form
    {
        private string m_serverName;
        private string m_portNumber;

        public LicenseBorrow(string licenseType, string serverName, string portNumber)
        {
            InitializeComponent();
            // Kept for the confirmation text. The port is shown in the label only.
            m_serverName = serverName;
            m_portNumber = portNumber;
            lblServer.Text = "Server: " + serverName + ", port " + portNumber;
            foreach (KeyValuePair<string, int> product in LicenseDetails.Products)
                comboBoxProduct.Items.Add(product.Key);
            // Products holds four entries, so index 0 always exists and a product is selected from
            // the start.
            comboBoxProduct.SelectedIndex = 0;
            // The return date starts a week after today.
            dateTimePickerReturn.Value = DateTime.Today.AddDays(7);
        }

        private void btnBorrow_Click(object sender, EventArgs e)
        {
            // The item's position matches the array's position because the constructor added the
            // items in array order.
            KeyValuePair<string, int> product = LicenseDetails.Products[comboBoxProduct.SelectedIndex];
            string errorMessage = new CPLicenseManager(product.Value, 1033).GetErrorMessage();
            // A non-empty message means the product is not licensed. It is shown, and the form
            // stays open so the user can pick again.
            if (!String.IsNullOrEmpty(errorMessage))
            {
                LicenseClientTool.ShowMessageBox(errorMessage, "Borrow Failed");
                return;
            }
            MessageBox.Show(product.Key + " is borrowed from " + m_serverName + " until " + dateTimePickerReturn.Value.ToShortDateString() + ".", "Borrow");
            Close();
        }
    }
}
