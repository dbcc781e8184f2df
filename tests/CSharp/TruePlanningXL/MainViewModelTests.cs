/*
 * Tests MainViewModel's decisions without Excel or TruePlanning. RecordingBrain stands in for
 * IBrain: calls that matter append a short string to Calls, and queries answer from public fields
 * each test sets first. Dialogs are replaced by handlers on the view model's events, which write
 * the user's answer into the event's view model before the view model reads it. Each test then
 * compares the exact order of recorded calls and the fields the view model changed, such as
 * ExcelDirty, Operation and Prefs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TruePlanningXLBrain;
using TruePlanningXLDomain;
using TruePlanningXLVM.ViewModels;
using TrueViewerDomain;
using Xunit;

namespace Program.Tests.TruePlanningXL
{
    /// <summary>A brain that records the calls MainViewModel makes and answers from its fields.</summary>
    class RecordingBrain : IBrain
    {
        /// <summary>
        /// Records only the calls whose order the tests check, in the order they happen. Calls that
        /// report status, log or fill sheet data record nothing.
        /// </summary>
        public List<string> Calls = new List<string>();
        public Preferences Prefs = new Preferences();
        /// <summary>
        /// An empty FileName means no project is open, because IsProjectOpen tests for it and
        /// StopTruePlanning resets it.
        /// </summary>
        public string FileName = "";
        /// <summary>
        /// OpenSucceeds and PbsValid start true, so a test only sets the failure it needs.
        /// </summary>
        public bool ProjectDirty, ExcelDirty, OpenSucceeds = true, PbsValid = true;
        public CurrentOperation Operation;
        public Exception CreateFails;
        /// <summary>
        /// Returned as is by SheetSetUpForCalibration. Tests replace it with an error key to steer
        /// calibration.
        /// </summary>
        public string CalibrationStatus = "BasicCalibSetupValid";

        void Call(string name) { Calls.Add(name); }

        public void SendMsg(string msg) => Call("SendMsg " + msg);
        public void SendStatus(string status) { }
        public void LogMsg(string msg) { }
        public void SendErrMsg(string msg, string detail) => Call("SendErrMsg " + msg);
        /// <summary>
        /// Resource lookup returns the key itself, so recorded messages read as keys such as
        /// "SendMsg Err_NotEnoughDataToOpenSheet".
        /// </summary>
        public string LRS(string strName) => strName;
        public void SetIsAPI(bool isAPI) { }
        public string GetAPIMessage() => "";
        public void SetCurrentOperation(CurrentOperation op) { Operation = op; }
        public void LoadPreferences() { }
        public Preferences GetPreferences() => Prefs;
        public void UpdatePreferences(Preferences prefs) { Prefs = prefs; }
        public void SavePreferenceData() => Call("SavePreferenceData");
        /// <summary>
        /// Answers from the current Prefs, so a fresh Preferences counts as nothing selected.
        /// </summary>
        public bool AnyInputMetricSelected() => Prefs.AnyInputMetricsSeledted();
        public void SetProjectDataPreferences(bool a, bool b, bool c, bool d, bool e, bool f) { }
        public List<string> GetCreateProjectDefaultValues() => new List<string> { "", "", "" };
        public void SetCreateProjectDefaultValues(string values) => Call("SetCreateProjectDefaultValues " + values);
        public Tuple<List<string>, List<string>, List<string>> GetCreateProjectInfoLists() =>
            Tuple.Create(new List<string>(), new List<string>(), new List<string>());
        public bool IsProjectOpen() => FileName != "";
        public bool TestAndNotifyTPProjectOpen() => IsProjectOpen();
        public string GetTPFileName() => FileName;
        public void SetTPFileName(string fileName) { FileName = fileName; }
        public bool GetProjectDirty() => ProjectDirty;
        /// <summary>
        /// Records the path on every attempt but sets FileName only on success, so a failed open
        /// leaves no project open.
        /// </summary>
        public bool OpenTruePlanningProject(string projectPath)
        {
            Call("Open " + projectPath);
            if (OpenSucceeds) FileName = projectPath;
            return OpenSucceeds;
        }
        public void ApiOpenProjectForModelCenter() { }
        public void CreateTruePlanningProject(string countryName, string escName, string pppYear, bool isMetricDefault, string fileName)
        {
            // The call is recorded before the throw, so a failing create still shows "Create"
            // ahead of any cleanup.
            Call("Create " + escName);
            if (CreateFails != null) throw CreateFails;
            FileName = fileName;
        }
        public void AddGlobalEscalationSet(string escName, string fileName) => Call("AddGlobalEscalationSet " + escName);
        public void RemoveGlobalEscalation(string escName) => Call("RemoveGlobalEscalation " + escName);
        /// <summary>
        /// Saving clears ProjectDirty, so later dirty checks see a saved project.
        /// </summary>
        public void SaveTruePlanningProject() { Call("Save"); ProjectDirty = false; }
        public bool SaveAsTruePlanningProject(string fileName) { Call("SaveAs " + fileName); return true; }
        public void StopTruePlanning(string wbName) { Call("Stop"); FileName = ""; }
        public void CalculateProject(bool fillExcel, bool isCreate, bool updateClones) => Call("Calculate");
        /// <summary>
        /// Returns false with every argument.
        /// </summary>
        public bool RunCalculators(bool allCalculators) { Call("RunCalculators"); return false; }
        public string SheetSetUpForCalibration() => CalibrationStatus;
        public void CalibrateBasic(bool worksheetSetsChanged) => Call("CalibrateBasic");
        public void CalibrateDouble(bool worksheetSetsChanged) => Call("CalibrateDouble");
        public Tuple<string, string, string, string, string, List<string>, List<string>> GetCalculatorInputValues(string sheetName, int row, int col) => null;
        public bool GetExcelDirty() => ExcelDirty;
        public void SetExcelDirty(bool dirty) { ExcelDirty = dirty; }
        public string GetOriginalWorkBookName() => null;
        public void SetOriginalWorkbookName(string wbName) { }
        /// <summary>
        /// Only the sheet name is recorded. Row, column and values are not checked.
        /// </summary>
        public void SetDirtyDictionary(string sheetName, int row, int col, object[,] values) => Call("SetDirtyDictionary " + sheetName);
        public void SetCalculatorRunYes(int row, int col, string sheetName, object[,] values) => Call("SetCalculatorRunYes " + sheetName);
        public bool ValidPBSSheetExists() => PbsValid;
        public bool SheetExistsByID(string sheetId) => false;
        public ExcelData GetSheetDataByName(string sheetName) => new ExcelData();
        public List<string> GetListOfSheets() => new List<string>();
        public string GetCurrentSheet() => "";
        public void SelectSheetByName(string sheetName) { }
        public void SelectSheetById(string sheetId) { }
        public void UpdateCellOnSheet(string sheetName, int row, int col, string value) { }
        public void CreateCOSheets() => Call("CreateCOSheets");
        public void CreateCOSheetAllInputs() => Call("CreateCOSheetAllInputs");
        public void CreateTemporalSheets() { }
        public void CreateCalculatorSheets() { }
        public void FillExcelFromProject(bool updateInputs) => Call("FillExcelFromProject");
        public void FillExcelFromPreferences() { }
        public void FillPBSSheet() => Call("FillPBSSheet");
        public void FindingsFullLoad() { }
        public void InputDiff() { }
        public void GetPivotData() { }
        public List<int> FindMCOptimizerColumnsInInpMetData() => new List<int>();
        public List<List<string>> AddMCOptimizerColumnstoInpMetData(List<List<string>> inpMetData) => inpMetData;
        public void GetDetailedMCResults(int row) { }
        public List<string> GetCatalog(string type) => new List<string>();
        public object[,] GetReport(string favoriteName, int row) => new object[0, 0];
    }

    public class MainViewModelTests
    {
        [Theory]
        [InlineData("Cancel", "")]
        [InlineData("Save", "Save,Open b.tpprj,FillExcelFromProject")]
        [InlineData("Discard", "Open b.tpprj,FillExcelFromProject")]
        public void OpeningOverADirtyProjectFollowsTheUsersChoice(string choice, string calls)
        {
            var brain = new RecordingBrain { FileName = "a.tpprj", ProjectDirty = true, PbsValid = true };
            var vm = new MainViewModel(brain, "16.2");
            // Stands in for the dirty-project dialog by giving it the choice under test.
            vm.DirtyProjectHandlingEvent += (s, e) => e.VM.userSelectedAction = choice;

            vm.OpenProject("Book1", "b.tpprj", false);

            // Cancel makes no calls at all. Save writes the old project before opening. Discard
            // opens without saving, and in every case the operation ends as NONE.
            Assert.Equal(calls, string.Join(",", brain.Calls));
            Assert.Equal(CurrentOperation.NONE, brain.Operation);
        }

        [Fact]
        public void OpeningWithoutAValidSheetAndNoSelectionStopsBeforeFilling()
        {
            // An invalid cost-object sheet plus a fresh Prefs with nothing selected makes the view
            // model show the input/metric dialog.
            var brain = new RecordingBrain { PbsValid = false };
            var vm = new MainViewModel(brain, "16.2");
            SelInputMetricsViewModel shown = null;
            vm.LaunchMainViewInpMetDialogEvent += (s, e) => shown = e.VM;

            vm.OpenProject("Book1", "b.tpprj", false);

            Assert.NotNull(shown);
            // The handler leaves that dialog unanswered, so after the open only the message is
            // sent and FillExcelFromProject never runs.
            Assert.Equal("Open b.tpprj,SendMsg Err_NotEnoughDataToOpenSheet", string.Join(",", brain.Calls));
        }

        [Fact]
        public void FailedCreateRemovesTheAddedEscalationAndStops()
        {
            var brain = new RecordingBrain { CreateFails = new Exception("no country") };
            var vm = new MainViewModel(brain, "16.2");

            // With preExistingEscal false, the escalation set is added before the create. After
            // the exception it is removed, the exception's message is shown and the project is
            // stopped.
            vm.CreateProject("Book1", "USA", "Esc2020", "2020", false, "new.tpprj", preExistingEscal: false);

            Assert.Equal(new List<string> { "AddGlobalEscalationSet Esc2020", "Create Esc2020", "RemoveGlobalEscalation Esc2020",
                "SendErrMsg no country", "Stop" }, brain.Calls);
        }

        [Fact]
        public void CreatedProjectIsCalculatedAndSaved()
        {
            var brain = new RecordingBrain();
            var vm = new MainViewModel(brain, "16.2");
            var status = new List<string>();
            vm.SetMenuStatusEvent += (s, e) => status.Add(e.Msg);

            // With preExistingEscal left at its default, no AddGlobalEscalationSet or
            // RemoveGlobalEscalation is recorded.
            vm.CreateProject("Book1", "USA", "Esc2020", "2020", false, "new.tpprj");

            Assert.Equal(new List<string> { "Create Esc2020", "Calculate", "RunCalculators", "Save" }, brain.Calls);
            Assert.Contains("ProjectFileSame", status);
            // The view model clears ExcelDirty itself, because the fake's Calculate and Save do
            // not touch it.
            Assert.False(brain.ExcelDirty);
        }

        [Fact]
        public void CalculatorSheetChangeMarksTheCalculatorToRun()
        {
            var brain = new RecordingBrain();
            var vm = new MainViewModel(brain, "16.2");

            // The last argument is the sheet type. Only the "Calculator" change records anything:
            // the dirty entry, then the run flag. The "Cost Objects" change adds no call here.
            vm.ExcelSheetChanged("Mass Calc", 4, 3, new object[1, 1], "Calculator");
            vm.ExcelSheetChanged("Cost Objects", 4, 3, new object[1, 1], "Cost Objects");

            Assert.True(brain.ExcelDirty);
            Assert.Equal(new List<string> { "SetDirtyDictionary Mass Calc", "SetCalculatorRunYes Mass Calc" }, brain.Calls);
        }

        [Fact]
        public void TemporalSelectionIsStoredUnlessCanceled()
        {
            var brain = new RecordingBrain();
            var vm = new MainViewModel(brain, "16.2");
            vm.LaunchTemporalsEvent += (s, e) =>
            {
                e.VM.SelectedTemporals.Add("Hardware~!~Labor~!~Rate");
                // OKClicked marks the selection as accepted, and the view model then copies it
                // into Prefs and saves the preferences.
                e.VM.OKClicked();
            };

            vm.LaunchTemporalSelect(true);

            Assert.Equal(new List<string> { "Hardware~!~Labor~!~Rate" }, brain.Prefs.GetSelectedTemporalInputFullPaths());
            Assert.Contains("SavePreferenceData", brain.Calls);
        }

        [Fact]
        public void CalibrationWithoutAnInputOpensTheSetupWhichSelectsItsColumns()
        {
            var brain = new RecordingBrain { FileName = "a.tpprj", CalibrationStatus = "Err_Calibration_CalibrationInputNotSelected" };
            var vm = new MainViewModel(brain, "16.2");
            vm.LaunchSetupCalibrationEvent += (s, e) =>
            {
                e.VM.CalibInputA = "Weight";
                e.VM.CalibMetric = "Estimated Cost";
                e.VM.CalibTolerance = 0.5;
                e.VM.CreateColumnsClicked = true;
                e.VM.Cancled = false;
            };

            // The error status makes the view model send the message first, then open the
            // calibration setup instead of calibrating.
            vm.RunCalibration("Book1");

            Assert.StartsWith("SendMsg Err_Calibration_CalibrationInputNotSelected", brain.Calls[0]);
            Assert.DoesNotContain("CalibrateBasic", brain.Calls);
            Assert.Equal(0.5, brain.Prefs.CalibrationTolerance);
            // The setup's values reach Prefs: the tolerance as given, and the input and metric as
            // selected columns with their "Type~!~Name" paths.
            Assert.Equal(new[] { "Input~!~Weight", "Metric~!~Estimated Cost" }, brain.Prefs.selectedImpMet.Values.Select(c => c.FullPath));
        }

        [Fact]
        public void ClosingWithDirtySheetsAsksToCalculateFirst()
        {
            var brain = new RecordingBrain { FileName = "a.tpprj", ExcelDirty = true, ProjectDirty = true };
            var vm = new MainViewModel(brain, "16.2");
            // ExcelDirty is still true when this handler runs, so the user chooses to calculate.
            vm.DirtyExcelHandlingEvent += (s, e) => e.VM.Calculate = brain.ExcelDirty;
            // IgnoreStr answers the dirty-project question without saving, so no "Save" call
            // appears.
            vm.DirtyProjectHandlingEvent += (s, e) => e.VM.userSelectedAction = e.VM.IgnoreStr;

            vm.ExcelClosing("Book1");

            Assert.Equal(new List<string> { "Calculate", "Stop" }, brain.Calls);
            // Calculation runs before Stop, and ExcelDirty is cleared by the view model, not by
            // the fake's Calculate.
            Assert.False(brain.ExcelDirty);
        }
    }
}
