/*
 * Wraps a cost object or folder node as a tree item and builds its whole subtree at construction,
 * since each child constructor loads its own children in turn. Activities are added before child
 * cost objects, so they come first among Children. The image path depends on whether a file named
 * after the node's internal name is in a list loaded once for all instances.
 */
using System;
using System.Collections.Generic;
using EMViewerLib.Domain;
using MvvmFoundation.Wpf;
using LaunchPadUtility;

namespace EMViewerViewModel.ViewModel
{
    public class GcoCostObjectViewModel : GcoTreeViewItemViewModel
    {
        #region Class Members
        readonly GCOTreeCostObject _node; // CO or Folder node
        Messenger myMsg;

        /// <summary>
        /// Static, so the list is fetched once when the type is first used and shared by every
        /// node.
        /// </summary>
        private static List<string> _fileNames = LaunchPadUtility.Utility.GetImageFileList();

        #endregion Class Members


        /// <summary>
        /// Constructor.
        /// </summary>
        public GcoCostObjectViewModel(GCOTreeCostObject node, GcoTreeViewItemViewModel parent, Messenger msg)
            : base(parent, msg)
        {
            _node = node;
            myMsg = msg;
            LoadChildren();
        }

        /// <summary>
        /// Constructor used by XAML.
        /// </summary>
        public GcoCostObjectViewModel()
            : base(null, null)
        {
            _node = null;
            myMsg = null;
        }

        #region Accessors

        public string Name
        {
            get { return _node.Name; }
        }

        public string InternalName
        {
            get { return _node.InternalName; }
        }

        public string ImageName
        {
            get
            {
                // Example: InternalName X gives X_Small.png. If that name is absent from the list,
                // Folder.png is used instead, and either way the result is prefixed with Images\.
                string imageName = _node.InternalName + "_Small.png";
                if (!_fileNames.Contains(imageName))
                {
                    imageName = "Folder.png";
                }
                // folder manipulation - move path
                imageName = @"Images\" + imageName;
                return imageName; 
            }
        }

        #endregion Accessors

        /// <summary>
        /// Retrieves all Cost Objects and Activities from node recursively.
        /// </summary>
        protected override void LoadChildren()
        {
            // Activities go in first, then child cost objects, each given the same messenger. A
            // large tree is therefore fully built before the top constructor returns.
            foreach (GCOTreeActivity act in _node.GetActs())
            {
                GcoActivityViewModel actChild = new GcoActivityViewModel(act, this, myMsg);
                Children.Add(actChild);
            }

            foreach (GCOTreeCostObject coNode in _node.GetChildNodes())
            {
                GcoCostObjectViewModel coChild = new GcoCostObjectViewModel(coNode, this, myMsg);
                Children.Add(coChild);
            }
        }
    }
}
