/*
 * Acts as a fixed "Activities" grouping node under a cost object in the tree, building one
 * activity node per activity in the list it is given. Each activity node gets the owning cost
 * object, not this grouping node, as its parent. It also shares the same messenger, environment
 * variables, string mapper, image handler and log. The grouping node has no cost data of its own,
 * and Info is empty.
 */
using System;
using System.Collections.Generic;
using MvvmFoundation.Wpf;
using EMViewerLib.Domain;
using EMViewerLib.DAL;
using LaunchPadUtility;

namespace EMViewerViewModel.ViewModel
{
    public class TPActivitiesViewModel
        : TreeViewItemViewModel
    {
        readonly string _Label;
        readonly List<PBSTreeAct> _actList;
        readonly TPCostObjectViewModel _parent;
        private Messenger myMsg;
        private IEMVLog log;
        private IStringMapper myStringMapper;

        public TPActivitiesViewModel(List<PBSTreeAct> actDetailsList,
            TPCostObjectViewModel parent, Messenger msg, SortedDictionary<string, string> inEnvVars,
            IStringMapper sm, IImageHandler inIH, IEMVLog inlog)
            : base(parent, msg, inEnvVars, inIH, inlog)
        {
            myStringMapper = sm;
            myMsg = msg;
            log = inlog;
            _Label = "Activities";
            _actList = actDetailsList;
            _parent = parent;
            // The fields used by LoadChildren are set above this call, because LoadChildren runs
            // inside the constructor.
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

        protected override void LoadChildren()
        {
            foreach (PBSTreeAct act in _actList)
            {
                TPActivityViewModel resource = new TPActivityViewModel(act,
                    _parent, myMsg, GetEnvVars(), myStringMapper, GetImageHandler(), log);
                this.Children.Add(resource);
            }
        }

        public Guid GetParentCOId()
        {
            return _parent.CostObjectId;
        }

        /// <summary>
        /// The flag is ignored: every activity child is told to clear with false, which activity
        /// nodes also ignore.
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
