using System;

namespace TruePlanningXLDomain
{
    /// <summary>
    /// The methods return nothing; data comes back to callers only through the events they
    /// subscribe to.
    /// </summary>
    public interface ICmdDispenser
    {
        //Events to return all data to outside methods

        event EventHandler<CmdDispenser_ExcelCmdEventArgs> ExcelCmdEvent; //Return all found workbooks
        event EventHandler<CmdDispener_GetResourceEventArgs> GetResEvent;

        void ExcelCmd(ExcelSheetInfo si);
        void GetResource(String resId);
    }
}
