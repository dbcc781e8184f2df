/*
 * Modal dialog in which the user picks a project from a grid. Its DataContext must be a
 * SelectProjectViewModel, because the handlers cast to it. Selecting a row pushes the row's index
 * into that view model, opening or double-clicking just closes, and the Close button clears the
 * selection before closing.
 */
namespace TrueConverter
{
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using TrueConverter.ViewModels;

    /// <summary>
    /// Interaction logic for SelectProject.xaml
    /// </summary>
    public partial class SelectProject : Window
    {
        public SelectProject(MainViewModel inMV)
        {
            this.InitializeComponent();
            IsCancled = false;
        }

        public bool IsCancled { get; set; }
        public string SelectedProject { get; set; }

        // Event Handlers
        private void OnGridRowDoubleClick(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void Open_Button_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void Close_Button_Click(object sender, RoutedEventArgs e)
        {
            SelectProjectViewModel vm = (SelectProjectViewModel)this.DataContext;
            vm.ClearSelectedProject();

            Close();
        }

        private void OnItemSelected(object sender, SelectionChangedEventArgs e)
        {
            DataGrid dg = sender as DataGrid;
            int iIdx = dg.SelectedIndex;
            // Holds the row index as text; DataGrid reports -1 when nothing is selected, so this
            // can be "-1".
            this.SelectedProject = iIdx.ToString();

            SelectProjectViewModel vm = (SelectProjectViewModel)this.DataContext;
            // The view model receives the same index as an int, so it can read the chosen row
            // after the dialog closes.
            vm.SelectedIndex = iIdx;
        }

        private void Open_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            Close();
        }
    }
}
