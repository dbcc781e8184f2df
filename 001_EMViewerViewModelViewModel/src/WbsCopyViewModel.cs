/*
 * A bindable holder for a copy operation's choices: a path and an id for the PBS source, the PBS
 * target and the WBS target. Every setter raises PropertyChanged under its own property name, and
 * only when the value really changes. The path and id of each pair are independent, so setting one
 * never updates the other, and callers must keep them consistent.
 */
using System.ComponentModel;

namespace EMViewerViewModel.ViewModel
{
    public class WbsCopyViewModel : INotifyPropertyChanged
    {
        /// <summary>
        /// The three path/id pairs start as empty strings and Guid.Empty, which the constructor
        /// sets explicitly.
        /// </summary>
        private string _selectedPbsSourcePath;
        private System.Guid _selectedPbsSourceId;
        private string _selectedPbsTargetPath;
        private System.Guid _selectedPbsTargetId;
        private string _selectedWbsTargetPath;
        private System.Guid _selectedWbsTargetId;

        #region InottifyPropertChanged  Functions 

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// The null check lets setters run safely before any view has subscribed.
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (this.PropertyChanged != null)
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        #endregion
        /// <summary>
        /// Starting values are empty strings rather than null, so bound text boxes show blank.
        /// </summary>
        public WbsCopyViewModel()
        {
            _selectedPbsSourceId = System.Guid.Empty;
            _selectedPbsSourcePath = string.Empty;
            _selectedPbsTargetId = System.Guid.Empty;
            _selectedPbsTargetPath = string.Empty;
            _selectedWbsTargetId = System.Guid.Empty;
            _selectedWbsTargetPath = string.Empty;
           
        }
        public string SelectedPbsSourcePath
        { 
            get
            { 
                return _selectedPbsSourcePath;
            }
            set
            { 
                // String inequality here compares by value, so assigning an equal string raises no
                // event. A null and an empty string count as different.
                if (value != _selectedPbsSourcePath)
                { 
                    _selectedPbsSourcePath = value;
                    OnPropertyChanged("SelectedPbsSourcePath");
                }
            }
        }

        public System.Guid SelectedPbsSourceId
        {
            get
            {
                return _selectedPbsSourceId;
            }
            set
            {
                // Guid comparison is by value, so setting the same id again raises no event.
                if (value != _selectedPbsSourceId)
                {
                    _selectedPbsSourceId = value;
                    OnPropertyChanged("SelectedPbsSourceId");
                }
            }
        }

        public string SelectedPbsTargetPath
        {
            get
            {
                return _selectedPbsTargetPath;
            }
            set
            {
                if (value != _selectedPbsTargetPath)
                {
                    _selectedPbsTargetPath = value;
                    OnPropertyChanged("SelectedPbsTargetPath");
                }
            }
        }
        public System.Guid SelectedPbsTargetId
        {
            get
            {
                return _selectedPbsTargetId;
            }
            set
            {
                if (value != _selectedPbsTargetId)
                {
                    _selectedPbsTargetId = value;
                    OnPropertyChanged("SelectedPbsTargetId");
                }
            }
        }

        public string SelectedWbsTargetPath
        {
            get
            {
                return _selectedWbsTargetPath;
            }
            set
            {
                if (value != _selectedWbsTargetPath)
                {
                    _selectedWbsTargetPath = value;
                    OnPropertyChanged("SelectedWbsTargetPath");
                }
            }
        }
        public System.Guid SelectedWbsTargetId
        {
            get
            {
                return _selectedWbsTargetId;
            }
            set
            {
                if (value != _selectedWbsTargetId)
                {
                    _selectedWbsTargetId = value;
                    OnPropertyChanged("SelectedWbsTargetId");
                }
            }
        }
    }
}
