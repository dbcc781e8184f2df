/*
 * Decides which application commands may run from five flags, and moves those flags after a
 * command has run. TPInstalled is fixed by the constructor, while the map, project, WBS and QDV
 * flags change only through UpdateCommandState. CanRunCommand sends each command to a rule that
 * combines the flags, and GetAvailableMenuList filters a fixed command list through those rules.
 * The caller runs a command, calls UpdateCommandState with it, then queries again, since nothing
 * here runs commands or raises a change notice.
 */
using System.Collections.Generic;

namespace EMViewerViewModel.ViewModel
{
    public class CommandControl
    {
        /// <summary>
        /// Set true by NewTPMap, OpenTPMap, OpenTPProject, the two import-start commands, every
        /// ImportWbs command and ImportTPGen. It stays true until CloseTPMap or ExitApp, and most
        /// rules require it.
        /// </summary>
        private bool TPMapState;
        /// <summary>
        /// Set by OpenTPProject, the import-start commands, the WBS imports and ImportTPGen.
        /// NewTPMap and OpenTPMap clear it again, so the project flag never survives opening or
        /// creating a map.
        /// </summary>
        private bool TPProjectState;
        /// <summary>
        /// True only after an ImportWbsFrom command or ImportTPGen; OpenTPProject and the
        /// import-start commands clear it. It gates the exports, the pattern and mapping commands,
        /// SuspendGridUpdate and MakeAssignment.
        /// </summary>
        private bool WbsState;
        /// <summary>
        /// Set only by ImportWbsFromQDV and cleared only by CloseTPMap and ExitApp, so NewTPMap and
        /// OpenTPMap leave it as it was. While true it enables both QDV rules and blocks the other
        /// WBS imports, ImportTPGen, and the Aceit, ProPricer and TPGen exports.
        /// </summary>
        private bool QDVState;
        /// <summary>
        /// Fixed by the constructor and never changed afterwards. When false, every rule that
        /// checks it stays false whatever the other flags are.
        /// </summary>
        private bool TPInstalled;

        /// <summary>
        /// Commands considered by GetAvailableMenuList. Commands not added here, such as
        /// MakeAssignment and the two import-start commands, are still answered by CanRunCommand
        /// but never listed.
        /// </summary>
        private List<Commands> cmdForMenu;
        //
        // constructor
        public CommandControl(bool tpInst)
        {
            // Every flag except the installation one starts false. Before any command runs, only
            // ExitApp, LaunchAbout, OpenTPMap and, when tpInst is true, NewTPMap pass their rules.
            TPInstalled = tpInst;
            TPMapState = false;
            TPProjectState = false;
            WbsState = false;
            QDVState = false;

            // The order of these adds, not the enum values, fixes the order of the list
            // GetAvailableMenuList returns.
            cmdForMenu = new List<Commands>();
            cmdForMenu.Add(Commands.ApplyPattern);
            cmdForMenu.Add(Commands.CloseTPMap);
            cmdForMenu.Add(Commands.CreatePattern);
            cmdForMenu.Add(Commands.ExitApp);
            cmdForMenu.Add(Commands.ExportToExcel);
            cmdForMenu.Add(Commands.ExportWBSToExcel);
            cmdForMenu.Add(Commands.ExportMappingToExcel);
            cmdForMenu.Add(Commands.ExportToAceit);
            cmdForMenu.Add(Commands.ExportToAceit);
            cmdForMenu.Add(Commands.ExportToBOEMax);
            cmdForMenu.Add(Commands.ExportToProPricer);
            cmdForMenu.Add(Commands.ExportToQDV);
            cmdForMenu.Add(Commands.ExportTPGen);
            cmdForMenu.Add(Commands.ImportTPGen);
            cmdForMenu.Add(Commands.ImportTPMapToQDV);
            cmdForMenu.Add(Commands.ImportWbsFromAceit);
            cmdForMenu.Add(Commands.ImportWbsFromAceit);
            cmdForMenu.Add(Commands.ImportWbsFromBOEMax);
            cmdForMenu.Add(Commands.ImportWbsFromExcel);
            cmdForMenu.Add(Commands.ImportWbsWithMappingsFromExcel);
            cmdForMenu.Add(Commands.ImportWbsFromProPricer);
            cmdForMenu.Add(Commands.ImportWbsFromQDV);
            cmdForMenu.Add(Commands.LaunchAbout);
            cmdForMenu.Add(Commands.OpenTPMap);
            cmdForMenu.Add(Commands.OpenTPProject);
            cmdForMenu.Add(Commands.NewTPMap);
            cmdForMenu.Add(Commands.SaveAsTPMap);
            cmdForMenu.Add(Commands.SaveTPMap);
            cmdForMenu.Add(Commands.SuspendGridUpdate);
            cmdForMenu.Add(Commands.ShowHideZeroValueActivities);
            cmdForMenu.Add(Commands.MappingWorksheet);
            cmdForMenu.Add(Commands.EditMapping);
        }


        // Commands enumeration
        public enum Commands
        {
            /// <summary>
            /// Only the first value is set explicitly, so each later member is one more than the
            /// one before. Inserting or reordering members changes the numbers of all members that
            /// follow.
            /// </summary>
            ApplyPattern = 0,
            CloseTPMap,
            CreatePattern,
            ExitApp,
            ExportToAceit,
            ExportToBOEMax,
            ExportToExcel,
            ExportWBSToExcel,
            ExportMappingToExcel,
            ExportToProPricer,
            ExportToQDV,
            ExportTPGen,
            ImportTPGen,
            ImportTPMapToQDV,
            ImportWbsFromAceit,
            ImportWbsFromBOEMax,
            ImportWbsFromExcel,
            ImportWbsWithMappingsFromExcel,
            ImportWbsFromProPricer,
            ImportWbsFromQDV,
            ImportWbsStart,
            ImportWbsWithMappingsStart,
            LaunchAbout,
            MakeAssignment,
            MappingWorksheet,
            EditMapping,
            NewTPMap,
            OpenTPMap,
            OpenTPProject,
            SaveAsTPMap,
            SaveTPMap,
            ShowHideZeroValueActivities,
            SuspendGridUpdate,
            Undefined
        };



        public bool CanRunCommand(Commands cmd)
        {
            bool rval = false;
            // Each member of Commands has its own case, so the default branch is reached only by a
            // value cast from an integer outside the enum. Like Undefined, it yields false.
            switch (cmd)
            {
                case Commands.ApplyPattern:
                    rval = CanRunApplyPattern();
                    break;
                case Commands.CloseTPMap:
                    rval = CanRunCloseTPMap();
                    break;
                case Commands.CreatePattern:
                    rval = CanRunCreatePattern();
                    break;
                case Commands.ExitApp:
                    rval = CanRunExitApp();
                    break;
                case Commands.ExportToAceit:
                    rval = CanRunExportToAceit();
                    break;
                case Commands.ExportToBOEMax:
                    rval = CanRunExportToBOEMax();
                    break;
                case Commands.ExportToExcel:
                    rval = CanRunExportToExcel();
                    break;
                case Commands.ExportWBSToExcel:
                    rval = CanRunExportWBSToExcel();
                    break;
                case Commands.ExportMappingToExcel:
                    rval = CanRunExportMappingToExcel();
                    break;
                case Commands.ExportToProPricer:
                    rval = CanRunExportToProPricer();
                    break;
                case Commands.ExportToQDV:
                    rval = CanRunExportToQDV();
                    break;
                case Commands.ExportTPGen:
                    rval = CanRunExportTPGen();
                    break;
                case Commands.ImportTPGen:
                    rval = CanRunImportTPGen();
                    break;
                case Commands.ImportTPMapToQDV:
                    rval = CanRunImportTPMapToQDV();
                    break;
                case Commands.ImportWbsFromAceit:
                    rval = CanRunImportWbsFromAceit();
                    break;
                case Commands.ImportWbsFromBOEMax:
                    rval = CanRunImportWbsFromBOEMax();
                    break;
                case Commands.ImportWbsFromExcel:
                    rval = CanRunImportWbsFromExcel();
                    break;
                case Commands.ImportWbsWithMappingsFromExcel:
                    rval = CanRunImportWbsWithMappingsFromExcel();
                    break;
                case Commands.ImportWbsFromProPricer:
                    rval = CanRunImportWbsFromProPricer();
                    break;
                case Commands.ImportWbsFromQDV:
                    rval = CanRunImportWbsFromQDV();
                    break;
                case Commands.ImportWbsStart:
                    rval = CanRunImportWbsStart();
                    break;
                case Commands.ImportWbsWithMappingsStart:
                    rval = CanRunImportWbsWithMappingsStart();
                    break;
                case Commands.LaunchAbout:
                    rval = CanRunLaunchAbout();
                    break;
                case Commands.OpenTPMap:
                    rval = CanRunOpenTPMap();
                    break;
                case Commands.OpenTPProject:
                    rval = CanRunOpenTPProject();
                    break;
                case Commands.NewTPMap:
                    rval = CanRunNewTPMap();
                    break;
                case Commands.SaveAsTPMap:
                    rval = CanRunSavAsTPMap();
                    break;
                case Commands.SaveTPMap:
                    rval = CanRunSaveTPMap();
                    break;
                case Commands.ShowHideZeroValueActivities:
                    rval = CanRunShowHideZeroValueActivities();
                    break;
                case Commands.SuspendGridUpdate:
                    rval = CanRunSuspendGridUpdate();
                    break;
                case Commands.MakeAssignment:
                    rval = CanRunMakeAssignment();
                    break;
                case Commands.MappingWorksheet:
                    rval = CanRunMappingWorksheet();
                    break;
                case Commands.EditMapping:
                    rval = CanRunEditMapping();
                    break;
                case Commands.Undefined:
                    rval = CanRunUndefined();
                    break;
                default:
                    rval = CanRunUndefined();
                    break;
            }
            return rval;
        }



        // **************** Command Rules ***********************
        private bool CanRunNewTPMap()
        {
            // Needs only the installation flag, so a new map can be started even while another map
            // is open.
            return TPInstalled;
        }

        private bool CanRunOpenTPMap()
        {
            // Reads no flag, so opening a map is allowed even when TPInstalled is false.
            return true;
        }

        private bool CanRunCloseTPMap()
        {
            // Depends only on an open map; the project, WBS and QDV flags do not matter.
            return TPMapState;
        }

        private bool CanRunSaveTPMap()
        {
            bool rval = false;
            // All three flags must be true. After OpenTPMap alone (map true, project false),
            // saving is refused until OpenTPProject or an import sets the project flag.
            if ((TPMapState) && (TPInstalled) && TPProjectState)
            {
                rval = true;
            }
            return rval;
        }

        private bool CanRunSavAsTPMap()
        {
            bool rval = false;
            // This is the same test as CanRunSaveTPMap, so Save and Save As are enabled and
            // disabled together.
            if ((TPMapState) && (TPInstalled) && TPProjectState)
            {
                rval = true;
            }
            return rval;
        }

        private bool CanRunOpenTPProject()
        {
            // Offered only while the project flag is false. Once OpenTPProject runs, it drops out
            // of the menu until NewTPMap, OpenTPMap, CloseTPMap or ExitApp clears that flag.
            return ((TPMapState) && (TPInstalled) && (!TPProjectState));
        }


        private bool CanRunImportTPMapToQDV()
        {
            // Reads nothing but the QDV flag. After ImportWbsFromQDV it stays true even through
            // NewTPMap or OpenTPMap, until CloseTPMap or ExitApp.
            return QDVState;
        }

        private bool CanRunImportWbsFromExcel()
        {
            // Needs map, project and installation but not WBS, so an import can run again over an
            // already loaded WBS. Any earlier QDV import blocks it.
            return (TPMapState && TPProjectState && TPInstalled && (!QDVState));
        }

        private bool CanRunImportWbsWithMappingsFromExcel()
        {
            // Same condition as the plain Excel import, so the two are always enabled together.
            return (TPMapState && TPProjectState && TPInstalled && (!QDVState));
        }

        private bool CanRunImportWbsFromAceit()
        {
            return (TPMapState && TPProjectState && TPInstalled && (!QDVState));
        }

        private bool CanRunImportWbsFromBOEMax()
        {
            // Always false whatever the flags, so this import never appears in the menu list.
            return false;
        }

        private bool CanRunImportWbsFromProPricer()
        {
            return (TPMapState && TPProjectState && TPInstalled && (!QDVState));
        }

        private bool CanRunImportWbsFromQDV()
        {
            // Requires QDVState to be false, so once one QDV import has run a second is refused
            // until the map is closed.
            return (TPMapState && TPProjectState && TPInstalled && (!QDVState));
        }

        private bool CanRunImportWbsStart()
        {
            return true;    // appears on File menu
        }

        private bool CanRunImportWbsWithMappingsStart()
        {
            return true;    // appears on File menu
        }

        private bool CanRunImportTPGen()
        {
            // Uses the same gate as the WBS imports, and its state update likewise marks the WBS
            // loaded.
            return (TPMapState && TPProjectState && TPInstalled && (!QDVState));
        }


        private bool CanRunExportTPGen()
        {
            bool rval = false;
            // Unlike the imports, this needs the WBS loaded but not the project flag. Example: map
            // open, ImportWbsFromExcel run and QDV false gives true.
            if ((TPMapState) && WbsState && TPInstalled && (!QDVState))
            {
                rval = true;
            }
            return rval;
        }

        private bool CanRunExportToExcel()
        {
            bool rval = false;
            // There is no QDV check here, so the three Excel exports stay available after a QDV
            // import, unlike the Aceit, ProPricer and TPGen exports.
            if ((TPMapState) && WbsState && TPInstalled)
            {
                rval = true;
            }
            return rval;
        }

        private bool CanRunExportMappingToExcel()
        {
            bool rval = false;
            if ((TPMapState) && WbsState && TPInstalled)
            {
                rval = true;
            }
            return rval;
        }

        private bool CanRunExportWBSToExcel()
        {
            bool rval = false;
            if ((TPMapState) && WbsState && TPInstalled)
            {
                rval = true;
            }
            return rval;
        }


        private bool CanRunExportToAceit()
        {
            bool rval = false;
            // QDVState must be false, so this export and the ProPricer one are withheld once the
            // WBS came from QDV.
            if ((TPMapState) && WbsState && TPInstalled && (!QDVState))
            {
                rval = true;
            }
            return rval;
        }

        private bool CanRunExportToBOEMax()
        {
            // Always false whatever the flags, so this export never appears in the menu list.
            return false;
        }

        private bool CanRunExportToProPricer()
        {
            bool rval = false;
            if ((TPMapState) && WbsState && TPInstalled && (!QDVState))
            {
                rval = true;
            }
            return rval;
        }

        private bool CanRunExportToQDV()
        {
            // Independent of the map, WBS and installation flags; only ImportWbsFromQDV turns it
            // on.
            return QDVState;
        }

        private bool CanRunLaunchAbout()
        {
            return true;
        }

        private bool CanRunShowHideZeroValueActivities()
        {
            return TPMapState;
        }

        private bool CanRunExitApp()
        {
            return true;
        }

        private bool CanRunMakeAssignment()
        {
            // Only the WBS flag is read. MakeAssignment is not in cmdForMenu, so this answers
            // direct CanRunCommand calls only.
            return WbsState;
        }

        private bool CanRunUndefined()
        {
            return false;   // default is for this command not to run
        }

        private bool CanRunCreatePattern()
        {
            // Creating and applying patterns and both mapping commands share this rule: every flag
            // except QDV must be true.
            return TPMapState && TPProjectState && TPInstalled && WbsState;
        }

        private bool CanRunApplyPattern()
        {
            return TPMapState && TPProjectState && TPInstalled && WbsState;
        }

        private bool CanRunMappingWorksheet()
        {
            return TPMapState && TPProjectState && TPInstalled && WbsState;
        }

        private bool CanRunEditMapping()
        {
            return TPMapState && TPProjectState && TPInstalled && WbsState;
        }

        private bool CanRunSuspendGridUpdate()
        {
            bool rval = false;
            // Like the Excel exports, it ignores the project and QDV flags.
            if (TPMapState && WbsState && TPInstalled)
            {
                rval = true;
            }
            return rval;
        }



        // return a list of commands that can be run
        // will be used when building main menu
        public List<Commands> GetAvailableMenuList()
        {
            // A fresh list is built on every call from the current flags, so it must be fetched
            // again after UpdateCommandState. Example: after OpenTPMap with installation true, the
            // list is CloseTPMap, ExitApp, LaunchAbout, OpenTPMap, OpenTPProject, NewTPMap,
            // ShowHideZeroValueActivities.
            List<Commands> cmdList = new List<Commands>();
            foreach (Commands cmd in cmdForMenu)
            {
                if (CanRunCommand(cmd))
                {
                    cmdList.Add(cmd);
                }
            }
            return cmdList;
        }



        // update the state of the program as a result of command run
        public void UpdateCommandState(Commands cmd)
        {
            // This does not consult CanRunCommand, so it changes flags even for a command whose
            // rule is false. MappingWorksheet and EditMapping have no case and fall to the
            // default, leaving every flag unchanged.
            switch (cmd)
            {
                case Commands.ApplyPattern:
                    UpdateStateApplyPattern();
                    break;
                case Commands.CloseTPMap:
                    UpdateStateCloseTPMap();
                    break;
                case Commands.CreatePattern:
                    UpdateStateCreatePattern();
                    break;
                case Commands.ExitApp:
                    UpdateStateExitApp();
                    break;
                case Commands.ExportToAceit:
                    UpdateStateExportToAceit();
                    break;
                case Commands.ExportToExcel:
                    UpdateStateExportToExcel();
                    break;
                case Commands.ExportWBSToExcel:
                    UpdateStateExportWBSToExcel();
                    break;
                case Commands.ExportMappingToExcel:
                    UpdateStateExportMappingToExcel();
                    break;
                case Commands.ExportToProPricer:
                    UpdateStateExportToProPricer();
                    break;
                case Commands.ExportToQDV:
                    UpdateStateExportToQDV();
                    break;
                case Commands.ExportTPGen:
                    UpdateStateExportTPGen();
                    break;
                case Commands.ImportTPGen:
                    UpdateStateImportTPGen();
                    break;
                case Commands.ImportTPMapToQDV:
                    UpdateStateImportTPMapToQDV();
                    break;
                case Commands.ImportWbsFromAceit:
                    UpdateStateImportWbsFromAceit();
                    break;
                case Commands.ImportWbsFromBOEMax:
                    UpdateStateImportWbsFromBOEMax();
                    break;
                case Commands.ImportWbsFromExcel:
                    UpdateStateImportWbsFromExcel();
                    break;
                case Commands.ImportWbsWithMappingsFromExcel:
                    UpdateStateImportWbsWithMappingsFromExcel();
                    break;
                case Commands.ImportWbsFromProPricer:
                    UpdateStateImportWbsFromProPricer();
                    break;
                case Commands.ImportWbsFromQDV:
                    UpdateStateImportWbsFromQDV();
                    break;
                case Commands.ImportWbsStart:
                    UpdateStateImportStart();
                    break;
                case Commands.ImportWbsWithMappingsStart:
                    UpdateStateImportMappingsStart();
                    break;
                case Commands.LaunchAbout:
                    UpdateStateLaunchAbout();
                    break;
                case Commands.OpenTPMap:
                    UpdateStateOpenTPMap();
                    break;
                case Commands.OpenTPProject:
                    UpdateStateOpenTPProject();
                    break;
                case Commands.NewTPMap:
                    UpdateStateNewTPMap();
                    break;
                case Commands.SaveAsTPMap:
                    UpdateStateSavAsTPMap();
                    break;
                case Commands.SaveTPMap:
                    UpdateStateSaveTPMap();
                    break;
                case Commands.ShowHideZeroValueActivities:
                    UpdateStateShowHideZeroValueActivities();
                    break;
                case Commands.MakeAssignment:
                    UpdateStateMakeAssignment();
                    break;
                case Commands.Undefined:
                    UpdateStateUndefined();
                    break;
                case Commands.SuspendGridUpdate:
                    UPdateStateSuspendGridUpdate();
                    break;
                default:
                    UpdateStateUndefined();
                    break;
            }
        }


        // ********** Update the command state after command executed *************

        private void UpdateStateApplyPattern()
        {
        }

        /// <summary>
        /// Pattern commands change no flag, so the same menu stays available after them.
        /// </summary>
        private void UpdateStateCreatePattern()
        {
        }

        private void UpdateStateNewTPMap()
        {
            // Creating a map resets project and WBS but leaves QDVState as it was.
            TPMapState = true;
            TPProjectState = false;
            WbsState = false;
        }

        private void UpdateStateOpenTPMap()
        {
            // Same transitions as NewTPMap: the map flag is set and the project and WBS flags are
            // cleared.
            TPMapState = true;
            TPProjectState = false;
            WbsState = false;
        }

        private void UpdateStateCloseTPMap()
        {
            // Apart from ExitApp, this is the only update that clears QDVState, so it returns
            // every changing flag to its starting value.
            TPMapState = false;
            TPProjectState = false;
            WbsState = false;
            QDVState = false;
        }

        /// <summary>
        /// Saving changes no flag, so Save and Save As stay enabled after a save.
        /// </summary>
        private void UpdateStateSaveTPMap()
        {

        }

        private void UpdateStateSavAsTPMap()
        {

        }

        private void UpdateStateOpenTPProject()
        {
            // The WBS flag is cleared, so the exports and pattern commands disappear until a WBS
            // import runs again.
            TPMapState = true;
            TPProjectState = true;
            WbsState = false;
        }

        private void UpdateStateImportTPMapToQDV()
        {

        }

        private void UpdateStateImportWbsFromExcel()
        {
            // Each WBS import marks map, project and WBS loaded, which enables the exports and
            // pattern commands. Only the QDV import also sets QDVState.
            TPMapState = true;
            TPProjectState = true;
            WbsState = true;
        }

        private void UpdateStateImportWbsWithMappingsFromExcel()
        {
            TPMapState = true;
            TPProjectState = true;
            WbsState = true;
        }

        private void UpdateStateImportWbsFromAceit()
        {
            TPMapState = true;
            TPProjectState = true;
            WbsState = true;
        }

        private void UpdateStateImportWbsFromBOEMax()
        {
            TPMapState = true;
            TPProjectState = true;
            WbsState = true;
        }

        private void UpdateStateImportWbsFromProPricer()
        {
            TPMapState = true;
            TPProjectState = true;
            WbsState = true;
        }

        private void UpdateStateImportWbsFromQDV()
        {
            TPMapState = true;
            TPProjectState = true;
            WbsState = true;
            // This is the one place QDVState becomes true. From then on it blocks the non-QDV
            // imports and exports that check it.
            QDVState = true;
        }

        private void UpdateStateImportStart()
        {
            // Marks a project open but the WBS not loaded. With installation true and no QDV
            // import, the ImportWbsFrom commands become runnable while the exports stay off.
            TPMapState = true;
            TPProjectState = true;
            WbsState = false;
        }

        private void UpdateStateImportMappingsStart()
        {
            TPMapState = true;
            TPProjectState = true;
            WbsState = false;
        }

        // import TPGen
        private void UpdateStateImportTPGen()
        {
            // Leaves the same state as a WBS import, without touching QDVState.
            TPMapState = true;
            TPProjectState = true;
            WbsState = true;
        }


        /// <summary>
        /// Exports only read state, so this and the other export updates below change no flag.
        /// </summary>
        private void UpdateStateExportTPGen()
        {

        }

        private void UpdateStateExportToAceit()
        {

        }

        private void UpdateStateExportToExcel()
        {

        }

        private void UpdateStateExportWBSToExcel()
        {

        }

        private void UpdateStateExportMappingToExcel()
        {

        }
        private void UpdateStateExportToProPricer()
        {

        }

        private void UpdateStateExportToQDV()
        {

        }

        private void UpdateStateLaunchAbout()
        {

        }

        // no state change
        private void UpdateStateShowHideZeroValueActivities()
        {

        }

        // set all false, though app will exit anyway
        private void UpdateStateExitApp()
        {
            TPMapState = false;
            TPProjectState = false;
            WbsState = false;
            QDVState = false;
        }


        private void UpdateStateMakeAssignment()
        {

        }

        private void UpdateStateUndefined()
        {

        }

        private void UPdateStateSuspendGridUpdate()
        {

        }
    }
}
