/*
 * Forms the root of the cost tree, with no parent, holding a single cost object node built for the
 * same element it wraps, so the whole breakdown appears beneath one folder. The first two
 * constructors build that subtree at once when given an element. The parameterless one leaves
 * everything null so a tree can be supplied later through FillTree. Its display properties read
 * the wrapped element directly.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using MvvmFoundation.Wpf;
using EMViewerLib.Domain;
using EMViewerLib.DAL;
using LaunchPadUtility;

namespace EMViewerViewModel.ViewModel
{
    public class TPSystemFolderViewModel : TreeViewItemViewModel
    {
        PBSTreeBase _pbsTreeBase;
        private Messenger myMsg;
        private IEMVLog log;
        private bool loadActivities;
        private IStringMapper myStringMapper;

        public TPSystemFolderViewModel(PBSTreeBase pbsTreeBase, Messenger msg,
            SortedDictionary<string, string> inEnvVars, 
            IStringMapper sm,
            IImageHandler inIH,
            IEMVLog inlog)
            : base(null, msg, inEnvVars, inIH, inlog)
        {
            myStringMapper = sm;
            log = inlog;
            myMsg = msg;
            _pbsTreeBase = pbsTreeBase;
            loadActivities = true;
            if (_pbsTreeBase != null)
                LoadChildren();

            if (pbsTreeBase != null)
                this.UniqueId = pbsTreeBase.Id;
        }

        /// <summary>
        /// LoadActs decides for the whole subtree whether Activities grouping nodes are built.
        /// </summary>
        public TPSystemFolderViewModel(PBSTreeBase pbsTreeBase, Messenger msg, bool LoadActs, 
            SortedDictionary<string, string> inEnvVars,
            IStringMapper sm, IImageHandler inIH,
            IEMVLog inlog)
            : base(null, msg, inEnvVars, inIH, inlog)
        {
            myStringMapper = sm;
            myMsg = msg;
            log = inlog;
            _pbsTreeBase = pbsTreeBase;
            loadActivities = LoadActs;
            if (_pbsTreeBase != null)
                LoadChildren();

            if (pbsTreeBase != null)
                this.UniqueId = pbsTreeBase.Id;
        }

        public TPSystemFolderViewModel()
            : base(null, null, null, null, null)
        {
            myStringMapper = null;
        }
        /// <summary>
        /// Replaces the root element and rebuilds: old children are removed first, and a null
        /// element leaves the folder empty.
        /// </summary>
        public void FillTree(PBSTreeBase pbsTreeBase)
        {
            _pbsTreeBase = pbsTreeBase;
            this.Children.Clear();
            if (_pbsTreeBase != null)
                LoadChildren();
        }

        /// <summary>
        /// Name, Info and CostObjectId dereference _pbsTreeBase, so they need an element set by a
        /// constructor or by FillTree.
        /// </summary>
        public string Name
        {
            get { return _pbsTreeBase.Name; }
        }

        public string ImageName
        {
            get { return @"Images\Folder.png"; }
        }

        /// <summary>
        /// With symbol "$", cost 1000.4, labor 0.5 and comma grouping, the text is "  Cost: $1,000
        /// Labor: 0 (h)", since 0.5 rounds to even 0.
        /// </summary>
        public string Info
        {
            get
            {
                string fCurLaborRate = string.Empty;
                SortedDictionary<string, string> ev = GetEnvVars();
                if (ev.Keys.Contains<string>(EMViewerLib.Domain.Utility.GetCurrencySymbolStr()))
                    fCurLaborRate = ev[EMViewerLib.Domain.Utility.GetCurrencySymbolStr()];

                String costAmt = string.Format("{0}{1:N0}", fCurLaborRate, Math.Round(_pbsTreeBase.EstimatedCost));

                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb.Append("  Cost: ");


                sb.Append(costAmt);
                sb.Append(" Labor: ");
                String laborInHours = string.Format("{0:N0}", Math.Round(_pbsTreeBase.LaborRequirement));

                sb.Append(laborInHours);
                sb.Append(" (h)");

                return sb.ToString();
            }
        }

        public Guid CostObjectId
        {
            get { return _pbsTreeBase.Id; }
        }

        /// <summary>
        /// The child cost object wraps the same element as this folder, and its parent is null
        /// rather than this folder. The activities flag passes down to every level.
        /// </summary>
        protected override void LoadChildren()
        {
            TPCostObjectViewModel csu = new TPCostObjectViewModel(_pbsTreeBase, 
                null, myMsg, this.loadActivities, GetEnvVars(), myStringMapper,
                GetImageHandler(), log);
            this.Children.Add(csu);
        }
    }
}
