using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;
using EMViewerViewModel.ViewModel;

namespace EMViewerTree
{
    /// <summary>
    /// A tree of view-models (anything with Children and Name) inside a user control. The window
    /// that holds it sets a MapperViewModel as its DataContext; the control then shows its tree
    /// from the mapper's main view-model.
    /// </summary>
    public abstract class MapperTreeControl : UserControl
    {
        protected readonly TreeView Tree = new TreeView();

        protected MapperTreeControl()
        {
            Tree.ItemTemplate = (DataTemplate)XamlReader.Parse(
                "<HierarchicalDataTemplate xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' ItemsSource='{Binding Children}'>" +
                "<TextBlock Text='{Binding Name}'/></HierarchicalDataTemplate>");
            Content = Tree;
            DataContextChanged += (s, e) => { if (Mapper != null) Tree.ItemsSource = Items(Mapper.Main); };
        }

        protected MapperViewModel Mapper { get { return DataContext as MapperViewModel; } }

        protected abstract System.Collections.IEnumerable Items(MainWindowViewModel main);

        protected object Selected { get { return Tree.SelectedItem; } }

        /// <summary>Lets the selected item be dragged onto a WBS tree.</summary>
        protected void MakeDragSource()
        {
            Tree.PreviewMouseMove += (s, e) =>
            {
                if (e.LeftButton == MouseButtonState.Pressed && Tree.SelectedItem != null)
                    DragDrop.DoDragDrop(Tree, new DataObject(typeof(object), Tree.SelectedItem), DragDropEffects.Copy);
            };
        }

        /// <summary>The WBS element under a drop, or Guid.Empty.</summary>
        protected static Guid WbsUnder(DragEventArgs e)
        {
            FrameworkElement fe = e.OriginalSource as FrameworkElement;
            WbsElementViewModel ele = fe == null ? null : fe.DataContext as WbsElementViewModel;
            return ele == null ? Guid.Empty : ele.UniqueId;
        }
    }

    /// <summary>The global cost-object tree, a drag source for mapping by kind.</summary>
    public class GCOTree : MapperTreeControl
    {
        public GCOTree() { MakeDragSource(); }
        protected override System.Collections.IEnumerable Items(MainWindowViewModel main) { return main.GcoTree.Children; }
    }

    /// <summary>The WBS on which a pattern is recorded by dropping global items.</summary>
    public class WbsPatternCreate : MapperTreeControl
    {
        public WbsPatternCreate()
        {
            Tree.AllowDrop = true;
            Tree.Drop += (s, e) =>
            {
                Guid wbsId = WbsUnder(e);
                if (Mapper == null || wbsId == Guid.Empty) return;
                Mapper.PatternMode = true;
                Mapper.Drop(e.Data.GetData(typeof(object)), wbsId);
            };
        }

        protected override System.Collections.IEnumerable Items(MainWindowViewModel main) { return main.WbsTree.Children; }

        public void ClearPattern()
        {
            if (Mapper != null) Mapper.ClearPattern();
        }
    }

    /// <summary>The PBS, where the cost object a pattern is applied to is chosen.</summary>
    public class COTreePatternApply : MapperTreeControl
    {
        protected override System.Collections.IEnumerable Items(MainWindowViewModel main) { return main.PbsTree.Children; }

        public Guid SelectedCostObjectId
        {
            get { TPCostObjectViewModel co = Selected as TPCostObjectViewModel; return co == null ? Guid.Empty : co.CostObjectId; }
        }
    }

    /// <summary>
    /// The WBS, where the element the pattern starts from is chosen; a double click applies the
    /// pattern to the cost object chosen in the window's COTreePatternApply.
    /// </summary>
    public class WbsPatternApply : MapperTreeControl
    {
        public WbsPatternApply()
        {
            Tree.MouseDoubleClick += (s, e) =>
            {
                WbsElementViewModel wbs = Selected as WbsElementViewModel;
                PatternApply window = Window.GetWindow(this) as PatternApply;
                if (Mapper == null || wbs == null || window == null) return;
                Mapper.ApplyPattern(wbs.UniqueId, window.myCOTree.SelectedCostObjectId);
            };
        }

        protected override System.Collections.IEnumerable Items(MainWindowViewModel main) { return main.WbsTree.Children; }
    }
}
