using System.Collections.Generic;
using System.Data;

namespace TrueViewerViewModels.Interfaces
{
    /// <summary>
    /// What MainViewModel asks of the program's window: messages, status, and the views it opens.
    /// </summary>
    public interface IGuiEngine
    {
        /// <summary>
        /// Shows a message to the user.
        /// </summary>
        void DisplayMsg(string msg);

        /// <summary>
        /// Writes a message to the program's log.
        /// </summary>
        void LogMsg(string msg);

        void SetStatusMsg(string msg);

        /// <summary>
        /// A background task has ended; msg says how.
        /// </summary>
        void SetTaskComplete(bool complete, string msg);

        /// <summary>
        /// Shows the database statistics: one row per version and extension, then the "All" row.
        /// </summary>
        void LaunchFileStats(DataTable stats);

        /// <summary>
        /// Opens each project file, with the rows to highlight in it at the same index.
        /// </summary>
        void OpenProject(List<string> files, List<List<int>> highlightRows);
    }
}
