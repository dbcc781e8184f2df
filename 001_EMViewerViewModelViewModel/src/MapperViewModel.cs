/*
 * Turns drag-and-drop onto the WBS into assignments in the shared TPProject singleton, in two
 * calls. Drop stores the dropped item and the target WBS id and raises one dialog event, chosen by
 * the item's type. CompleteDrop, called later with the dialog's answers, records the assignment
 * for that type and rebuilds the main window's trees. pendingSource is the only link between the
 * two calls. The pattern, WBS copy and clearing methods call the project directly and refresh
 * through the MainWindowViewModel given to the constructor.
 */
using System;
using System.Data;
using EMViewerLib.Domain;
using MvvmFoundation.Wpf;

namespace EMViewerViewModel.ViewModel
{
    /// <summary>
    /// The mapping screen: an item of the PBS or global cost-object tree dropped on a WBS element
    /// becomes an assignment in TPProject.Instance, after the window has asked the percentages
    /// (through the dialog events) and handed them to CompleteDrop. In pattern mode global drops
    /// record a pattern instead.
    /// </summary>
    public class MapperViewModel : ObservableObject
    {
        private readonly TPProject project = TPProject.Instance;
        private readonly MainWindowViewModel main;
        /// <summary>
        /// Drop sets these, and CompleteDrop clears pendingSource. A second Drop before completion
        /// replaces the pending one, and a CompleteDrop with nothing pending does nothing.
        /// </summary>
        private object pendingSource;
        private Guid pendingWbsId;

        public MapperViewModel(MainWindowViewModel mainWindow)
        {
            main = mainWindow;
        }

        public event EventHandler<MapperViewModel_LaunchPercentDlgEventArgs> LaunchPercentDlgEvent;
        public event EventHandler<MapperViewModel_LaunchDetailedPercentDlgEventArgs> LaunchDetailedPercentDlgEvent;
        public event EventHandler<MapperViewModel_LaunchDetailedResPercentDlgEventArgs> LaunchDetailedResPercentDlgEvent;
        public event EventHandler<MapperViewModel_DisplayMessageEventArgs> DisplayMessageEvent;
        public event EventHandler<MapperViewModel_IncludeChildrenDlgEventArgs> IncludeChildrenDlgEvent;
        public event EventHandler<MapperViewModel_LaunchWbsCopyDlgEventArgs> LaunchWbsCopyDlgEvent;
        public event EventHandler<MapperViewModel_AllowExitEventArgs> AllowExitEvent;

        public MainWindowViewModel Main { get { return main; } }

        /// <summary>Drops of global items record a pattern while set.</summary>
        public bool PatternMode { get; set; }

        private void Show(string msg)
        {
            if (DisplayMessageEvent != null) DisplayMessageEvent(this, new MapperViewModel_DisplayMessageEventArgs(msg));
        }

        /// <summary>
        /// Starts a drop: remembers what was dropped where and asks the window for the
        /// percentages (activities and resources show their resources' table; cost objects ask
        /// whether their children come along).
        /// </summary>
        public void Drop(object source, Guid wbsId)
        {
            // An unknown WBS id returns before anything is stored, so no dialog opens and any
            // earlier pending drop stays in place.
            WbsTreeBase target = project.GetWBSItem(wbsId);
            if (target == null) return;
            pendingSource = source;
            pendingWbsId = wbsId;
            // The checks run in this order: activity, resource, then cost object with children.
            // Everything else gets the simple percent dialog with the target's name, including
            // cost objects without children and global items.
            if (source is TPActivityViewModel)
            {
                DataTable dt = project.GetPBSAct(((TPActivityViewModel)source).Id).GetUsageInfo();
                if (LaunchDetailedPercentDlgEvent != null) LaunchDetailedPercentDlgEvent(this, new MapperViewModel_LaunchDetailedPercentDlgEventArgs(dt));
            }
            else if (source is TPResourceViewModel)
            {
                DataTable dt = project.GetPBSRes(((TPResourceViewModel)source).Id).GetUsageInfo();
                if (LaunchDetailedResPercentDlgEvent != null) LaunchDetailedResPercentDlgEvent(this, new MapperViewModel_LaunchDetailedResPercentDlgEventArgs(dt));
            }
            else if (source is TPCostObjectViewModel && project.COIsParent(((TPCostObjectViewModel)source).CostObjectId))
            {
                if (IncludeChildrenDlgEvent != null) IncludeChildrenDlgEvent(this, new MapperViewModel_IncludeChildrenDlgEventArgs());
            }
            else if (LaunchPercentDlgEvent != null) LaunchPercentDlgEvent(this, new MapperViewModel_LaunchPercentDlgEventArgs(target.Name));
        }

        /// <summary>
        /// Records the pending drop with the window's answers; a canceled dialog calls nothing.
        /// </summary>
        public void CompleteDrop(double percentLabor, double percentNonLabor, bool hoursSpecified, double hours, bool includeChildren)
        {
            object source = pendingSource;
            // pendingSource is cleared before recording, so a drop cannot be completed twice even
            // if recording throws.
            pendingSource = null;
            if (source == null) return;
            try
            {
                // Activities and resources pass both percentages and the hours. Cost objects pass
                // percentLabor and includeChildren. Global items pass only percentLabor, with
                // names taken from their parents, so a parent of another type causes a cast
                // exception that the catch shows.
                if (source is TPActivityViewModel)
                    project.RecordDrop(((TPActivityViewModel)source).Id, pendingWbsId, percentLabor, percentNonLabor, hoursSpecified, hours);
                else if (source is TPResourceViewModel)
                    project.RecordResourceDrop(((TPResourceViewModel)source).Id, pendingWbsId, percentLabor, percentNonLabor, hoursSpecified, hours);
                else if (source is TPCostObjectViewModel)
                    project.RecordCostObjectDropped(((TPCostObjectViewModel)source).CostObjectId, pendingWbsId, percentLabor, includeChildren);
                else if (source is GcoActivityViewModel)
                {
                    GcoActivityViewModel act = (GcoActivityViewModel)source;
                    string co = ((GcoCostObjectViewModel)act.GetParent()).Name;
                    if (PatternMode) project.RecordPatternActivityDrop(co, act.Name, pendingWbsId, percentLabor);
                    else project.RecordGlobalActivityDrop(co, act.Name, pendingWbsId, percentLabor);
                }
                else if (source is GcoResourceViewModel)
                {
                    GcoResourceViewModel res = (GcoResourceViewModel)source;
                    GcoActivityViewModel act = (GcoActivityViewModel)res.GetParent();
                    string co = ((GcoCostObjectViewModel)act.GetParent()).Name;
                    if (PatternMode) project.RecordPatternResourceDrop(co, act.Name, res.Name, pendingWbsId, percentLabor);
                    else project.RecordGlobalResourceDrop(co, act.Name, res.Name, pendingWbsId, percentLabor);
                }
                // The trees are rebuilt only after the record succeeds.
                main.RefreshTrees();
            }
            catch (Exception e)
            {
                Show(e.Message);
            }
        }

        public void ApplyPattern(Guid wbsId, Guid pbsId)
        {
            // Without a saved pattern, a message is shown and the project is not called.
            if (!project.PatternExists()) { Show("No pattern has been created."); return; }
            try
            {
                project.ApplyPattern(wbsId, pbsId);
                main.RefreshTrees();
            }
            catch (Exception e)
            {
                Show(e.Message);
            }
        }

        public void ClearPattern() { project.ClearPattern(); }

        public void RequestWbsCopy(Guid sourceCoId)
        {
            // The window answers by calling CopyWbs with its filled-in WbsCopyViewModel.
            if (LaunchWbsCopyDlgEvent != null) LaunchWbsCopyDlgEvent(this, new MapperViewModel_LaunchWbsCopyDlgEventArgs(sourceCoId));
        }

        public void CopyWbs(WbsCopyViewModel copy, bool includeKids)
        {
            try
            {
                // The PBS source, PBS target and WBS target ids all come from the dialog's
                // selections.
                project.CopyWbs(copy.SelectedPbsSourceId, copy.SelectedPbsTargetId, copy.SelectedWbsTargetId, includeKids);
                main.RefreshTrees();
            }
            catch (Exception e)
            {
                Show(e.Message);
            }
        }

        /// <summary>Clears every assignment of the global resource kind (blank names match all).</summary>
        public void ClearMapping(string coName, string actName, string resName)
        {
            project.ClearAssignmentsFromGlobal(coName, actName, resName);
            main.RefreshTrees();
        }

        public void ClearAllMappings()
        {
            // With no global tree, nothing is cleared and the trees are not rebuilt. Otherwise
            // each top-level cost object is cleared with empty activity and resource names.
            if (project.GCOTree == null) return;
            foreach (var co in project.GCOTree.GetChildNodes()) project.ClearAssignmentsFromGlobal(co.Name, string.Empty, string.Empty);
            main.RefreshTrees();
        }

        /// <summary>Tells the window whether it may close after the user's answer to saving.</summary>
        public bool AllowExit(MainWindowViewModel.UserWantsToSaveState answer)
        {
            // The event is raised first. The result is CloseTPMap's, so it is false only for
            // Cancel, and any other answer closes the map.
            if (AllowExitEvent != null) AllowExitEvent(this, new MapperViewModel_AllowExitEventArgs(answer));
            return main.CloseTPMap(answer);
        }
    }
}
