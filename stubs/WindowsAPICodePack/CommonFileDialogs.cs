// Stand-in for the Windows API Code Pack's common file dialogs: the save dialog its callers use,
// handed on to the framework's own save dialog (Microsoft.Win32.SaveFileDialog).
using System.Collections.ObjectModel;
using System.Linq;

namespace Microsoft.WindowsAPICodePack.Dialogs
{
    public enum CommonFileDialogResult
    {
        None = 0,
        Ok = 1,
        Cancel = 2,
    }

    public class CommonFileDialogFilter
    {
        public CommonFileDialogFilter(string displayName, string extensionList)
        {
            DisplayName = displayName;
            ExtensionList = extensionList;
        }
        public string DisplayName { get; set; }
        public string ExtensionList { get; set; }
    }

    public class CommonSaveFileDialog
    {
        public string DefaultFileName { get; set; } = string.Empty;
        public string Title { get; set; } = string.Empty;
        public string InitialDirectory { get; set; } = string.Empty;
        public string FileName { get; private set; } = string.Empty;
        public Collection<CommonFileDialogFilter> Filters { get; } = new Collection<CommonFileDialogFilter>();

        public CommonFileDialogResult ShowDialog()
        {
            // Each filter's extension list goes into the framework filter exactly as written,
            // while the Code Pack splits the list and puts "*." before each extension.
            var dialog = new Microsoft.Win32.SaveFileDialog
            {
                FileName = DefaultFileName,
                Title = Title,
                InitialDirectory = InitialDirectory,
                Filter = string.Join("|", Filters.Select(f => f.DisplayName + "|" + f.ExtensionList)),
            };
            if (dialog.ShowDialog() != true)
            {
                return CommonFileDialogResult.Cancel;
            }
            FileName = dialog.FileName;
            return CommonFileDialogResult.Ok;
        }
    }
}
