using System;
using System.Collections.Generic;
using TrueViewerDomain;

namespace TrueViewerLib
{
    /// <summary>
    /// Carries one log message from a bridge.
    /// </summary>
    public class TP2016Msg_EventArgs : EventArgs
    {
        public string Msg { get; private set; }

        public TP2016Msg_EventArgs(string inMsg)
        {
            Msg = inMsg;
        }
    }

    /// <summary>
    /// What every per-version bridge to TruePlanning offers: licence, commands, findings and cost
    /// tables over project files.
    /// </summary>
    public interface ITPBridge
    {
        event EventHandler<TP2016Msg_EventArgs> LogMsgEvent;
        void ConfigureEnvironment();
        bool IsLicensed();
        string ProcessCommand(string data);
        ExcelData GenerateFindingsFile(List<DirFileElement> projects);
        ExcelData GenerateFindingsFileFromTemplate(List<string> providedHeaders, List<DirFileElement> projects);
        ExcelData GetCostByPhase(List<DirFileElement> projects);
        ExcelData GetProjectEstimatedCost(List<DirFileElement> projects);
        ExcelData GetProjectLaborRequirement(List<DirFileElement> projects);
        ExcelData GetProjectECandLR(List<DirFileElement> projects);
    }
}
