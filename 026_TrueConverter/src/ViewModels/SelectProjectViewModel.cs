/*
 * Holds the project list for the selection dialog and keeps the chosen project in step with the
 * MainViewModel. The list is loaded once from GetProjectList in the constructor, the first entry
 * becomes the default, and setting SelectedIndex writes the choice through to myMV.
 */
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;

namespace TrueConverter.ViewModels
{
    public class SelectProjectViewModel : INotifyPropertyChanged
    {
        public MainViewModel myMV { get; private set; }

        private readonly ObservableCollection<ProjectDetails> _projList;
        public ObservableCollection<ProjectDetails> Projects  { get { return _projList; } }

        public ProjectDetails SelectedProject { get; private set; }
        private int _selectedIndex;
        
        public int SelectedIndex
        {
            get
            {
                return _selectedIndex;
            }
            set
            {
                _selectedIndex = value;
                // An index outside the list throws here, after _selectedIndex has already been
                // changed.
                SelectedProject = _projList[_selectedIndex];
                myMV.SelectedProject = SelectedProject;
            }
        }
        public SelectProjectViewModel(MainViewModel inMV)
        {
            myMV = inMV;

            // GetProjectList returns null when reading fails, and the ObservableCollection
            // constructor throws on a null collection.
            _projList = new ObservableCollection<ProjectDetails>(myMV.GetProjectList());

            // default selected project
            
            if (Projects.Count() > 0)
            {
                // This default is held only here; myMV.SelectedProject changes only when
                // SelectedIndex is set.
                SelectedProject = _projList[0];
            }
            else
            {
                SelectedProject = null;
            }
        }
        public event PropertyChangedEventHandler PropertyChanged;
        protected virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        public void ClearData()
        {
            _projList.Clear();
        }

        public void ClearSelectedProject()
        {
            SelectedProject = null;
            myMV.SelectedProject = null;
        }


    }
}
