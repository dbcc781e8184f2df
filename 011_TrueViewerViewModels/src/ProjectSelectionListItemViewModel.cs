using System;

namespace TrueViewerViewModels
{
    /// <summary>
    /// Raised when a found project is checked or unchecked.
    /// </summary>
    public class ProjectSelectionListItemViewModelChecked : EventArgs
    {
        public bool IsChecked { get; private set; }

        public ProjectSelectionListItemViewModelChecked(bool isChecked)
        {
            IsChecked = isChecked;
        }
    }

    /// <summary>
    /// Tells the window whether the findings buttons are enabled.
    /// </summary>
    public class MainViewModelEnableButtonsEventArgs : EventArgs
    {
        public bool Enabled { get; private set; }

        public MainViewModelEnableButtonsEventArgs(bool enabled)
        {
            Enabled = enabled;
        }
    }

    /// <summary>
    /// Raised when a project in the directory tree is clicked.
    /// </summary>
    public class DirectoryTreeViewModel_ProjectClickedEVentArgs : EventArgs
    {
        public string fileName;
    }

    /// <summary>
    /// One found project in the search list: its name, version and extension, and whether it is
    /// checked for a findings file or chart.
    /// </summary>
    public class ProjectSelectionListItemViewModel
    {
        private bool isChecked;

        public string ProjectName { get; private set; }
        public string Version { get; private set; }
        public string Extension { get; private set; }

        public event EventHandler<ProjectSelectionListItemViewModelChecked> ProjectSelectionListItemCheckedEvent;

        public bool IsChecked
        {
            get { return isChecked; }
            set
            {
                isChecked = value;
                if (ProjectSelectionListItemCheckedEvent != null)
                {
                    ProjectSelectionListItemCheckedEvent(this, new ProjectSelectionListItemViewModelChecked(value));
                }
            }
        }

        public void SetProjectName(string name)
        {
            ProjectName = name;
        }

        public void SetVersion(string version)
        {
            Version = version;
        }

        public void SetExtensiono(string extension)
        {
            Extension = extension;
        }
    }
}
