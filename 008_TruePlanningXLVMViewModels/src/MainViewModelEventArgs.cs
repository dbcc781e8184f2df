/*
 * Wraps each dialog view model in its own EventArgs class, so a handler can tell the dialog by the
 * event's type. Every class takes its values in the constructor and exposes them through get-only
 * properties, so a payload cannot be repointed after it is raised. The view models are reference
 * types, so the handler and the raiser hold the same object: what the dialog writes into it, such
 * as a cancel flag or chosen values, is what the raiser reads once the handler returns.
 */
using System;

namespace TruePlanningXLVM.ViewModels
{
    /// <summary>
    /// The payloads of MainViewModel's dialog events: the dialog's view model, and for the
    /// selectors whether the dialog is shown (false when an automation caller drives it).
    /// </summary>
    public class MainViewModel_LaunchPrefsEventArgs : EventArgs
    {
        public SheetSelectorViewModel VM { get; }
        /// <summary>
        /// No null check: a null vm is stored as is and reaches the handler.
        /// </summary>
        public MainViewModel_LaunchPrefsEventArgs(SheetSelectorViewModel vm) { VM = vm; }
    }

    public class MainViewModel_LaunchInpMetEventArgs : EventArgs
    {
        public SelInputMetricsViewModel VM { get; }
        public bool ShowDialog { get; }
        public MainViewModel_LaunchInpMetEventArgs(SelInputMetricsViewModel vm, bool showDialog) { VM = vm; ShowDialog = showDialog; }
    }

    public class MainViewModel_SetMenuStatusEventArgs : EventArgs
    {
        public string Msg { get; }
        public MainViewModel_SetMenuStatusEventArgs(string msg) { Msg = msg; }
    }

    public class MainViewModel_SetupCalibrationEventArgs : EventArgs
    {
        public CalibSetupViewModel VM { get; }
        /// <summary>
        /// Kept beside VM; the view model's own SetDataFromAPI fills its fields and clears Cancled
        /// without any dialog.
        /// </summary>
        public bool IsAPI { get; }
        public MainViewModel_SetupCalibrationEventArgs(CalibSetupViewModel vm, bool isAPI) { VM = vm; IsAPI = isAPI; }
    }

    public class MainViewModel_SetupTemporalEventArgs : EventArgs
    {
        public TemporalSelectedViewModel VM { get; }
        public bool ShowDialog { get; }
        public MainViewModel_SetupTemporalEventArgs(TemporalSelectedViewModel vm, bool showDialog) { VM = vm; ShowDialog = showDialog; }
    }

    public class MainViewModel_DirtyProjectHanlingEventArgs : EventArgs
    {
        public DirtyProjectHandlerViewModel VM { get; }
        public MainViewModel_DirtyProjectHanlingEventArgs(DirtyProjectHandlerViewModel vm) { VM = vm; }
    }

    public class MainViewModel_DirtyExcelHandlingEventArgs : EventArgs
    {
        public DirtyExcelHandlerViewModel VM { get; }
        public MainViewModel_DirtyExcelHandlingEventArgs(DirtyExcelHandlerViewModel vm) { VM = vm; }
    }

    public class MainViewModel_SelectCalculatorsEventArgs : EventArgs
    {
        public CalculatorSelectedViewModel VM { get; }
        public bool ShowDialog { get; }
        public MainViewModel_SelectCalculatorsEventArgs(CalculatorSelectedViewModel vm, bool showDialog) { VM = vm; ShowDialog = showDialog; }
    }

    public class MainViewModel_HelpFormEventArgs : EventArgs
    {
        /// <summary>
        /// HelpFormViewModel has no members, so this payload carries only the object itself.
        /// </summary>
        public HelpFormViewModel VM { get; }
        public MainViewModel_HelpFormEventArgs(HelpFormViewModel vm) { VM = vm; }
    }

    public class MainViewModel_LaunchLookupCalcValuesEventArgs : EventArgs
    {
        public LookupCalcValViewModel VM { get; }
        public MainViewModel_LaunchLookupCalcValuesEventArgs(LookupCalcValViewModel vm) { VM = vm; }
    }

    public class MainViewModel_CreateProjectInfoEventArgs : EventArgs
    {
        public CreateProjectInfoViewModel VM { get; }
        public MainViewModel_CreateProjectInfoEventArgs(CreateProjectInfoViewModel vm) { VM = vm; }
    }

    public class MainViewModel_ReportsEventArgs : EventArgs
    {
        /// <summary>
        /// The view model also holds the Cost Objects row it was made for, read through its Row
        /// property.
        /// </summary>
        public ReportsViewModel VM { get; }
        public MainViewModel_ReportsEventArgs(ReportsViewModel vm) { VM = vm; }
    }
}
