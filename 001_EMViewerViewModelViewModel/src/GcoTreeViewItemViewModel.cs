/*
 * Serves as the shared base for the tree items: each instance owns a child collection, keeps its
 * parent and messenger, and gets a fresh Guid. Subclasses fill Children by overriding LoadChildren
 * and calling it themselves, because the base constructors never call it. Selection lookup, search
 * by id and highlighting all walk the tree recursively from the node they are called on downward.
 * Highlight state reaches bindings as colour-name strings announced through property-change
 * notifications.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using EMViewerLib.Domain;
using MvvmFoundation.Wpf;

namespace EMViewerViewModel.ViewModel
{
    public class GcoTreeViewItemViewModel : ObservableObject
    {
        #region Private Declarations
        private readonly ObservableCollection<GcoTreeViewItemViewModel> _children;
        private readonly GcoTreeViewItemViewModel _parent;
        private Messenger myMsg;
        private bool _isSelected;
        private bool _isExpanded;
        private string backgroundColor;
        private string foregroundColor;

        public Guid UniqueId { get; set; }
        #endregion

        #region Constructor
        protected GcoTreeViewItemViewModel(GcoTreeViewItemViewModel parent, Messenger msg)
        {
            _parent = parent;
            myMsg = msg;

            // Lookups and highlighting match nodes by this id, not by reference, so each instance
            // needs its own.
            UniqueId = Guid.NewGuid();

            _children = new ObservableCollection<GcoTreeViewItemViewModel>();
            // Every item starts unhighlighted, with a white background and black text.
            TurnBackgroundHighlightOff();
            TurnForegroundHighlightOff();
        }

        protected GcoTreeViewItemViewModel()
        {
            _parent = null;
            myMsg = null;

            _children = new ObservableCollection<GcoTreeViewItemViewModel>();
            TurnBackgroundHighlightOff();
            TurnForegroundHighlightOff();
        }
        #endregion

        #region Properties
        public ObservableCollection<GcoTreeViewItemViewModel> Children
        {
            get { return _children; }
        }

        /// <summary>
        /// Empty by default; GcoSystemFolderViewModel and GcoTopTreeItem override it and call it
        /// from their constructors.
        /// </summary>
        protected virtual void LoadChildren()
        {
        }

        public bool IsSelected
        {
            get { return _isSelected; }
            set
            {
                // Raises a notification only on a real change, so setting the same value twice
                // raises nothing.
                if (value != _isSelected)
                {
                    _isSelected = value;
                    RaisePropertyChanged("IsSelected");
                }
            }
        }

        public bool IsExpanded
        {
            get
            {
                // Recomputed on every read from the runtime type: cost-object and system-folder
                // items report expanded, while the root and any other type report collapsed.
                _isExpanded = false;

                if (this is GcoCostObjectViewModel)
                {
                    _isExpanded = true;
                }

                if (this is GcoSystemFolderViewModel)
                {
                    _isExpanded = true;
                }
                return _isExpanded;
            }
        }
        public string TBBackground
        {
            get
            {
                return backgroundColor;
            }
            private set
            {
            }
        }

        public string TBForeground
        {
            get
            {
                return foregroundColor;
            }
            private set
            {
            }
        }
        #endregion

        /// <summary>
        /// Depth-first pre-order search that checks this node first, then each child's subtree in
        /// order, and stops at the first non-null hit; it returns null when the id is absent.
        /// </summary>
        public GcoTreeViewItemViewModel GetTreeViewById(Guid Id)
        {
            if (UniqueId == Id)
                return this;

            GcoTreeViewItemViewModel TreeView = null;

            foreach (var item in Children)
            {
                TreeView = item.GetTreeViewById(Id);
                if (TreeView != null)
                {
                    break;
                }
            }

            return TreeView;
        }

        /// <summary>
        /// Uses the same order, so when several items are selected the first one met wins; for
        /// example, a selected grandchild under the first child is returned before a selected
        /// second child.
        /// </summary>
        public GcoTreeViewItemViewModel GetSelectedGcoTreeView()
        {
            if (IsSelected == true)
                return this;

            GcoTreeViewItemViewModel TreeView = null;

            foreach (var item in Children)
            {
                TreeView = item.GetSelectedGcoTreeView();
                if (TreeView != null)
                {
                    break;
                }
            }
            return TreeView;
        }

        public GcoTreeViewItemViewModel GetParent()
        {
            return _parent;
        }

        /// <summary>
        /// Gives the same result as GetTreeViewById for any id, through the same recursive walk.
        /// </summary>
        public GcoTreeViewItemViewModel GetGcoTreeviewById(Guid Id)
        {
            if (UniqueId == Id)
                return this;

            GcoTreeViewItemViewModel TreeView = null;

            foreach (var item in Children)
            {
                TreeView = item.GetGcoTreeviewById(Id);
                if (TreeView != null)
                {
                    break;
                }
            }

            return TreeView;
        }

        public void TurnBackgroundHighlightOn()
        {
            backgroundColor = "Blue";
            RaisePropertyChanged("TBBackground");
        }

        public void TurnBackgroundHighlightOff()
        {
            backgroundColor = "White";
            RaisePropertyChanged("TBBackground");
        }

        public void TurnForegroundHighlightOn()
        {
            foregroundColor = "White";
            RaisePropertyChanged("TBForeground");
        }

        public void TurnForegroundHighlightOff()
        {
            foregroundColor = "Black";
            RaisePropertyChanged("TBForeground");
        }

        /// <summary>
        /// Sets every node in this subtree either on or off, so highlights left from an earlier
        /// call are cleared. Membership is tested by UniqueId, and each node scans the whole list,
        /// so the cost grows with node count times list length. An empty list turns every highlight
        /// off.
        /// </summary>
        public void HightlightTree(List<GcoTreeViewItemViewModel> selectedElements)
        {
            if ((selectedElements.Where(z => z.UniqueId == this.UniqueId).Count()) > 0)
            {
                TurnBackgroundHighlightOn();
                TurnForegroundHighlightOn();
            }
            else
            {
                TurnBackgroundHighlightOff();
                TurnForegroundHighlightOff();
            }

            foreach (var item in Children)
            {
                item.HightlightTree(selectedElements);
            }
        }
    }
}
