/*
 * A tree node base for a WPF tree view. Each node holds a parent link, an observable list of
 * children, a messenger, a log and a shared environment-variable dictionary. Most public
 * operations are depth-first recursions over Children: search, expansion save and restore,
 * highlighting and clearing. Selecting a node of a known subtype broadcasts the cost object id
 * that tree views and tabs react to. Expanding a node also expands each of its ancestors up to the
 * root.
 */
using EMViewerLib.Domain;
using EMViewerLib.DAL;
using MvvmFoundation.Wpf;
using LaunchPadUtility;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Linq;

namespace EMViewerViewModel.ViewModel
{
    public class TreeViewItemViewModel : INotifyPropertyChanged
    {
        readonly ObservableCollection<TreeViewItemViewModel> _children;
        readonly TreeViewItemViewModel _parent;
        private Messenger myMsg;
        private EMViewerLib.Domain.IEMVLog log;
        /// <summary>
        /// This is the same dictionary reference for every node once SetEnvVars has run on an
        /// ancestor.
        /// </summary>
        private SortedDictionary<String, String> envVars;
        private IImageHandler myImgHandler;
        private bool _isSelected;
        private bool _isExpanded;
        /// <summary>
        /// Colour names are stored as plain strings, such as "Blue" or "Black", and exposed through
        /// TBBackground and TBForeground for binding.
        /// </summary>
        private string backgroundColor;
        private string foregroundColor;

        public Guid UniqueId { get; set; }

        public SortedDictionary<String, String> GetEnvVars()
        {
            return envVars;
        }

        protected IImageHandler GetImageHandler()
        {
            return myImgHandler;
        }

        /// <summary>
        /// Passes the same dictionary object down the whole subtree, so all descendants share one
        /// instance rather than copies.
        /// </summary>
        public void SetEnvVars(SortedDictionary<String, String> inEnvVars)
        {
            this.envVars = inEnvVars;

            foreach (var c in Children)
            {
                c.SetEnvVars(inEnvVars);
            }
        }

        /// <summary>
        /// Children are not loaded here; the base LoadChildren does nothing, and subclasses fill
        /// Children themselves.
        /// </summary>
        protected TreeViewItemViewModel(TreeViewItemViewModel parent, Messenger msg, SortedDictionary<String, String> inEnvVars, IImageHandler inIH, IEMVLog inlog)
        {
            _parent = parent;
            _children = new ObservableCollection<TreeViewItemViewModel>();
            myMsg = msg;
            log = inlog;

            // Guid.Empty stays the id until a subclass or caller sets it, so nodes that never get
            // one all share it in id lookups.
            UniqueId = Guid.Empty;
            _isExpanded = false;
            envVars = inEnvVars;
            myImgHandler = inIH;

            // Raises PropertyChanged before any handler can be attached; the null check in
            // OnPropertyChanged makes that harmless.
            TurnBackgroundHighlightOff();
            TurnForegroundHighlightOff();
        }

        public ObservableCollection<TreeViewItemViewModel> Children
        {
            get { return _children; }
        }

        public TreeViewItemViewModel Parent
        {
            get { return _parent; }
        }

        public bool IsSelected
        {
            get { return _isSelected; }
            // Log and notify only on a real change; setting the same value only writes a log line.
            // Deselecting sends no message.
            set
            {
                if (value != _isSelected)
                {
                    _isSelected = value;
                    log.AddMessage("TreeViewItemViewModel.IsSelected Item ID: " + UniqueId.ToString() + " Item type = " + GetType().FullName + " just changed to: " + _isSelected.ToString(), "Super Verbose");
                    OnPropertyChanged("IsSelected");

                    if (_isSelected)
                    {
                        // The subtype checks decide which cost object id is broadcast. A cost
                        // object sends its own id, while activities and resources send their
                        // parent's. Nodes of any other type send nothing.
                        if (this is TPCostObjectViewModel)
                        {
                            TPCostObjectViewModel costObject = (TPCostObjectViewModel)this;
                            log.AddMessage("TreeViewItemViewModel.IsSelected Item ID: " + UniqueId.ToString() + " Item type = " + GetType().FullName + " CO selected with CO ID: " + costObject.CostObjectId.ToString(), "Super Verbose");

                            myMsg.NotifyColleagues("COTreeItemSelected", costObject.CostObjectId);
                            myMsg.NotifyColleagues("PbsTreeItemSelected", costObject.CostObjectId);
                        }
                        else if (this is TPActivityViewModel)
                        {
                            TPActivityViewModel act = (TPActivityViewModel)this;
                            log.AddMessage("TreeViewItemViewModel.IsSelected Item ID: " + UniqueId.ToString() + " Item type = " + GetType().FullName + " Activity selected with CO ID: " + act.GetParentCOId().ToString(), "Super Verbose");

                            myMsg.NotifyColleagues("COTreeItemSelected", act.GetParentCOId());
                            myMsg.NotifyColleagues("PbsTreeItemSelected", act.GetParentCOId());
                        }
                        else if (this is TPResourceViewModel)
                        {
                            TPResourceViewModel res = (TPResourceViewModel)this;
                            log.AddMessage("TreeViewItemViewModel.IsSelected Item ID: " + UniqueId.ToString() + " Item type = " + GetType().FullName + " Resource selected with CO ID: " + res.GetParentCOId().ToString(), "Super Verbose");

                            myMsg.NotifyColleagues("COTreeItemSelected", res.GetParentCOId());
                            myMsg.NotifyColleagues("PbsTreeItemSelected", res.GetParentCOId());
                        }
                        else if (this is TPActivitiesViewModel)
                        {
                            TPActivitiesViewModel acts = (TPActivitiesViewModel)this;
                            log.AddMessage("TreeViewItemViewModel.IsSelected Item ID: " + UniqueId.ToString() + " Item type = " + GetType().FullName + " **Activities** selected with CO ID: " + acts.GetParentCOId().ToString(), "Super Verbose");

                            myMsg.NotifyColleagues("COTreeItemSelected", acts.GetParentCOId());
                            // Selecting the activities folder updates the cost object view but
                            // sends ClearTabData instead of PbsTreeItemSelected.
                            myMsg.NotifyColleagues("ClearTabData");
                        }
                    }
                    else
                    {
                        log.AddMessage("TreeViewItemViewModel.IsSelected turned **OFF** Item ID: " + UniqueId.ToString() + " Item type = " + GetType().FullName + " just changed to: " + _isSelected.ToString(), "Super Verbose");
                    }
                }
                else
                {
                    log.AddMessage("TreeViewItemViewModel.IsSelected set to same value it was before Item ID: " + UniqueId.ToString() + " Item type = " + GetType().FullName + " just changed to: " + _isSelected.ToString(), "Super Verbose");
                }
            }
        }

        public bool IsExpanded
        {
            get { return _isExpanded; }
            set
            {
                if (_isExpanded != value)
                {
                    _isExpanded = value;

                    // Records the activities folder's state on its cost object parent, so
                    // ExpandedMap can save it as the second flag.
                    if (this is TPActivitiesViewModel)
                    {
                        TPActivitiesViewModel act = (TPActivitiesViewModel)this;
                        if (act._parent is TPCostObjectViewModel)
                        {
                            TPCostObjectViewModel co = (TPCostObjectViewModel)act._parent;
                            co.ActsExpanded = _isExpanded;
                        }
                    }

                    // Expanding or collapsing one activity under a cost object applies the same
                    // state to every child of that cost object. The recursion stops because each
                    // sibling changes at most once, and later calls find the value already set.
                    if (this is TPActivityViewModel)
                    {
                        TPActivityViewModel actIsParent = (TPActivityViewModel)this;
                        if (actIsParent.Parent is TPCostObjectViewModel)
                        {
                            TPCostObjectViewModel co = (TPCostObjectViewModel)actIsParent.Parent;

                            foreach (TreeViewItemViewModel tvivm in co.Children)
                            {
                                tvivm.IsExpanded = _isExpanded;
                            }
                        }
                    }

                    OnPropertyChanged("IsExpanded");
                }

                // This runs even when the value did not change. Setting true therefore walks up
                // and expands every ancestor to the root, while collapsing never affects the
                // parents.
                if (_isExpanded == true && _parent != null)
                {
                    _parent.IsExpanded = _isExpanded;
                }
            }
        }

        public string TBBackground
        {
            get { return backgroundColor; }
            private set { }
        }

        public string TBForeground
        {
            get { return foregroundColor; }
            private set { }
        }

        #region Children

        protected virtual void LoadChildren()
        {
            // No-op
        }

        #endregion // Children

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Uses a null check so that raising with no subscribers, as happens during construction,
        /// does nothing.
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (this.PropertyChanged != null)
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        #endregion // INotifyPropertyChanged Members

        // Returns the TreeViewItemViewModel with IsSelected true
        public TreeViewItemViewModel GetSelectedTreeViewModel()
        {
            // Pre-order search: the node itself, then each child subtree in order. It returns the
            // first selected node found, or null.
            if (IsSelected)
            { return this; }

            TreeViewItemViewModel TVIVM = null;
            foreach (TreeViewItemViewModel ele in Children)
            {
                TVIVM = ele.GetSelectedTreeViewModel();
                if (TVIVM != null)
                { break; }
            }

            return TVIVM;
        }

        public TreeViewItemViewModel GetTreeViewById(Guid Id)
        {
            // Matches by UniqueId, not by reference. Searching for Guid.Empty returns the first
            // node that was never given an id.
            if (UniqueId == Id)
            { return this; }

            TreeViewItemViewModel TVIVM = null;
            foreach (TreeViewItemViewModel ele in Children)
            {
                TVIVM = ele.GetTreeViewById(Id);
                if (TVIVM != null)
                { break; }
            }

            return TVIVM;
        }

        /// <summary>
        /// Saves each node's state as a two-element list: [IsExpanded, ActsExpanded] for cost
        /// objects, and [IsExpanded, false] for other nodes. For example, an expanded cost object
        /// with collapsed activities gives [true, false].
        /// </summary>
        public void ExpandedMap(ref SortedDictionary<Guid, List<bool>> eMap)
        {
            List<bool> eState = null;
            if (this is TPCostObjectViewModel)
            {
                TPCostObjectViewModel TPCOVM = (TPCostObjectViewModel)this;
                eState = new List<bool>() { _isExpanded, TPCOVM.ActsExpanded };
            }
            else
            {
                eState = new List<bool>() { _isExpanded, false };
            }

            // Only the first node visited for a given id is recorded, so nodes with duplicate ids,
            // including Guid.Empty ones, keep the first one's state.
            if (!eMap.Keys.Contains(this.UniqueId))
            { eMap.Add(this.UniqueId, eState); }

            foreach (TreeViewItemViewModel ele in Children)
            {
                ele.ExpandedMap(ref eMap);
            }
        }

        /// <summary>
        /// Restores from ExpandedMap's output by writing the fields directly. This skips the
        /// IsExpanded setter, so there is no parent propagation and no sibling sync.
        /// </summary>
        public void ExpandTree(SortedDictionary<Guid, List<bool>> eMap)
        {
            if (eMap.Keys.Contains(this.UniqueId))
            {
                if (this is TPCostObjectViewModel)
                {
                    TPCostObjectViewModel temp = (TPCostObjectViewModel)this;
                    temp.ActsExpanded = eMap[this.UniqueId][1];
                }

                _isExpanded = eMap[this.UniqueId][0];
                OnPropertyChanged("IsExpanded");
            }

            // An activities folder takes its state from the cost object parent. Pre-order
            // traversal means that parent's ActsExpanded has already been restored at this point.
            if (this is TPActivitiesViewModel)
            {
                TPActivitiesViewModel TPAVM = (TPActivitiesViewModel)this;

                if (TPAVM._parent is TPCostObjectViewModel)
                {
                    TPCostObjectViewModel TPCOVM = (TPCostObjectViewModel)TPAVM._parent;
                    _isExpanded = TPCOVM.ActsExpanded;
                }
            }

            foreach (TreeViewItemViewModel ele in Children)
            {
                ele.ExpandTree(eMap);
            }
        }

        /// <summary>
        /// Sets the field directly for cost objects and system folders, so ancestors are not forced
        /// open through the setter.
        /// </summary>
        public void ExpandCOsOnLaunch()
        {
            if (this is TPCostObjectViewModel)
            {
                _isExpanded = true;
                OnPropertyChanged("IsExpanded");
            }
            else if (this is TPSystemFolderViewModel)
            {
                _isExpanded = true;
                OnPropertyChanged("IsExpanded");
            }

            foreach (TreeViewItemViewModel TVIVM in Children)
            {
                TVIVM.ExpandCOsOnLaunch();
            }
        }

        public void TurnBackgroundHighlightOn()
        {
            backgroundColor = @"Blue";
            OnPropertyChanged("TBBackground");
        }

        public void TurnBackgroundHighlightOff()
        {
            backgroundColor = @"White";
            OnPropertyChanged("TBBackground");
        }

        public void TurnForegroundHighlightOn()
        {
            foregroundColor = @"White";
            OnPropertyChanged("TBForeground");
        }

        public void TurnForegroundHighlightOff()
        {
            foregroundColor = @"Black";
            OnPropertyChanged("TBForeground");
        }

        /// <summary>
        /// Matches by UniqueId against any entry in the list. Matching nodes get a blue background
        /// with white text, and all other nodes are reset to white and black.
        /// </summary>
        public void HightlightTree(List<TreeViewItemViewModel> selectedElements)
        {
            if (selectedElements.Where(z => z.UniqueId == UniqueId).Count() > 0)
            {
                TurnBackgroundHighlightOn();
                TurnForegroundHighlightOn();
            }
            else
            {
                TurnBackgroundHighlightOff();
                TurnForegroundHighlightOff();
            }

            foreach (TreeViewItemViewModel TVIVM in Children)
            {
                TVIVM.HightlightTree(selectedElements);
            }
        }

        /// <summary>
        /// The base version only recurses into the children; overriding subtypes do the actual
        /// clearing.
        /// </summary>
        public virtual void ClearAssignments()
        {
            foreach (TreeViewItemViewModel childTI in _children)
            {
                childTI.ClearAssignments();
            }
        }

        public virtual void ClearImmediateAssignments(bool isImmediate)
        {
            // No-op
        }

        public virtual void ResetContextMenu()
        {
            foreach (TreeViewItemViewModel childTI in _children)
            {
                childTI.ResetContextMenu();
            }
        }

        /// <summary>
        /// Goes through the IsSelected setter, so the selection messages fire. It does nothing when
        /// there are no children.
        /// </summary>
        public void SetFirstChildSelected()
        {
            if (Children.Count() > 0)
            {
                Children.First().IsSelected = true;
            }
        }
    }
}
