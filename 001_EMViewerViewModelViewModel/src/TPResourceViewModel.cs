/*
 * Presents one resource beneath an activity as a leaf of the cost tree, with no children of its
 * own. It keeps the owning cost object id passed in by its creator and reads the activity id from
 * its parent node at call time. Its texts are built from the resource's name, type, cost, labor
 * figures and assignment breakout. The context menu table is read from the resource on each
 * access, so raising a change for CMenuDataTable is how bindings are refreshed after assignments
 * change.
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
    public class TPResourceViewModel : TreeViewItemViewModel
    {
        readonly PBSTreeResource _pbsTreeResource;
        private Messenger myMsg;
        private Guid ParentCOId;

        public TPResourceViewModel(PBSTreeResource pbsTreeResource, TPActivityViewModel parent,
            Messenger msg, SortedDictionary<string, string> inEnVars, Guid coId,
            IImageHandler inIH, IEMVLog inlog)
            : base(parent, msg, inEnVars, inIH, inlog)
        {
            _pbsTreeResource = pbsTreeResource;
            myMsg = msg;
            LoadChildren();

            // ParentCOId is set after LoadChildren, which does nothing here, so the order has no
            // effect.
            if (pbsTreeResource != null)
                this.UniqueId = pbsTreeResource.Id;
            ParentCOId = coId;
        }

        public string Name
        {
            get
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb.Append(_pbsTreeResource.Name);

                return sb.ToString();
            }
        }
        public Guid Id
        {
            get { return _pbsTreeResource.Id; }
        }
        /// <summary>
        /// Picks an icon by resource type; any type outside the three handled falls back to the
        /// activity icon.
        /// </summary>
        public string ImageName
        {
            get
            {
                string imageName = @"Images\Activity.png";
                switch (_pbsTreeResource.Type)
                {
                    case PBSTreeResource.PBSTreeResourceType.LaborResource:
                        imageName = @"Images\LaborResource.png";
                        break;
                    case PBSTreeResource.PBSTreeResourceType.MaterialResource:
                        imageName = @"Images\MaterialResource.png";
                        break;
                    case PBSTreeResource.PBSTreeResourceType.OtherResource:
                        imageName = @"Images\Other Cost_Small.png";
                        break;
                }
                return imageName;
            }
        }
        /// <summary>
        /// Uses fixed English labels rather than the string mapper. With symbol "$", cost 2500.5,
        /// labor 7.5 and comma grouping, the text is "  Cost: $2,500 Labor: 8 (h)", since 2500.5
        /// rounds to even 2500 and 7.5 rounds to even 8.
        /// </summary>
        public string Info
        {
            get
            {
                string fCurLaborRate = string.Empty;
                SortedDictionary<string, string> ev = GetEnvVars();
                if (ev.Keys.Contains<string>(EMViewerLib.Domain.Utility.GetCurrencySymbolStr()))
                    fCurLaborRate = ev[EMViewerLib.Domain.Utility.GetCurrencySymbolStr()];

                String costAmt = string.Format("{0}{1:N0}", fCurLaborRate, Math.Round(_pbsTreeResource.EstimatedCost));

                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                sb.Append("  Cost: ");


                sb.Append(costAmt);
                sb.Append(" Labor: ");
                String laborInHours = string.Format("{0:N0}", Math.Round(_pbsTreeResource.LaborRequirement));

                sb.Append(laborInHours);
                sb.Append(" (h)");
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
        /// <summary>
        /// Lets callers refresh the usage table binding without clearing anything.
        /// </summary>
        public void RefreshContextMenu()
        {
            OnPropertyChanged("CMenuDataTable");
        }
        public Guid GetParentCOId()
        {
            return ParentCOId;
        }
        /// <summary>
        /// Returns the UniqueId of Parent at the time of the call. The activity sets its UniqueId
        /// only after building its children, so this is the activity id only once construction has
        /// finished.
        /// </summary>
        public Guid GetActId()
        {
            return Parent.UniqueId;
        }
        protected override void LoadChildren()
        {

        }

        System.Data.DataTable GetContextMenuDT()
        {
            return _pbsTreeResource.GetUsageInfo();
        }

        private string GetToolTipInfo()
        {
            
            return GetResourceBreakout();
        }

        /// <summary>
        /// Both sections repeat the same breakout, since the tooltip text is the breakout.
        /// </summary>
        private string GetContextMenuInfo()
        {

            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            sb.Append("Resource Assignments:\n");
            sb.Append(GetToolTipInfo());
            sb.Append("\n");
            sb.Append("--------------------\n");

            // Display Resource Info
            sb.Append("Resources:\n");
            sb.Append(GetResourceBreakout());
            return sb.ToString();
        }

        /// <summary>
        /// Uses the same joining as for activities: items in a list join with " - " and lists join
        /// with newlines, so [[X], [Y, Z]] gives "X\nY - Z".
        /// </summary>
        private string GetResourceBreakout()
        {
            var contextLine = _pbsTreeResource.GetResourceContextMenuData();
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
        /// Both clear methods clear the resource and re-announce the usage table; the flag of the
        /// immediate variant is ignored.
        /// </summary>
        public override void ClearAssignments()
        {
            _pbsTreeResource.ClearAssignments();
            OnPropertyChanged("CMenuDataTable");
        }
        public override void ClearImmediateAssignments(bool isImmediate)
        {
            _pbsTreeResource.ClearAssignments();
            OnPropertyChanged("CMenuDataTable");
        }

        public override void ResetContextMenu()
        {
            OnPropertyChanged("CMenuDataTable");
        }
    }
}
