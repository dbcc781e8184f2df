/*
 * Declares the operations for .tpmap files. Only the signatures are given here, and results come
 * back through return values, out parameters and one ref parameter. Callers pass the file name
 * and, for reading, an application path.
 */
using System;
using System.Collections.Generic;
using EMViewerLib.Domain;
using LaunchPadUtility;

namespace EMViewerLib.BL
{
    /// <summary>
    /// Reads and writes .tpmap files (the PBS, the WBS and the mapping between them) of one file
    /// version.
    /// </summary>
    public interface IXmlHandler
    {
        /// <summary>
        /// The caller passes both trees, the currency symbol, the fiscal year rows and launch
        /// details; the target file comes last.
        /// </summary>
        void SaveFullXmlToFile(string projName, Guid projId, string currencySymbol, WbsTreeNode wbs, PBSTreeNode pbs,
            List<List<string>> fiscalYearData, LaunchInfo li, string fileName);
        string GetEmptyPbsWbsXml(string projName);
        void GetProjectNameandId(out string projName, out Guid projId, string fileName);
        WbsTreeNode FillWbsNodeFromXml(PBSTreeNode pbs, string fileName, string appPath, out string currencySymbol);
        WbsTreeNode FillWbsNodeFromXmlNoAssignment(PBSTreeNode pbs, string fileName, string appPath, out string currencySymbol);
        /// <summary>
        /// The PBS tree is passed by ref, so an implementation may replace the caller's tree.
        /// idKeeper is a sorted map from one Guid to another, supplied by the caller.
        /// </summary>
        void AddAssignmentsToExistingWbsPBSFromFile(ref PBSTreeNode pbs, WbsTreeNode wbs, string fileName, string appPath, SortedDictionary<Guid, Guid> idKeeper);
        /// <summary>
        /// Both trees and the currency symbol come back as out parameters.
        /// </summary>
        void FillWbsAndPbsNodeFromXml(out WbsTreeNode wbs, out PBSTreeNode pbs, out string currencySymbol, string fileName, string appPath, LifeCylcleList lcList);
        SortedDictionary<string, PbsTreeWbsAssignmentElement> GetGenericAssignments(string fileName, string appPath, LifeCylcleList lcList);
        void CreateAndSavetpMapFileforProPricer(string fileName);
        void CreateLaunchingTPMapFile(LaunchInfo.LaunchMode mode, string fileName, string targetFile);
        void CreateTPMapforProPricerExport(string projName, Guid projId, string currencySymbol, WbsTreeNode wbs, PBSTreeNode pbs,
            List<List<string>> fiscalYearData, LaunchInfo li, string fileName);
    }
}
