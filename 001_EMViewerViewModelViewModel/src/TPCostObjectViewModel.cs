/*
 * Presents one cost object of the breakdown tree and recursively builds the whole subtree beneath
 * it at construction. Each node may first get an "Activities" grouping child, when activities are
 * enabled and the object has any. That is followed by one cost object child per child element,
 * each passed the same activities flag, messenger, environment variables, mapper, image handler
 * and log. Display data comes from the element's name, its image bytes looked up by internal name,
 * and its rounded cost and labor figures.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using EMViewerLib.Domain;
using EMViewerLib.DAL;
using MvvmFoundation.Wpf;
using LaunchPadUtility;

namespace EMViewerViewModel.ViewModel
{
    public class TPCostObjectViewModel : TreeViewItemViewModel
    {
        readonly PBSTreeBase _pbsTreeBase;
        private Messenger myMsg;
        private IEMVLog log;
        private bool loadActivities;
        private IStringMapper myStringMapper;

        public bool ActsExpanded { get; set; }
        /// <summary>
        /// Always loads activities; the other constructor lets a caller turn them off for the whole
        /// subtree.
        /// </summary>
        public TPCostObjectViewModel(PBSTreeBase pbsTreeBase, TPCostObjectViewModel parent, 
            Messenger msg, SortedDictionary<String, string> inEnvVars,
           IStringMapper sm, IImageHandler inIH, IEMVLog inlog)
            : base(parent, msg, inEnvVars, inIH, inlog)
        {
            myStringMapper = sm;
            myMsg = msg;
            log = inlog;
            _pbsTreeBase = pbsTreeBase;
            loadActivities = true;
            LoadChildren();

            if (pbsTreeBase != null)
                this.UniqueId = pbsTreeBase.Id;
            ActsExpanded = false; // Don't expand lots of acts by default.
        }

        public TPCostObjectViewModel(PBSTreeBase pbsTreeBase, TPCostObjectViewModel parent,
            Messenger msg, bool LoadActs, SortedDictionary<String, string> inEnvVars,
            IStringMapper sm, IImageHandler inIH, IEMVLog inlog)
            : base(parent, msg, inEnvVars, inIH, inlog)
        {
            myStringMapper = sm;
            myMsg = msg;
            log = inlog;
            _pbsTreeBase = pbsTreeBase;
            loadActivities = LoadActs;
            // loadActivities and the shared services are assigned first, because LoadChildren
            // reads them and recurses into child constructors.
            LoadChildren();

            if (pbsTreeBase != null)
                this.UniqueId = pbsTreeBase.Id;
            ActsExpanded = false;
        }
        public string Name
        {
            get 
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb.Append(_pbsTreeBase.Name);
                return sb.ToString() ; 
            }
        }
        static List<String> _fileNames = LaunchPadUtility.Utility.GetImageFileList();
        public byte[] ImageName
        {
            get
            {
                return GetImageHandler().GetImageData(_pbsTreeBase.InternalName);
            }
        }

        /// <summary>
        /// For example, with symbol "€", cost 999.5, labor 12.5 and comma grouping, the text shows
        /// the Cost label with ": €1,000", then the Labor label with ": 12", then the hours label.
        /// This is because 999.5 rounds to even 1000 and 12.5 rounds to even 12.
        /// </summary>
        public string Info
        {
            get
            {

                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb.Append("  ");
                sb.Append(myStringMapper.GetValue("CtxMenu_Cost"));
                sb.Append(": ");
                string fCurLaborRate = string.Empty;
                SortedDictionary<string, string> ev = GetEnvVars();
                if (ev.Keys.Contains<string>(EMViewerLib.Domain.Utility.GetCurrencySymbolStr()))
                    fCurLaborRate = ev[EMViewerLib.Domain.Utility.GetCurrencySymbolStr()];

                String costAmt = string.Format("{0}{1:N0}", fCurLaborRate, Math.Round(_pbsTreeBase.EstimatedCost));
                sb.Append(costAmt);

                sb.Append(" ");
                sb.Append(myStringMapper.GetValue("CtxMenu_Labor"));
                sb.Append(": ");
                String laborInHours = string.Format("{0:N0}", Math.Round(_pbsTreeBase.LaborRequirement));
                sb.Append(laborInHours);
                sb.Append(" ");
                sb.Append(myStringMapper.GetValue("CtxMenu_HoursSymbol"));
                sb.Append(" ");
                return sb.ToString();
            }
        }

        public Guid CostObjectId
        {
            get { return _pbsTreeBase.Id; }
        }

        protected override void LoadChildren()
        {
            if (this.loadActivities)
            {
                // With no activities, no grouping node is added, and the cost object children
                // follow directly.
                var activities = _pbsTreeBase.GetPbsActivities();
                if (activities.Count() > 0)
                {
                    TPActivitiesViewModel acts = new TPActivitiesViewModel(activities,
                        this, myMsg, GetEnvVars(), myStringMapper, GetImageHandler(), log);
                    this.Children.Add(acts);
                }

            }

            foreach (PBSTreeBase child in _pbsTreeBase.GetChildren())
            {
                TPCostObjectViewModel costObject = new TPCostObjectViewModel(child,
                    this, myMsg, this.loadActivities, GetEnvVars(),
                    myStringMapper, GetImageHandler(), log);
                this.Children.Add(costObject);
            }
        }


        /// <summary>
        /// Only a call with isImmediate true reaches the children, and it passes false on. So the
        /// activities directly under this object are cleared through the grouping node, which
        /// ignores the flag. Child cost objects receive false and stop there, leaving deeper
        /// activities untouched.
        /// </summary>
        public override void ClearImmediateAssignments(bool isImmediate)
        {            
            if (isImmediate)
            {
                foreach (var child in Children)
                {
                    child.ClearImmediateAssignments(false);
                }
            }
        }

    }

}
