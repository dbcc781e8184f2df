using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace TPDomain
{
    //this is the highest level class of the domain objects so this is the right place
    //to define only an interface to the domain layer
    public interface ITPData : IDisposable
    {
        /// Helper Methods to retrieve data
        DataTable GetProjectList();


        /// Methods to import data
        //this method implies that the db is stored in the Program Files TruePlanning folder
        void LoadAndCalcProject(string projectName);
        //each of the method for opening in this interface does perform a calculate
        void LoadAndCalcProject(string projectName, string projectOwner);
        void LoadAndCalcProjectFromFile(string fileName);

        void CloseProject();
        void CloseSession();
        void CloseSessionAndApp();
        void SetProjectName(string pName);


        TPProject GetProjectData();

        List<TPEscalation> GetEscalationData();

        TPCatalogList FillNonTemporalUniqueInputsList(int CONumberingStart);





        TPCatalogList FillAllInputsListForNotes(int CONumberingStart);

        //this methods is for performance reasons. This function takes a COs and fills the data for all its children
        // this is the central call of the whole extract funcionality of this Add-In. It takes a TPCostOjectBase
        // that is the root of the tree and extracts the complete tree as a List of List of data that are in CO based
        // in C# this means that we want to export data in a lists of double linked list. This would lead
        // to very heavy manipulation of the structures when using in excel. Therefore each line in Excel has all

        // the static data for this COs
        // in the outer list there are the single line of excel already
        // the inner list are the cols
        // this methods does not check whether there are activties or more than one wsset per CO
        //so for performance reaons this should only be used when calling this function for a single CO

        //this method takes an external var and appends to it
        void FillExcelRowFromTPTemporalData(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList, string inputName, SortedDictionary<string, List<string>> inputSD);


        SortedDictionary<string, List<string>> GetCODefWithTemporalInputs();

        void FillExcelRowFromTPData(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList);


        List<List<string>> GetWorkSheetDataDump();

        //this method also returns the List of needed Ndaine per CO Type
        //all of them have the same order since the outer dictionary is a SortedDict
        SortedDictionary<string, List<string>> GetActivityDefNamesByCODef(List<string> coTypesUsed);


        /// <summary>
        /// ref lets the implementation replace the caller's TPProject object, not just change its
        /// fields.
        /// </summary>
        void CreateProject(ref TPProject newProj);

        void AddEscalations(List<TPEscalation> escList);
        void SaveProject();
        void ExportProject(string fileName, string filePath);

        ///WORKSHEET OPERATIONS
        ///this method adds the worksheets to the corresponding COs of that name. If a worksheet is missing all its COs, the whole sheet is ignored

        void AddWorksheetsToProject(object[,] values, int rowCnt, int colCnt, SortedDictionary<string, int> headers);


        /// This method processes a spread input: it adds numbers and _ as needed, cretates a wset for that input in the CO
        void ProcessSpreadInput(object[,] values, int rowCntValues, int colCntValues, string inputName, SortedDictionary<string, List<string>> usedCOs);


        SortedDictionary<string, List<string>> GetTemporalInputByInProjectCODefList();

        int GetFiscalYear();

        // this method is the export function for notes: only one go through the tree and export of all needed data, not only
        // but only the needed cols (Node Path, Notes, Note Date, Note Rev). Since activities are ignored as well, the possibility
        // for performance issues is lower.
        void FillExcelRowFromTPDataForNotes(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList);
        void FillExcelRowFromTPDataForNotesTransposed(TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList);

        /// <summary>
        /// This returns a rectangular object[,] instead of the nested string lists from
        /// GetWorkSheetDataDump.
        /// </summary>
        object[,] GetWorksheetDataDumpFast();

        ///This functions check whether all sql connections are still alive
        bool DBConnectionsExist();

        ///this function saves current project as another projects files. If there is a existing file with that name: it will be deleted first
        void CalcAndSaveAs(string fileName);

        /// new functions using the List2Vba conversion sheet as well as the C# extension dll
        object[,] GetActResData(string fileName);

        object[,] GetAttributeData();

        void CreateAttribute(string fileName, string attrName, string attrType, string attrUnit, string attrValue);


        /// <summary>
        /// This is the object[,] counterpart to GetEscalationData, which returns a typed list.
        /// </summary>
        object[,] GetEscalationDataFast();

        object[,] GetNoteDataFast();

        /// <summary>
        /// actList is passed by ref and filled in; inGS carries the caller's status into the call.
        /// </summary>
        void GetInputNoteDescriptionData(string fileName, ref List<TPBOEAct> actList, GenStatus inGS);

        TPCostObjectList GetCostObjectList();
        /// <summary>
        /// Same return type as GetCostObjectList, so callers can switch between the two without
        /// other changes.
        /// </summary>
        TPCostObjectList GetCostObjectListFast();
        /// <summary>
        /// Same list type as the two calls above; by its name it also covers activities.
        /// </summary>
        TPCostObjectList GetCostObjectAndActivitiesFast();

        //this method creates a SYSFolder and its Children (Shipset and LRIP) if there do not exist already
        void CreateSysFolderAndChildrenInTP(ref TPCostObjectBase sysFolder);


        /// <summary>
        /// inputList and inputData share int keys, so each value pairs with the input name under
        /// the same key.
        /// </summary>
        void SetInputs(int rowId, SortedDictionary<int, string> inputList, SortedDictionary<int, object> inputData, SortedDictionary<string, List<string>> inputsInCatVersions);

        void SetSchedule(object[,] values, int rowcnt, int colCnt, SortedDictionary<int, string> actList);

        void SetWorksheetSet(object[,] values, int rowCnt, int colCnt);
        void FillActivityList(TPCostObjectBase node, int fiscalYear);
        List<SortedDictionary<int, double>> FillTPResourcePeriods(TPResource res, DateTime startDate, int fiscalMonth);

        List<TPWorksheetSetResource> GetWorksheetSetResources();

        List<TPCatalog> FillAllInputsList();
        /// <summary>
        /// This overload takes UsedCONames as an extra argument; the one above has no such
        /// parameter.
        /// </summary>
        List<TPCatalog> FillAllInputsList(List<string> UsedCONames);

        TPCatalog GetSystemFolderInputsForCurrentPBS();

        // this method gets all needed data for calculators from the project. In the calctemp, all calcs and their inputs are considered
        // all calcinput Entries in TP have names like "01_LengthA". So all that are for current calculator definition are written to the
        // outer List. The outer List and the inner List (returned by the SQL Reader) have the same order!

        void GetCalculatorInputData(string calcName, TPCostObjectBase node, ref List<List<string>> data, TPCatalogList cList);
        void UpdateCalcDataInProject(string projName, string projOwner, SortedDictionary<string, SortedDictionary<int, List<string>>> sheetData);

        SortedDictionary<string, SortedDictionary<string, List<string>>> ListCalculators();


        /// <summary>
        /// Subscribe before calling the load or save methods, or messages raised during those calls
        /// are not seen.
        /// </summary>
        event EventHandler<TPData_LogMsgEvenArgs> LogMsgEvent;
    }

    public interface ITPProject
    {
        /// <summary>
        /// includeChildren is passed straight to the implementation. The result is a flat string
        /// list.
        /// </summary>
        List<string> GetFullProjectDumpForPivot(string projectName, string tpVersion, bool includeChildren);
    }
}
