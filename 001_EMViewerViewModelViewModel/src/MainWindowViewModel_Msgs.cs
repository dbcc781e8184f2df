/*
 * Defines the event-argument types raised by the main window and mapper view models. Each is an
 * EventArgs subclass that carries at most one value, fixed by its constructor. Most expose that
 * value through a private setter, so handlers can read it but not replace it. Reference payloads
 * such as lists, tables and ExternalProduct objects are stored as given, so later changes made by
 * either side are visible to the other. LaunchInfo is the exception.
 */
using System;
using System.Collections.Generic;
using static EMViewerViewModel.ViewModel.CommandControl;
using LaunchPadUtility;
using System.Data;

namespace EMViewerViewModel.ViewModel
{
    public class MainWindowViewModel_DisplayMsgEventArgs : EventArgs
    {
        public string Msg { get; private set; }
        public MainWindowViewModel_DisplayMsgEventArgs(string inMsg)
        {
            Msg = inMsg;
        }
    }

    public class MainWindowViewModel_GetUserToSelectProject : EventArgs
    {
        /// <summary>
        /// Unlike the other types here, Msg has a public setter, so a handler can overwrite it
        /// after the event is raised.
        /// </summary>
        public String Msg { get; set; }
        public MainWindowViewModel_GetUserToSelectProject(String inMsg)
        {
            Msg = inMsg;
        }
    }

    public class MainWindowViewModel_GetExternalProductFile : EventArgs
    {
        /// <summary>
        /// Keeps the caller's list itself, not a copy.
        /// </summary>
        public List<String> Msg { get; private set; }
        public MainWindowViewModel_GetExternalProductFile(List<String> inMsg)
        {
            Msg = inMsg;
        }
    }

    public class MainWindowViewModel_LaunchInfoChange : EventArgs
    {
        public LaunchInfo li { get; private set; }
        public MainWindowViewModel_LaunchInfoChange(LaunchInfo  lInfo)
        {
            // li is a separate instance built from lInfo, not lInfo itself; how much of its
            // content is copied depends on that LaunchInfo constructor.
            li = new LaunchInfo(lInfo);
        }
    }

    public class MainWindowViewModel_GetNewTPMapFileNameEventArgs : EventArgs
    {
        public string Msg { get; private set; }
        public MainWindowViewModel_GetNewTPMapFileNameEventArgs(string inMsg)
        {
            Msg = inMsg;
        }
    }

    public class MainWindowViewModel_SaveAsTPMapFileNameEventArgs : EventArgs
    {
        public string Msg { get; private set; }
        public MainWindowViewModel_SaveAsTPMapFileNameEventArgs(string inMsg)
        {
            Msg = inMsg;
        }
    }

    public class MainwindowViewModel_GetNewWbsFileNameEventArgs : EventArgs
    {
        public string Msg { get; private set; }
        public MainwindowViewModel_GetNewWbsFileNameEventArgs(string inMsg)
        {
            Msg = inMsg;
        }
    }

    public class MainWindowViewModel_GetExternalProductFileNameEventArgs : EventArgs
    {
        /// <summary>
        /// ep is the caller's ExternalProduct reference, shared with whoever raised the event.
        /// </summary>
        public ExternalProduct ep { get; private set; }
        public MainWindowViewModel_GetExternalProductFileNameEventArgs(ExternalProduct inEP)
        {
            ep = inEP;
        }
    }

    public class MainWindowViewModel_HideGenericCOsTabEventArgs : EventArgs
    {
        /// <summary>
        /// A plain bool, unlike the string flags carried by the toggle and suspend types below.
        /// </summary>
        public bool Hide { get; private set; }
        public MainWindowViewModel_HideGenericCOsTabEventArgs(bool inHide)
        {
            Hide = inHide;
        }
    }

    public class MainWindowViewModel_SaveExternalProductFileNameEventArgs : EventArgs
    {
        public ExternalProduct ep { get; private set; }
        public MainWindowViewModel_SaveExternalProductFileNameEventArgs(ExternalProduct inEP)
        {
            ep = inEP;
        }
    }

    public class MainWindowViewModel_ManageMenusEventArgs : EventArgs
    {
        /// <summary>
        /// Holds the Commands entries from CommandControl, which is imported with using static so
        /// the type needs no prefix.
        /// </summary>
        public List<Commands> cc { get; private set; }
        public MainWindowViewModel_ManageMenusEventArgs(List<Commands> inCC)
        {
            cc = inCC;
        }
    }

    public class MainwindowViewModel_ExportResultDataToExcel : EventArgs
    {
        /// <summary>
        /// Each of the three export types carries only a file name string and none of the data to
        /// export.
        /// </summary>
        public string fileName { get; private set; }
        public MainwindowViewModel_ExportResultDataToExcel(String inFileName)
        {
            fileName = inFileName;
        }
    }

    public class MainwindowViewModel_ExportMappingDataToExcel : EventArgs
    {
        public string fileName { get; private set; }
        public MainwindowViewModel_ExportMappingDataToExcel(String inFileName)
        {
            fileName = inFileName;
        }
    }

    public class MainwindowViewModel_ExportWBSDataToExcel : EventArgs
    {
        public string fileName { get; private set; }
        public MainwindowViewModel_ExportWBSDataToExcel(String inFileName)
        {
            fileName = inFileName;
        }
    }

    public class MainWindowViewModel_ToggleShowHideZeroActs : EventArgs
    {
        /// <summary>
        /// The flag is a free-form string; nothing here restricts or checks its value.
        /// </summary>
        public string flag { get; private set; }
        public MainWindowViewModel_ToggleShowHideZeroActs(string inFlag)
        {
            flag = inFlag;
        }
    }

    public class MapperViewModel_LaunchPercentDlgEventArgs : EventArgs
    {
        public string Msg { get; private set; }
        public MapperViewModel_LaunchPercentDlgEventArgs(string inMsg)
        {
            Msg = inMsg;
        }
    }

    public class MapperViewModel_LaunchDetailedPercentDlgEventArgs : EventArgs
    {
        /// <summary>
        /// Holds the DataTable by reference, so rows added after the event is raised are still seen
        /// by the handler.
        /// </summary>
        public DataTable Msg { get; private set; }
        public MapperViewModel_LaunchDetailedPercentDlgEventArgs(DataTable inMsg)
        {
            Msg = inMsg;
        }
    }

    public class MapperViewModel_LaunchDetailedResPercentDlgEventArgs : EventArgs
    {
        public DataTable Msg { get; private set; }
        public MapperViewModel_LaunchDetailedResPercentDlgEventArgs(DataTable inMsg)
        {
            Msg = inMsg;
        }
    }

    public class MapperViewModel_DisplayMessageEventArgs : EventArgs
    {
        public string Msg { get; private set; }
        public MapperViewModel_DisplayMessageEventArgs(string inMsg)
        {
            Msg = inMsg;
        }
    }

    /// <summary>
    /// Carries no data; raising the event is the whole message.
    /// </summary>
    public class MapperViewModel_IncludeChildrenDlgEventArgs : EventArgs
    {
        public MapperViewModel_IncludeChildrenDlgEventArgs()
        {
        }
    }

    public class MapperViewModel_LaunchWbsCopyDlgEventArgs : EventArgs
    {
        /// <summary>
        /// A Guid, the same type the tree items use for UniqueId, so it can be passed straight to
        /// GetTreeViewById.
        /// </summary>
        public Guid COId { get; private set; }
        public MapperViewModel_LaunchWbsCopyDlgEventArgs(Guid inCOId)
        {
            COId = inCOId;
        }
    }

    public class MapperViewModel_AllowExitEventArgs : EventArgs
    {
        /// <summary>
        /// Carries a value of the nested type UserWantsToSaveState declared inside
        /// MainWindowViewModel.
        /// </summary>
        public MainWindowViewModel.UserWantsToSaveState state { get; private set; }
        public MapperViewModel_AllowExitEventArgs(MainWindowViewModel.UserWantsToSaveState inState)
        {
            state = inState;
        }
    }

    public class MainWindowViewModel_ExportProPricerDataEventArgs : EventArgs
    {
        public string Msg { get; private set; }
        public MainWindowViewModel_ExportProPricerDataEventArgs(string inMsg)
        {
            Msg = inMsg;
        }
    }

    public class MainWindowViewModel_SuspendGridUpdate : EventArgs
    {
        /// <summary>
        /// Like the toggle type above, this uses a string flag rather than a bool.
        /// </summary>
        public string flag { get; private set; }
        public MainWindowViewModel_SuspendGridUpdate(string inFlag)
        {
            flag = inFlag;
        }
    }
}
