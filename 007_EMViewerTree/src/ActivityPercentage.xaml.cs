using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;

namespace EMViewerTree
{
    /// <summary>
    /// get an activity percentage from the user
    /// </summary>
    public partial class ActivityPercentage : Window
    {
        /// <summary>
        /// This is set in Window_Closing: the parsed number when accepted, and -1 when canceled.
        /// There is no range check, so values like "150" or "-5" are returned as typed.
        /// </summary>
        public double PercentValue { get; set; }
        /// <summary>
        /// This starts true so that closing by the title bar counts as a cancel.
        /// </summary>
        public bool UserCanceled { get; set; }

        /// <summary>
        /// constructor
        /// </summary>
        public ActivityPercentage(Window owner)
        {
            InitializeComponent();

            ActPer_Enter.IsEnabled = true;
            ActPer_Cancel.IsEnabled = true;
            // The default is 100, and it is selected so that typing replaces it.
            ActPer_Percentage.Text = "100";
            ActPer_Percentage.CaretIndex = ActPer_Percentage.Text.Length;
            //  and focus the percentage
            ActPer_Percentage.Focus();
            //  Make the default condition of the are the user wants to cancel
            UserCanceled = true;

            // put this new form in the middle of the owner form
            Owner = owner;

            ActPer_Percentage.SelectAll();
        }

        /// <summary>
        /// is a cleanup operation possible
        /// </summary>
        void Window_Closed(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// if the user has accepted a percentage make sure the input is valid
        /// </summary>
        void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (!this.UserCanceled)
            {
                // On a parse failure the close is canceled and the dialog stays open with
                // PercentValue at 0. UserCanceled stays false, so only the Cancel button, which
                // resets it, will close the window after that.
                double value = 0;
                //  make sure the string resolves to a number, if not then do not close
                if (!double.TryParse(this.ActPer_Percentage.Text, out value))
                    e.Cancel = true;

                //  if the input value is a number the set the return value
                this.PercentValue = value;
            }
            else
                this.PercentValue = -1;
        }

        /// <summary>
        /// user has entered a value, close with that value if valid
        /// </summary>
        private void ActPer_Enter_Click(object sender, RoutedEventArgs e)
        {
            this.UserCanceled = false;

            //  always close the window
            Close();
        }

        /// <summary>
        /// Cancel
        /// </summary>
        private void ActPer_Cancel_Click(object sender, RoutedEventArgs e)
        {
            this.UserCanceled = true;

            // just close without change
            Close();
        }

        private void ActPer_Percentage_TextChanged(object sender, System.Windows.Controls.TextChangedEventArgs e)
        {

        }

        private void ActPer_Percentage_KeyUp(object sender, System.Windows.Input.KeyEventArgs e)
        {
            // Return acts the same as the Enter button.
            if (e.Key == Key.Return)
            {
                UserCanceled = false;

                //  always close the window
                Close();
            }
        }
    }
}
