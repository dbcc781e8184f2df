/*
 * Gates the options dialog behind a password. The OK button or the Enter key compares the typed
 * text against passwords generated for today and the previous days. A match sets DialogResult to
 * OK and closes the form; otherwise an error box is shown and the dialog stays open.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace LicenseClientTool
{
    public partial class LicensePassword : Form
    {
        /// <summary>
        /// Counts today as day 0, so a value of 5 accepts passwords for today and the four days
        /// before.
        /// </summary>
        public static int DAYS_FOR_OPTIONS_PASSWORD = 5;

        public LicensePassword()
        {
            InitializeComponent();
        }

        private void btnOk_Click(object sender, EventArgs e)
        {
            HandleOkClick();
        }

        /// <summary>
        /// Builds one string per day from a fixed prefix, a number from the year and a number from
        /// the day of the year, and appends them to the caller's list without clearing it.
        /// </summary>
        private void GetTodaysPasswords(ref List<string> passwords)
        {
            DateTime today = DateTime.Now;
            for (int i = 0; i < DAYS_FOR_OPTIONS_PASSWORD; i++)
            {
                DateTime qaDate = today.AddDays(-i);
                string beginPW = "PRICE*_";
                int pwYear = 105 + qaDate.Year;
                string pwYearStr = pwYear.ToString();
                // DayOfYear runs from 1 to 366, so this value always lies between 19 and 749 and
                // never carries a minus sign.
                int qaYesterday = 751 - (qaDate.DayOfYear * 2);
                string qaYesterdayStr = qaYesterday.ToString();
                string password = beginPW + pwYearStr + qaYesterdayStr;
                passwords.Add(password);
            }
        }

        /// <summary>
        /// The comparison is exact and case-sensitive; on a mismatch the form stays open so the
        /// user can try again.
        /// </summary>
        private void HandleOkClick()
        {
            List<string> allPasswords = new List<string>();
            GetTodaysPasswords(ref allPasswords);
            string newpassword1 = textBoxPassword.Text;
            foreach (string tempPW in allPasswords)
            {
                if (newpassword1 == tempPW)
                {
                    this.DialogResult = DialogResult.OK;
                    this.Close();
                    return;
                }
            }

            MessageBox.Show("The password was invalid.", "Invalid Password", MessageBoxButtons.OK, MessageBoxIcon.Hand);
        }

        private void LicensePassword_Load(object sender, EventArgs e)
        {
            this.ActiveControl = textBoxPassword;
        }

        /// <summary>
        /// Enter runs the same check as OK, and Escape closes the form with Cancel.
        /// </summary>
        private void textBoxPassword_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Enter)
            {
                HandleOkClick();
            }
            if (e.KeyCode == Keys.Escape)
            {
                this.DialogResult = System.Windows.Forms.DialogResult.Cancel;
                this.Close();
            }
        }

        /// <summary>
        /// Lists the same generated strings, one per line, in a message box.
        /// </summary>
        private void button1_Click(object sender, EventArgs e)
        {
            List<string> allPasswords = new List<string>();
            GetTodaysPasswords(ref allPasswords);
            string msg = "";
            foreach (string tempPW in allPasswords)
            {
                msg += tempPW + Environment.NewLine;
            }
            MessageBox.Show(msg);
        }


    }
}
