using System;
using System.Windows.Forms;

namespace EvroRix
{
    /// <summary>
    /// Hands the import source of the workspace's ImportOptions (an Excel file or a pasted
    /// table) to the import validation form, and reports the form's outcome back through
    /// ImportOptions.ValidationSucceed, whose listeners carry the import on.
    /// </summary>
    public class ImportEngine
    {
        public ImportEngine()
        {
            ApplicationSpace.ImportValidationForm.OnImportValidationFormClosed += ImportValidationForm_OnImportValidationFormClosed;
        }

        public void Import()
        {
            GlobalDefinitions.ImportOptions options = ApplicationSpace.Workspace.ImportOptions;
            if (options.DataTable != null)
            {
                ApplicationSpace.ImportValidationForm.ImportDataTable = options.DataTable;
            }
            else
            {
                ApplicationSpace.ImportValidationForm.ImportFileName = options.ExcelFileName;
            }
            ApplicationSpace.ImportValidationForm.ShowDialog();
        }

        private void ImportValidationForm_OnImportValidationFormClosed(object sender, EventArgs e)
        {
            ApplicationSpace.Workspace.ImportOptions.ValidationSucceed = ApplicationSpace.ImportValidationForm.DialogResult == DialogResult.OK;
        }
    }
}
