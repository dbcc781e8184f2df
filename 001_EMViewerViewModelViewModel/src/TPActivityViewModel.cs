/*
 * Presents one activity in the cost tree and the resources beneath it. Its children are built at
 * construction, one resource node per entry in the activity's resource list, each given this node
 * as parent and the activity's ParentId as its cost object id. Display text comes from the
 * activity's cost and labor figures, a localized string mapper and the currency symbol held in the
 * environment variables. The context menu table is fetched from the activity on each read.
 * Clearing assignments works on the activity first and then cascades to every resource child.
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
    public class TPActivityViewModel : TreeViewItemViewModel
    {
        readonly PBSTreeAct _pbsTreeAct;
        private Messenger myMsg;
        private IEMVLog log;
        private IStringMapper myStringMapper;


        public TPActivityViewModel(PBSTreeAct pbsTreeAct, TPCostObjectViewModel parent, Messenger msg, 
            SortedDictionary<string, string> inEnVars, 
            IStringMapper sm,
            IImageHandler inIHm,
            IEMVLog inlog)
            : base(parent, msg, inEnVars, inIHm, inlog)
        {
            myStringMapper = sm;
            _pbsTreeAct = pbsTreeAct;
            myMsg = msg;
            log = inlog;
            // Children are built before UniqueId is set, so during child construction this node's
            // UniqueId is not yet the activity id.
            LoadChildren();

            if (pbsTreeAct != null)
                this.UniqueId = pbsTreeAct.Id;

        }
        public string Name
        {
            get
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb.Append(_pbsTreeAct.Name);
                return sb.ToString();
            }
        }

        public Guid Id
        {
            get { return _pbsTreeAct.Id; }
        }
        public string ImageName
        {
            get { return @"Images\Activity.png"; }
        }


        /// <summary>
        /// Rounds cost and labor to whole numbers with default to-even rounding and N0 grouping.
        /// With symbol "$", cost 12345.6, labor 40.5 and comma grouping, the figures shown are
        /// "$12,346" and "40" (40.5 rounds to even). They sit between the Cost, Labor and hours
        /// labels taken from the string mapper. A missing currency key leaves the symbol out.
        /// </summary>
        public string Info
        {
            get
            {
                string fCurLaborRate = string.Empty;
                SortedDictionary<string, string> ev = GetEnvVars();
                if (ev.Keys.Contains<string>(EMViewerLib.Domain.Utility.GetCurrencySymbolStr()))
                    fCurLaborRate = ev[EMViewerLib.Domain.Utility.GetCurrencySymbolStr()];

                String costAmt = string.Format("{0}{1:N0}", fCurLaborRate, Math.Round(_pbsTreeAct.EstimatedCost));

                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb.Append("  ");
                sb.Append(myStringMapper.GetValue("CtxMenu_Cost"));
                sb.Append("  ");

                sb.Append(costAmt);
                sb.Append("   ");
                sb.Append(myStringMapper.GetValue("CtxMenu_Labor"));
                sb.Append("   ");
                String laborInHours = string.Format("{0:N0}", Math.Round(_pbsTreeAct.LaborRequirement));
                sb.Append(laborInHours);
                sb.Append(" ");
                sb.Append(myStringMapper.GetValue("CtxMenu_HoursSymbol"));
                sb.Append(" ");

                return sb.ToString();
            }
        }

        public string ToolTipText
        {
            get
            {
                return GetToolTipInfo();
            }
        }
        public string CMenu
        {
            get
            {
                return GetContextMenuInfo();
            }
        }
        public System.Data.DataTable CMenuDataTable
        {
            get
            {
                return GetContextMenuDT();
            }
        }
        public Guid GetParentCOId()
        {
            return _pbsTreeAct.ParentId;
        }

        protected override void LoadChildren()
        {            
            foreach (PBSTreeResource res in _pbsTreeAct.myRes)
            {
                TPResourceViewModel resource = new TPResourceViewModel(res,
                    this, myMsg, GetEnvVars(),
                    GetParentCOId(),
                    GetImageHandler(), log);
                this.Children.Add(resource);
            }
        }

        System.Data.DataTable GetContextMenuDT()
        {
            return _pbsTreeAct.GetUsageInfo(); 
        }

        private string GetToolTipInfo()
        {
            return GetResourceBreakout();
        }

        /// <summary>
        /// Both sections show the same breakout text, since the tooltip text is the resource
        /// breakout.
        /// </summary>
        private string GetContextMenuInfo()
        {

            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            // Display Activity Info
            sb.Append(myStringMapper.GetValue("CtxMenu_ActAssignmentHeader"));
            sb.Append("\n");
            sb.Append(GetToolTipInfo());
            sb.Append("\n");
            sb.Append("--------------------\n");

            // Display Resource Info
            sb.Append(myStringMapper.GetValue("CtxMenu_ResAssignmentHeader"));
            sb.Append("\n");
            sb.Append(GetResourceBreakout());
            return sb.ToString();
        }

        /// <summary>
        /// Joins the items of each inner list with " - " and the lists with newlines, so [[A, B],
        /// [C]] gives "A - B\nC". A newline is added only once text exists, so a leading empty list
        /// adds no blank line.
        /// </summary>
        private string GetResourceBreakout()
        {
            var contextLine = _pbsTreeAct.GetResourceContextMenuData();
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            foreach (var list in contextLine)
            {
                if (sb.Length > 0)
                    sb.Append("\n");
                System.Text.StringBuilder line = new System.Text.StringBuilder();
                foreach (var pbsObj in list)
                {

                    if (line.Length > 0)
                        line.Append(" - ");
                    line.Append(pbsObj);
                }
                sb.Append(line.ToString());
            }

            return sb.ToString();

        }

        /// <summary>
        /// The property change makes bindings fetch the usage table again after the activity's
        /// assignments are cleared. Each resource child then clears its own.
        /// </summary>
        public override void ClearAssignments()
        {
            _pbsTreeAct.ClearAssignments();
            OnPropertyChanged("CMenuDataTable");

            foreach (var child in this.Children)
            {
                child.ClearAssignments();
            }
        }
        /// <summary>
        /// Behaves like ClearAssignments whatever the flag, except that children are called through
        /// ClearImmediateAssignments with false.
        /// </summary>
        public override void ClearImmediateAssignments(bool isImmediate)
        {
            _pbsTreeAct.ClearAssignments();
            OnPropertyChanged("CMenuDataTable");

            foreach (var child in this.Children)
            {
                child.ClearImmediateAssignments(false);
            }
        }

        /// <summary>
        /// Only re-announces the context menu table, here and in every resource child, so bindings
        /// read fresh usage data.
        /// </summary>
        public override void ResetContextMenu()
        {
            OnPropertyChanged("CMenuDataTable");
            foreach (var child in this.Children)
            {
                child.ResetContextMenu();
            }
        }

    }
}
