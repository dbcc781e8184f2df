/*
 * Wraps one cost-object node as a tree folder whose children are GcoCostObjectViewModel items, one
 * per child node, each given this folder as parent and the same messenger. Children are built
 * eagerly in the constructor, and the icon path is chosen from an image list cached once for the
 * type.
 */
using EMViewerLib.Domain;
using System;
using System.Collections.Generic;
using System.Linq;
using LaunchPadUtility;
using MvvmFoundation.Wpf;

namespace EMViewerViewModel.ViewModel
{
    public class GcoSystemFolderViewModel : GcoTreeViewItemViewModel
    {
        #region Private Declarations
        private readonly GCOTreeCostObject _node;
        private Messenger myMsg;
        #endregion

        #region Constructor
        public GcoSystemFolderViewModel(GCOTreeCostObject node, GcoTreeViewItemViewModel parent, Messenger msg) :
            base(parent, msg)
        {
            // Both fields must be set before LoadChildren runs, because it reads _node and passes
            // myMsg down to every child.
            _node = node;
            myMsg = msg;
            LoadChildren();
        }

        public GcoSystemFolderViewModel() :
            base(null, null)
        {
            _node = null;
            myMsg = null;
        }
        #endregion

        #region Properties
        public String Name
        {
            get
            {
                return _node.Name;
            }
        }

        /// <summary>
        /// The list is read once, when the type is first used, and ImageName checks it with
        /// List.Contains, which compares case-sensitively.
        /// </summary>
        private static List<String> _fileNames = LaunchPadUtility.Utility.GetImageFileList();
        public string ImageName
        {
            get
            {
                // A node named "Labor" yields "Images\Labor_Small.png" if that file is in the
                // list, otherwise "Images\Folder.png".
                string _nameToUse = _node.Name + "_Small.png";

                if (!_fileNames.Contains(_nameToUse))
                {
                    _nameToUse = "Folder.png";
                }

                _nameToUse = @"Images\" + _nameToUse;
                return _nameToUse;
            }
        }
        #endregion

        protected override void LoadChildren()
        {
            foreach (var child in _node.GetChildNodes())
            {
                GcoCostObjectViewModel svm = new GcoCostObjectViewModel(child, this, myMsg);
                Children.Add(svm);
            }
        }
    }
}
