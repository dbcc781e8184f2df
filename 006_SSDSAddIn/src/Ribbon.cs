/*
 * Handles the ribbon's button clicks: each Create Project button builds a fresh ETLManager and
 * runs its hardware or software project routine, and About opens a dialog. The designer wires
 * these methods to the ribbon, so their names and signatures must match those registrations.
 */
using System.Windows.Forms;
using Excel = Microsoft.Office.Interop.Excel;
using Office = Microsoft.Office.Core;
using Microsoft.VisualStudio.Tools.Applications.Runtime;
using Microsoft.Office.Tools.Excel;
using System.Deployment.Application;
using Global = Microsoft.Office.Tools.Excel;
using TruePlanningApi_16_2;
using Microsoft.Office.Interop.Excel;

namespace SSDSAddIn
{
    public partial class Ribbon
    {
        /// <summary>
        /// Left empty, but it must stay because the designer attaches it to the ribbon's Load
        /// event.
        /// </summary>
        private void DensRibbon_Load(object sender, Microsoft.Office.Tools.Ribbon.RibbonUIEventArgs e)
        {

        }

        private void btnCreateProject_Click(object sender, Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs e)
        {
            // A new manager per click means no instance state carries over between runs.
            ETLManager mgr = new ETLManager();
            mgr.HandleMakeProject();           
        }

        private void btnCreateProjectSoftware_Click(object sender, Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs e)
        {
            ETLManager mgr = new ETLManager();
            mgr.HandleMakeProjectSoftware();
        }

        private void btnAbout_Click(object sender, Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs e)
        {

            MyDialogBox myBox = new MyDialogBox();
            myBox.ShowDialog();

        } 

    }
}
