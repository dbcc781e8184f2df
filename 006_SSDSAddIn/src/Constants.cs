/*
 * Holds the fixed strings and numbers the add-in shares: TruePlanner cost object type names, grid
 * option keys, PBS header names for hardware and software inputs, and the column header texts
 * expected in the hardware and software spreadsheets. Two methods return the PBS header lists in a
 * fixed order, and a third finds a header's position in such a list, so a column index comes from
 * a name rather than a literal. Each list's length must match NUMBER_PBS_Header_Names or
 * NUMBER_PBS_Header_Names_Software.
 */
using System;
using System.Collections.Generic;

namespace SSDSAddIn
{
    public class Constants
    {
        /// <summary>
        /// Declared static rather than const, so the value is read at run time and any code can
        /// reassign it; the text equals PBS_Header_WS, so both name the same column.
        /// </summary>
        public static string UNC_Header_WtOfStructure = "Weight of Structure";
        public static string UNC_Header_WtOfElectronics = "Weight of Electronics";

        public const string ADDIN_TITLE = "SSDS to TruePlanner Add-In";
        public const int NUMBER_EXTRA_ROWS = 3;                         // extra rows appended to main spreadsheet

        // Hardware Column Indexes
        public const int NUMBER_XL_COLS = 27;
        /// <summary>
        /// Hardware and software sheets use separate column counts and first cost object rows (27
        /// and 11 versus 22 and 21), so code reading a sheet must take the pair that matches its
        /// type.
        /// </summary>
        public const int XL_FIRST_POSSIBLE_CO_ROW = 11;
        public static int BASELEVELINDENT = 2;
        // Software Column Indexes
        public const int NUMBER_XL_COLS_SOFTWARE = 22;
        public const int XL_FIRST_POSSIBLE_CO_ROW_SOFTWARE = 21;

        // Cost Object Types
        public const string COTYPE_SYSFOLDER = "System Folder";
        /// <summary>
        /// Cost object type names are compared as exact strings, so the spelling and capitals here
        /// must match the ones used elsewhere.
        /// </summary>
        public const string COTYPE_FOLDER = "Folder";
        public const string COTYPE_SYSTEM = "System";
        public const string COTYPE_ASSEMBLY = "Assembly";
        public const string COTYPE_HARDWARECOMPONENT = "Hardware Component";
        public const string COTYPE_SOFTWARECOMPONENT = "Software Component";

        /// <summary>
        /// The hardware and software groups of constants below follow these two types.
        /// </summary>
        public const string SSDS_TYPE_HARDWARE = "Hardware";
        public const string SSDS_TYPE_SOFTWARE = "Software";

        // CUSTOM PROPERTY NAMES
        public static string CUSTOMPROPERTY_MAPPINGRULE = "SSDS MAPPING RULE";

        // TruePlanner Grid types and "important" options
        public const string TPGridTypeInputs = "CProjectElementInputDataEngine";
        /// <summary>
        /// Grid type and option names are plain string keys; a wrong character gives a key that
        /// matches nothing.
        /// </summary>
        public const string TPGridTypeProperties = "CProjectDataEngine";
        public const string TPGridTypeNotes = "CProjectElementNotesViewEngine";
        public const string GRIDOPTS_ProjectToken = "ProjectToken";
        public const string GRIDOPTS_ColumnInfo = "ColumnInfo";
        public const string GRIDOPTS_GridName = "GridName";
        public const string GRIDOPTS_UncertaintyMethod = "UncertaintyMethod";
        public const string GRIDOPTS_Pessimistic = "Pessimistic";

        // PBS command group - column names (excel export w/ header names)
        public const int NUMBER_PBS_Header_Names = 14;  // This is the range of PBS headers we calculate and push down
        /// <summary>
        /// 24 is the length of GetHeadersForInputsSoftware, as 14 is for GetHeadersForInputs;
        /// adding or removing a header in either list means changing its count too.
        /// </summary>
        public const int NUMBER_PBS_Header_Names_Software = 24; 
        // Hardware header names
        public const string PBS_Header_Indent = "Indent";
        public const string PBS_Header_Row = "Row";
        public const string PBS_Header_Name = "Name";
        public const string PBS_Header_COName = "Cost Object Name";
        /// <summary>
        /// GetHeadersForInputs does not include this header, so GetNdxOfHeader returns -1 for it
        /// against that list.
        /// </summary>
        public const string PBS_Header_CostObjectNotes = "Cost Object Notes";
        public const string PBS_Header_QPNHL = "Quantity Per Next Higher Level";
        public const string PBS_Header_NAPU = "Number of Additional Production Units";
        public const string PBS_Header_NAP = "Number of Additional Prototypes";
        public const string PBS_Header_WS = "Weight of Structure";
        public const string PBS_Header_PNS = "Percent of New Structure";
        public const string PBS_Header_PNE = "Percent of New Electronics";
        public const string PBS_Header_PDRS = "Percent of Design Repeat for Structure";
        public const string PBS_Header_PDRE = "Percent of Design Repeat for Electronics";
        public const string PBS_Header_MIDM = "Material Index for Development Manufacturing";
        public const string PBS_Header_MIPM = "Material Index for Production Manufacturing";
        // Software header names
        public const string PBS_Header_CWBSN = "Contractor WBS Number";
        public const string PBS_Header_ItemID = "Item ID";
        public const string PBS_Header_LS = "Logical SLOC";
        public const string PBS_Header_Language = "Language";
        public const string PBS_Header_NS = "New Size";
        public const string PBS_Header_AGS = "Auto Generated Size";
        public const string PBS_Header_RS = "Reused Size";
        public const string PBS_Header_AS = "Adapted Size";
        public const string PBS_Header_DS = "Deleted Size";
        public const string PBS_Header_PDA = "Percent of Design Adapted";
        public const string PBS_Header_PCA = "Percent of Code Adapted";
        public const string PBS_Header_PTA = "Percent of Test Adapted";
        public const string PBS_Header_ESLOC = "ESLOC";
        public const string PBS_Header_MSDRTCT = "Months SDR to CSCI Test";
        public const string PBS_Header_SOSW = "Source of SW";
        public const string PBS_Header_CONTR = "CONTR";
        public const string PBS_Header_2NDTIER = "2nd Tier";
        public const string PBS_Header_2NDCONTR = "2nd Tier CONTR";
        public const string PBS_Header_DSO = "Development Service Options";
        public const string PBS_Header_PDO = "Percent Development Outsourced";
        // More column names
        public const string CALC_Header_OpEnv = "Operating Environment";
        public const string CALC_Header_Func = "Function";
        public const string CALC_Header_EqType = "Equipment Type";
        public const string CALC_Header_TotWt = "Total Weight";

        /// <summary>
        /// Builds a new list on each call, so a caller can change its copy without affecting other
        /// callers; list order fixes each index, e.g. Indent is 0, Name 2, Weight of Structure 7
        /// and Material Index for Production Manufacturing 13.
        /// </summary>
        public static List<string> GetHeadersForInputs ()
        {
            List<string> h = new List<string>()
            {
                PBS_Header_Indent, PBS_Header_Row, PBS_Header_Name, PBS_Header_COName,
                PBS_Header_QPNHL, PBS_Header_NAPU, PBS_Header_NAP, 
                PBS_Header_WS, PBS_Header_PNS, PBS_Header_PNE, PBS_Header_PDRS, PBS_Header_PDRE,
                PBS_Header_MIDM, PBS_Header_MIPM
            };
            return h;
        }

        /// <summary>
        /// The first four entries match the hardware list, so Indent, Row, Name and Cost Object
        /// Name have indexes 0 to 3 in both; software inputs start at Contractor WBS Number, index
        /// 4, and end at Percent Development Outsourced, index 23.
        /// </summary>
        public static List<string> GetHeadersForInputsSoftware()
        {
            List<string> h = new List<string>()
            {
                PBS_Header_Indent, PBS_Header_Row, PBS_Header_Name, PBS_Header_COName,
                PBS_Header_CWBSN, PBS_Header_ItemID, PBS_Header_LS, PBS_Header_Language, PBS_Header_NS,
                PBS_Header_AGS, PBS_Header_RS, PBS_Header_AS, PBS_Header_DS,
                PBS_Header_PDA, PBS_Header_PCA, PBS_Header_PTA, 
                PBS_Header_ESLOC, PBS_Header_MSDRTCT, PBS_Header_SOSW,
                PBS_Header_CONTR, PBS_Header_2NDTIER, PBS_Header_2NDCONTR, PBS_Header_DSO, PBS_Header_PDO
            };
            return h;
        }
        /// <summary>
        /// Linear scan with ordinal, case-sensitive string equality that returns the first match,
        /// or -1 when s is absent: "Language" against the software list gives 7, while "language"
        /// gives -1. A null list throws.
        /// </summary>
        public static int GetNdxOfHeader (string s, List<string> h)
        {
            for (int i = 0; i < h.Count; i++)
            {
                if (h[i] == s)
                {
                    return i;
                }
            }
            return -1;
        }
        // Excel column names (would be header names in TruePlanner)
        public const string XL_WBS   = "WBS NO";
        public const string XL_UDESC = "UNIT DESC";
        public const string XL_UWtBASIC = "UNIT WT (BASIC)";
        public const string XL_UWtMGA   = "UNIT WT (%MGA)";
        public const string XL_UWtPRED  = "UNIT WT PRED";
        public const string XL_NoPERSYS       = "NO PER SYS";
        public const string XL_WtPERSYS       = "WT PER SYS";
        public const string XL_NoProducedE    = "NO PRODUCED E";
        public const string XL_NoProducedTQ   = "NO PRODUCED TQ";
        public const string XL_NoProducedPQ   = "NO PRODUCED PQ";
        public const string XL_NoProducedF    = "NO PRODUCED F";
        public const string XL_NoProducedS    = "NO PRODUCED S";
        public const string XL_NoProducedR    = "NO PRODUCED R";
        public const string XL_PctUniqueDes   = "PCT UNIQUE DESIGN";
        public const string XL_PctNewDes      = "PCT NEW DESIGN";
        public const string XL_PctSubcon1st   = "PCT SUBCON 1ST";
        public const string XL_PctSubcon2nd   = "PCT SUBCON 2ND";
        public const string XL_CostNR = "COST NR";
        public const string XL_CostREC= "COST REC";
        public const string XL_CostTotal = "COST TOTAL";
        public const string XL_CostT1 = "COST T1";
        public const string XL_Comments = "COMMENTS";
        // DATA ANALYSIS COLUMNS
        public const string XL_SupportHardUnits   = "SUPPORT HARDWARE UNITS";
        public const string XL_SupportUniqueDes   = "SUPPORT UNIQUE DESIGN";
        public const string XL_SupportPctNewDes   = "SUPPORT PCT NEW DESIGN";
        public const string XL_SupportDevProDiff  = "SUPPORT DEV PRO DIFFICULTY";
        public const string XL_SupportTestsPerf   = "SUPPORT TESTS PERF";
        // == SOFTWARE ==
        // COLUMN HEADER NAMES
        public const string XL_SW_WBSNO = "WBS NO";
        public const string XL_SW_ITEMID = "ITEM ID";
        public const string XL_SW_CSCI = "CSCI DESCRIPTION";
        public const string XL_SW_LOGICSLOC = "LOGICAL SLOC";
        public const string XL_SW_LANGUAGE = "SOURCE LANGUAGE";
        public const string XL_SW_UNIQUESLOC = "UNIQUE SLOC";
        public const string XL_SW_AUTOGENSLOC = "AUTO GEN SLOC";
        public const string XL_SW_UNMODIFIEDSLOC = "UN-MODIFIED SLOC";
        public const string XL_SW_MODIFIEDSLOC = "MODIFIED SLOC";
        public const string XL_SW_DELETEDSLOC = "DELETED SLOC";
        public const string XL_SW_RD = "%RD";
        public const string XL_SW_RI = "%RI";
        public const string XL_SW_RT = "%RT";
        public const string XL_SW_ESLOC = "ESLOC";
        public const string XL_SW_CSCITEST = "CSCI TEST";
        public const string XL_SW_SOURCESW = "SOURCE OF S/W";
        /// <summary>
        /// The text equals PBS_Header_CONTR, and XL_SW_ESLOC equals PBS_Header_ESLOC, so these
        /// names match in both the PBS and the spreadsheet header sets.
        /// </summary>
        public const string XL_SW_CONTR = "CONTR";
        public const string XL_SW_1STTIER = "1ST TIER";
        public const string XL_SW_1STTIERCONTR = "1ST TIER CONTR";
        public const string XL_SW_2NDTIER = "2ND TIER";
        public const string XL_SW_2NDTIERCONTR = "2ND TIER CONTR";
        public const string XL_SW_Comments = "COMMENTS";
    }
}
