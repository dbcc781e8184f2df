/*
 * Dialog for choosing one WBS name from a combo box. Button clicks and selection changes are
 * forwarded to a SelectWbsViewModel, and CloseForm, from ISelectWbs, closes the window on request.
 * SetVM has to be called before any event fires, because the handlers use myVM without a check.
 */
namespace TrueConverter
{
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Documents;
    using TrueConverter.ViewModels;

    /// <summary>
    /// Interaction logic for SelectWbs.xaml
    /// </summary>
    public partial class SelectWbs : Window, ISelectWbs
    {
        public SelectWbs()
        {
            this.InitializeComponent();
        }

        private SelectWbsViewModel myVM;
        private List<string> wbsNames;

        // Event Handlers
        private void OK_Click(object sender, RoutedEventArgs e)
        {
            myVM.OKClicked();
        }

        private void Cancel_Click(object sender, RoutedEventArgs e)
        {
            myVM.CancelClicked();
        }

        private void cbx_wbsNames_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ComboBox cb = sender as ComboBox;
            if(cb != null)
            {
                // A cleared selection gives null through the ?. operator rather than throwing.
                myVM.curSelected = cb.SelectedItem?.ToString();
            }
        }

        #region from interface ISelectWbs
        public void SetWbsNamesList(List<string> names)
        {
            this.wbsNames = names;
            this.cbx_wbsNames.DataContext = wbsNames;
            // When the list has items, selecting index 0 raises SelectionChanged, so the first
            // name becomes myVM.curSelected without the user touching the box. This is why
            // MainWindow calls SetVM before the names are set.
            this.cbx_wbsNames.SelectedIndex = 0;            
        }
        
        public void SetVM(SelectWbsViewModel inVM)
        {
            this.myVM = inVM;
        }

        public void CloseForm()
        {
            Close();
        }

        #endregion
    }
}
