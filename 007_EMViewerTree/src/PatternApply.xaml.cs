/*
 * Window whose constructor loads its XAML content and makes the given window its owner.
 */
using System.Windows;
using System.Windows.Controls;

namespace EMViewerTree
{
    /// <summary>
    /// Interaction logic for PatternApply.xaml
    /// </summary>
    public partial class PatternApply : Window
    {
        public PatternApply(Window owner)
        {
            InitializeComponent();
            Owner = owner;
        }
    }
}
