/*
 * Turns ExcelCmd and GetResource calls into events: each wraps its argument in an event-args
 * object and raises the matching event, and with no subscriber the call does nothing.
 */
using System;

namespace TruePlanningXLDomain
{
    public class CmdDispenser : ICmdDispenser
    {

        public event EventHandler<CmdDispenser_ExcelCmdEventArgs> ExcelCmdEvent;
        public event EventHandler<CmdDispener_GetResourceEventArgs> GetResEvent;
        public void ExcelCmd(ExcelSheetInfo si)
        {
            // Handlers run one after another on the calling thread, so any work they do on si is
            // finished when ExcelCmd returns.
            if (ExcelCmdEvent != null)
            {
                ExcelCmdEvent(this, new CmdDispenser_ExcelCmdEventArgs(si));
            }
        }

        public void GetResource(string resId)
        {
            if (GetResEvent != null)
            {
                GetResEvent(this, new CmdDispener_GetResourceEventArgs(resId));
            }
        }


    }
}
