/*
 * The base class for WBS tree nodes. It holds a parent, observable children and a messenger. While
 * CheckParent is true, only leaf nodes can be selected. Selecting a WbsElementViewModel sends its
 * UniqueId as "WbsCopyWbsElementSelected". IsExpanded is read-only, true for element nodes and
 * false for others, so element nodes always appear expanded. SetCheckParent pushes the flag down
 * the whole subtree.
 */
using System.Collections.ObjectModel;
using MvvmFoundation.Wpf;
using EMViewerLib.Domain;

namespace EMViewerViewModel.ViewModel
{
    public class WbsTreeViewItemViewModel : ObservableObject
    {
        readonly ObservableCollection<WbsTreeViewItemViewModel> _children;
        readonly WbsTreeViewItemViewModel _parent;

        private Messenger myMsg;
        /// <summary>
        /// When true, attempts to change IsSelected on a node that has children are ignored.
        /// </summary>
        private bool CheckParent;

        private bool _isSelected;
        private bool _isExpanded;

        protected WbsTreeViewItemViewModel(WbsTreeViewItemViewModel parent, Messenger msg)
        {
            _parent = parent;
            _children = new ObservableCollection<WbsTreeViewItemViewModel>();
            myMsg = msg;

            CheckParent = true;
        }

        protected WbsTreeViewItemViewModel()
        {
            _parent = null;
            myMsg = null;
            _children = new ObservableCollection<WbsTreeViewItemViewModel>();
            
            CheckParent = true;
        }

        /***********************************************************
         * Public Functions
        ***********************************************************/

        public ObservableCollection<WbsTreeViewItemViewModel> Children
        {
            get { return _children; }
        }

        public bool IsSelected
        {
            get { return _isSelected; }
            set
            {
                // Returns before any change or event, so a parent node silently stays unselected
                // while CheckParent is set.
                if (this.Children.Count > 0 && CheckParent == true)
                { return; }

                if (value != _isSelected)
                {

                    _isSelected = value;
                    RaisePropertyChanged("IsSelected");

                    if (_isSelected == true)
                    {
                        if (this is WbsElementViewModel)
                        {
                            WbsElementViewModel wEle = (WbsElementViewModel)this;

                            // The cast makes UniqueId resolve to WbsElementViewModel's property,
                            // which returns the wrapped element's id.
                            myMsg.NotifyColleagues("WbsCopyWbsElementSelected", wEle.UniqueId);
                        }
                    }
                }
            }
        }

        public bool IsExpanded
        {
            get {
                _isExpanded = false;

                if (this is WbsElementViewModel)
                { _isExpanded = true; }
                    
                return _isExpanded; 
            }
        }

        #region Children
        protected virtual void LoadChildren()
        {
            // No-op
        }
        #endregion // Children

        // Returns the TreeViewModel with IsSelected true
        public WbsTreeViewItemViewModel GetSelectedWbsTreeView()
        {
            // Pre-order search: the node itself, then each child subtree in order. It returns the
            // first selected node found, or null.
            if (IsSelected == true)
            { return this; }

            WbsTreeViewItemViewModel TVIVM = null;
            foreach (WbsTreeViewItemViewModel ele in Children)
            {
                TVIVM = ele.GetSelectedWbsTreeView();
                if (TVIVM != null)
                { break; }
            }

            return TVIVM;
        }

        /// <summary>
        /// Each child must be a WbsElementViewModel, or the cast throws InvalidCastException.
        /// </summary>
        public void SetCheckParent(bool checkParent)
        {
            CheckParent = checkParent;

            foreach (WbsTreeViewItemViewModel childTI in _children)
            {
                ((WbsElementViewModel)childTI).SetCheckParent(checkParent);
            }
        }
    }
}
