/*
 * A WBS tree node that wraps one domain element. When it is constructed, it immediately builds a
 * child node for each of the element's children, so the whole subtree is created recursively. Name
 * combines the element's Id and Name; for example, Id "1.2" and Name "Design" display as "1.2
 * Design".
 */
using EMViewerLib.Domain;
using MvvmFoundation.Wpf;
using System;

namespace EMViewerViewModel.ViewModel
{
    public class WbsElementViewModel : WbsTreeViewItemViewModel
    {
        private WbsTreeBase _wbsElement;
        private Messenger myMsg;

        public WbsElementViewModel(WbsTreeViewItemViewModel parent, WbsTreeBase ele, Messenger msg)
            : base(parent, msg)
        {
            _wbsElement = ele;
            myMsg = msg;

            // Each child constructor calls LoadChildren in turn, which builds every descendant at
            // construction time.
            this.LoadChildren();
        }

        /// <summary>
        /// Leaves the element unset and passes a null messenger to the base.
        /// </summary>
        public WbsElementViewModel()
            : base(null, null)
        {
        }

        public string Name
        {
            get { return _wbsElement.Id + " " + _wbsElement.Name; }
        }

        public string Id
        {
            get { return _wbsElement.Id; }
        }

        public Guid UniqueId
        {
            get { return _wbsElement.UniqueId; }
        }

        public int Order
        {
            get { return _wbsElement.Order; }
        }

        public int Indent
        {
            get { return _wbsElement.Indent; }
        }

        public string ImageName
        {
            get 
            {
                return @"Images\Folder.png";
            }
        }

        protected override void LoadChildren()
        {
            foreach (WbsTreeBase child in _wbsElement.GetChildren())
            { 
                var eleVM = new WbsElementViewModel(this, child, this.myMsg);
                this.Children.Add(eleVM);
            }
        }

        /// <summary>
        /// True when the wrapped element has at least one child, checked against the domain element
        /// rather than the Children collection.
        /// </summary>
        public bool HasChildren()
        {
            bool rtn = false;

            if (_wbsElement.GetChildren().Count > 0)
            { rtn = true; }

            return rtn;
        }
    }
}
