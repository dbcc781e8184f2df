using System;
using System.Collections.Generic;
using EMViewerLib.Domain;
using LaunchPadUtility;

namespace EMViewerLib.DAL
{
    /// <summary>
    /// What the program asks of a TruePlanning release: sessions, projects, the PBS and the global
    /// cost-object tree. TPBridgeFactory picks the class for the installed release.
    /// </summary>
    public interface ITruePlanningBridge
    {
        void SetLog(IEMVLog inLog);
        void SetConnectionName(string conName);
        string GetFirstConnectionName();
        void ConfigureEnvironment();
        bool IsTPLicensed();
        void OpenTruePlanning();
        void OpenTruePlanningNoSession();
        void CloseTruePlanning();
        List<TPProjectDetails> GetProjectList(string TPVersion);
        void OpenProject(TPProjectDetails td);
        void OpenProjectFromFile(TPProjectDetails td);
        void CloseProject();
        string GetOpenProjectName();
        Guid GetOpenProjectdId();
        string GetOpenProjectCurrencySymbol();
        void FillPbsTreeList(ref PBSTreeList pbsTreeList, string appPath, LifeCylcleList lcList);
        void FillGlobalCOTree(ref GCOTreeCostObject gcoNode);
        string GetCOName(Guid Id);
        string GetNoteInfoFromCO(Guid Id);
    }
}
