/*
 * The root item of a WBS tree. Its only child is a WbsElementViewModel for the whole WBS, which
 * builds the rest of the tree recursively. FillTree replaces that child and rebuilds the tree, or
 * leaves the tree empty when given null.
 */
using EMViewerLib.Domain;
using MvvmFoundation.Wpf;
using System;

namespace EMViewerViewModel.ViewModel
{
    public class WbsTopTreeItem : WbsTreeViewItemViewModel
    {
        private WbsTreeBase _Wbs;
        private Messenger myMsg;
        public WbsTopTreeItem(WbsTreeBase wbs, Messenger msg)
            : base(null, msg)
        {
            _Wbs = wbs;
            myMsg = msg;

            if (_Wbs != null)
            { LoadChildren(); }
        }

        public WbsTopTreeItem()
            : base(null, null)
        { }

        public void FillTree(WbsTreeBase wbs) 
        {
            _Wbs = wbs;
            // Clears first so that repeated fills never stack several root elements.
            Children.Clear();

            if (_Wbs != null)
            { LoadChildren(); }
        }

        public string Name
        {
            get { return _Wbs.Name; }
        }

        public string ImageName
        {
            get { return @"Images\Folder.png"; }
        }

        public string Info
        {
            get { return string.Empty; }
        }

        public string Id
        {
            get { return string.Empty; }
        }

        /// <summary>
        /// Parses the element's Id string as a Guid, so the Id must be in a format that Guid
        /// accepts; otherwise a FormatException is thrown.
        /// </summary>
        public Guid WbsId
        {
            get { return new Guid(_Wbs.Id); }
        }

        /// <summary>
        /// Wraps the WBS itself as a single element node; its constructor then loads all
        /// descendants.
        /// </summary>
        protected override void LoadChildren()
        {
            WbsElementViewModel wbsVM = new WbsElementViewModel(this, _Wbs, myMsg);
            this.Children.Add(wbsVM);
        }
    }
}
