/*
 * Carries one worksheet's identity, command, data and command text, together with the Preferences
 * object it was built with, which cannot be replaced afterwards.
 */
using System;

namespace TruePlanningXLDomain {
    public class ExcelSheetInfo {
        public string SheetId { get; set; }
        /// <summary>
        /// The getter is private, so outside code can only set this value and must read it through
        /// GetSheetName.
        /// </summary>
        public string SheetName { private get; set; }
        public string Command { get; set; }
        public ExcelData EData { get; set; }
        public string CmdData { get; set; }
        public string FullSheetNameInfo { get; set; }

        public readonly Preferences myPref;
        public ExcelSheetInfo(Preferences inPref) {
            myPref = inPref;
        }
        public ExcelSheetInfo(Preferences inPref, ExcelData inData) {
            myPref = inPref;
            EData = inData;
        }

        /// <summary>
        /// Returns SheetName, or SheetId when SheetName is null or empty, so a sheet that was never
        /// named still gets a label.
        /// </summary>
        public string GetSheetName() {
            string sName = this.SheetName;
            if(String.IsNullOrEmpty(this.SheetName)) {
                sName = this.SheetId;
            }
            return sName;
        }
    }
}
