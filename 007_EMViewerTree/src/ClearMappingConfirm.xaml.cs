using System.Windows;
using System.Windows.Controls;

namespace EMViewerTree
{
    /// <summary>
    /// confirm user wants to clear the map data for the selected Activity
    /// </summary>
    public partial class ClearMappingConfirm : Window
    {
        /// <summary>
        /// This becomes true only through the Cancel button or Escape, because that button has
        /// IsCancel set. Closing by the title bar leaves it false.
        /// </summary>
        public bool isCancled;
        /// <summary>
        /// This is read from the check box only when OK is pressed.
        /// </summary>
        public bool incChildren;

        /// <summary>
        /// constructor
        /// </summary>
        public ClearMappingConfirm(Window owner)
        {
            this.InitializeComponent();

            isCancled = false;
            incChildren = false;

            // put this new form in the middle of the owner form
            this.Owner = owner;
        }

        /// <summary>
        /// Should the check box whether to remove child activity maps or not be displayed
        /// </summary>
        public void DisplayIncludeChildren(bool dispIncChildren)
        {
            // Hidden keeps the check box's layout space, so the dialog size does not change.
            if (dispIncChildren)
                ckbx_ClearMapping.Visibility = Visibility.Visible;
            else
                ckbx_ClearMapping.Visibility = Visibility.Hidden;
        }

        /// <summary>
        /// user wants to remove the activity map, check if parent only or inlcude parent && children
        /// </summary>
        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            // IsChecked is a nullable bool, and comparing it to true maps null to false.
            this.incChildren = ckbx_ClearMapping.IsChecked == true;
            this.Close();
        }

        /// <summary>
        /// user opted not to remove the activity map
        /// </summary>
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            this.isCancled = true;
            this.Close();
        }
    }
}
