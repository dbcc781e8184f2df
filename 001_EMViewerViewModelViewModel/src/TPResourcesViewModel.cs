/*
 * Acts as a fixed "Resources" grouping node that builds one resource node per resource in the list
 * it is given. Each resource node gets the owning activity, not this grouping node, as its parent.
 * It also gets the activity's cost object id from GetParentCOId.
 */
using System.Collections.Generic;
using MvvmFoundation.Wpf;
using LaunchPadUtility;
using EMViewerLib.Domain;
using EMViewerLib.DAL;

namespace EMViewerViewModel.ViewModel
{
    public class TPResourcesViewModel
        : TreeViewItemViewModel
    {
        readonly string _Label;
        readonly List<PBSTreeResource> _resList;
        readonly TPActivityViewModel _parent;
        private Messenger myMsg;
        private IEMVLog log;

        public TPResourcesViewModel(List<PBSTreeResource> resDetailsList,
            TPActivityViewModel parent, Messenger msg, SortedDictionary<string, string> inEnvVars,
            IImageHandler inIH, IEMVLog inlog)
            : base(parent, msg, inEnvVars, inIH, inlog)
        {
            myMsg = msg;
            log = inlog;
            _Label = "Resources";
            _resList = resDetailsList;
            _parent = parent;
            LoadChildren();
        }

        public string Name
        {
            get { return _Label; }
        }
        public string ImageName
        {
            get { return @"Images\Activity.png"; }
        }
        public string Info
        {
            get { return string.Empty; }
        }
        public string ToolTipText
        {
            get
            {
                return "Hello World";
            }
        }

        /// <summary>
        /// Runs inside the constructor after _parent and the services are set; a null list throws
        /// here.
        /// </summary>
        protected override void LoadChildren()
        {
            foreach (PBSTreeResource res in _resList)
            {
                TPResourceViewModel resource = new TPResourceViewModel(res,
                    _parent, myMsg, GetEnvVars(),
                    _parent.GetParentCOId(),
                    GetImageHandler(), log);
                this.Children.Add(resource);
            }
        }
        /// <summary>
        /// The flag is ignored; each resource child clears its assignments and refreshes its usage
        /// table.
        /// </summary>
        public override void ClearImmediateAssignments(bool isImmediate)
        {
            foreach (var child in Children)
            {
                child.ClearImmediateAssignments(false);
            }
        }

    }
}
