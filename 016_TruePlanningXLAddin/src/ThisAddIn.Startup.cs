using System;
using System.Windows.Forms;
using Microsoft.Office.Tools.Ribbon;
using TruePlanningXLDomain;

namespace TruePlanningXLAddin
{
    public sealed partial class ThisAddIn
    {
        /// <summary>The ribbon loads before Startup, as Excel loads it.</summary>
        protected override IRibbonExtension[] CreateRibbonObjects()
        {
            return new IRibbonExtension[] { new TpXlRibbon() };
        }

        /// <summary>
        /// Makes the engine and view model, joins Excel's workbook and sheet events to the add-in,
        /// asks the two dirty-state questions, shows the view model's messages in message boxes
        /// and its other dialogs in the add-in's dialog; the buttons work while a workbook is open.
        /// </summary>
        private void ThisAddIn_Startup(object sender, EventArgs e)
        {
            GetMainVM().DirtyProjectHandlingEvent += (s, d) =>
            {
                DialogResult answer = MessageBox.Show("The TruePlanning project has unsaved changes. Save them?", "TruePlanningXL",
                    MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);
                d.VM.userSelectedAction = answer == DialogResult.Yes ? d.VM.SaveStr : answer == DialogResult.No ? d.VM.IgnoreStr : d.VM.CancelStr;
            };
            myMainVM.DirtyExcelHandlingEvent += (s, d) => d.VM.Calculate =
                MessageBox.Show("The sheets changed since the project was calculated. Calculate first?", "TruePlanningXL",
                    MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes;
            JoinDialogs(myMainVM);
            IMsgDispenser msg = GetMsgDispener();
            msg.SendMsgEvent += (s, m) => MessageBox.Show(m.msg, "TruePlanningXL");
            msg.ErrorMsgEvent += (s, m) => MessageBox.Show(m.Msg, "TruePlanningXL", MessageBoxButtons.OK, MessageBoxIcon.Error);
            Application.WorkbookOpen += Application_WorkbookOpen;
            Application.NewWorkbook += Application_WorkbookNew;
            Application.WorkbookBeforeClose += Application_WorkbookBeforeClose;
            Application.SheetChange += ThisAddIn_SheetChange;
            EnableButtons(Application.Workbooks.Count > 0);
        }
    }
}
