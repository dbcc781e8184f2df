/*
 * Acts as the parentless root of the tree and holds at most one child, a GcoSystemFolderViewModel
 * for the same node, which in turn builds the cost-object items. FillTree swaps in a new node and
 * rebuilds that single branch.
 */
using EMViewerLib.Domain;
using System;
using MvvmFoundation.Wpf;

namespace EMViewerViewModel.ViewModel
{
    public class GcoTopTreeItem : GcoTreeViewItemViewModel
    {
        #region Private Declarations
        private GCOTreeCostObject _gcoNode;
        private Messenger myMsg;
        #endregion

        #region Constructor
        public GcoTopTreeItem(GCOTreeCostObject node, Messenger msg) :
            base(null, msg)
        {
            _gcoNode = node;
            myMsg = msg;

            if (_gcoNode != null)
            {
                LoadChildren();
            }
        }

        public GcoTopTreeItem() :
            base(null, null)
        {
            _gcoNode = null;
            myMsg = null;
        }

        public void FillTree(GCOTreeCostObject node)
        {
            _gcoNode = node;

            // Clearing first keeps repeated calls from stacking folders, and a null node leaves
            // the tree empty.
            Children.Clear();

            if (_gcoNode != null)
            {
                LoadChildren();
            }
        }
        #endregion

        #region Properties
        public String Name
        {
            get
            {
                return _gcoNode.Name;
            }
        }

        public string ImageName
        {
            get
            {
                return (@"Images\Folder.png");
            }
        }
        #endregion

        protected override void LoadChildren()
        {
            // The folder wraps the same node as the root, so the root and its one folder both
            // report that node's Name.
            GcoSystemFolderViewModel fv = new GcoSystemFolderViewModel(_gcoNode, this, myMsg);
            Children.Add(fv);
        }
    }
}
