/*
 * Window that takes an owner window at construction and forwards its clear-pattern button click to
 * myTreeCopy's ClearPattern method.
 */
using System.Windows;
using System.Windows.Controls;


namespace EMViewerTree
{
    /// <summary>
    /// Interaction logic for PatternCreate.xaml
    /// </summary>
    public partial class PatternCreate : Window
    {
        public PatternCreate(Window owner)
        {
            InitializeComponent();
            Owner = owner;
        }

        private void ClearPattern_Click(object sender, RoutedEventArgs e)
        {
            myTreeCopy.ClearPattern();
        }
    }
}
