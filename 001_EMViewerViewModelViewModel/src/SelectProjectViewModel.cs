/*
 * Backs project selection: it picks a product version, loads the project list for that version
 * from the main window view model, and records which project or file the user chose. The
 * constructor settles the version by falling back from the last used one, to the default one, to
 * the last entry in the list, and then loads projects. Selecting an item or a file stores the
 * choice in curDetail and also pushes it to MainWindowViewModel.CurProjectDetails, which
 * OpenProject then passes on for opening.
 */
using System;
using System.Collections.ObjectModel;
using MvvmFoundation.Wpf;
using EMViewerLib.Domain;

using System.Linq;

namespace EMViewerViewModel.ViewModel
{
    public class SelectProjectViewModel :
        ObservableObject
    {
        #region Fields

        ObservableCollection<TPProjectDetails> _projects;
        private readonly ObservableCollection<String> _TPVersions;

        private bool _isSelected;
        private TPProjectDetails curDetail = null;

        private bool _isBusy;

        private String _selectedTPVersion;

        private String currentSelectedFile;
        public MainWindowViewModel myMainWindow { get; private set; }
        public String errMsg { get; set; }

        #endregion // Fields

        #region Constructor
        public SelectProjectViewModel(MainWindowViewModel mainWinVM)
        {
            currentSelectedFile = String.Empty;
            mainWinVM.LogMessage("Start " + this.ToString() + ":ctor");

            _isBusy = false;
            myMainWindow = mainWinVM;

            mainWinVM.LogMessage("About to get TPVersion");
            _TPVersions = new ObservableCollection<String>(mainWinVM.GetAvailableTPVersions());
            _selectedTPVersion = mainWinVM.GetLastUsedVersion();
            // The fallback order is last used, then default, then the final list entry, and only
            // the last case is saved as the new last used version. For example, with versions A
            // and B, last used C and default D, the choice becomes B and B is stored. An empty
            // version list makes Last throw.
            if (!_TPVersions.Contains(_selectedTPVersion))
                _selectedTPVersion = mainWinVM.GetDefaultTPVersion();
            if (!_TPVersions.Contains(_selectedTPVersion))
            {
                _selectedTPVersion = _TPVersions.Last();
                myMainWindow.SetLastUsedVersion(_selectedTPVersion);
            }
            mainWinVM.LogMessage("Selected TPVersion = " + _selectedTPVersion);
            mainWinVM.LogMessage("About to get project details");
            _projects = new ObservableCollection<TPProjectDetails>(mainWinVM.GetProjectDetails(_selectedTPVersion));
            mainWinVM.LogMessage("Got Project details");
            errMsg = string.Empty;
        }

        #endregion // Constructor

        #region Public Properties/Commands

        public ObservableCollection<TPProjectDetails> Projects
        {
            get { return _projects; }
        }

        public string SelectedTPVersion
        {
            get { return _selectedTPVersion; }
            // The new version is stored before the load, so it stays even if the load fails. On
            // failure the message is shown and Projects becomes null. Projects is announced either
            // way, while no change is raised for SelectedTPVersion itself.
            set
            {
                if (value != _selectedTPVersion)
                {
                    try
                    {
                        _selectedTPVersion = value;
                        _projects = new ObservableCollection<TPProjectDetails>(myMainWindow.GetProjectDetails(_selectedTPVersion));
                        myMainWindow.SetLastUsedVersion(_selectedTPVersion);
                    }
                    catch (Exception ex)
                    {
                        myMainWindow.DisplayMessage(ex.ToString());
                        _projects = null;
                    }

                    RaisePropertyChanged("Projects");
                }
            }
        }

        public ObservableCollection<String> TPVersions
        {
            get { return _TPVersions; }
        }

        public bool IsSelected
        {
            get { return _isSelected; }
            set
            {
                if (value != _isSelected)
                {
                    _isSelected = value;
                    RaisePropertyChanged("IsSelected");
                }
            }
        }

        /// <summary>
        /// index must be a valid position in Projects, otherwise the indexer throws. Choosing a
        /// project also clears any file chosen earlier.
        /// </summary>
        public void SetCurrentSelectedItem(int index)
        {
            curDetail = _projects[index];
            myMainWindow.CurProjectDetails = curDetail;
            currentSelectedFile = String.Empty;
        }

        /// <summary>
        /// Builds a fresh detail carrying only the file name and a fixed version string, not the
        /// currently selected version.
        /// </summary>
        public void SetCurrentSelectedFile(String fileName)
        {
            currentSelectedFile = fileName;
            curDetail = new TPProjectDetails();
            curDetail.FileName = fileName;
            curDetail.TPVersion = "TruePlanning_16_2";
            myMainWindow.CurProjectDetails = curDetail;

        }

        public void ClearCurrentSelectedProject()
        {
            curDetail = null;
            myMainWindow.CurProjectDetails = null;
        }
        /// <summary>
        /// IsBusy is set before opening and is not reset here. A failure rethrows the original
        /// exception with its stack.
        /// </summary>
        public void OpenProject()
        {
            try
            {

                IsBusy = true;
                myMainWindow.OpenTruePlanningProject(curDetail);
            }
            catch (Exception ex)
            {
                var truePlanningError = ex.Message;

                throw;
            }
        }

        #endregion // Public Commands
        public TPProjectDetails detail
        {
            get
            {
                return curDetail;
            }
        }

        public bool IsBusy
        {
            get { return _isBusy; }
            set
            {
                if (_isBusy != value)
                {
                    _isBusy = value;
                    RaisePropertyChanged("IsBusy");
                }
            }
        }
    }

}
