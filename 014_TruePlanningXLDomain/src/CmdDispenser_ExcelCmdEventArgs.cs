/*
 * Event arguments that carry one ExcelSheetInfo for an Excel command, in the public field mySI.
 */
using System;

namespace TruePlanningXLDomain {
    public class CmdDispenser_ExcelCmdEventArgs : EventArgs {
    	public ExcelSheetInfo mySI;
        public CmdDispenser_ExcelCmdEventArgs(ExcelSheetInfo inSI) {
            mySI = inSI;
        }
    }
}
