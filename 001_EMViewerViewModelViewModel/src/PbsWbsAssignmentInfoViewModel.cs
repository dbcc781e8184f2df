/*
 * Exposes a data view of assignment rows for binding. The only constructor is private and sets the
 * view to null, so AssignmentData returns null unless code inside this class assigns _data.
 */
using System.ComponentModel;

using System.Data;



namespace EMViewerViewModel.ViewModel
{

    public class PbsWbsAssignmentInfoViewModel
        : INotifyPropertyChanged
    {
        private DataView _data;

        public DataView AssignmentData
        {
            get
            {
                return _data;
            }
        }

        private PbsWbsAssignmentInfoViewModel()
        {
            _data = null;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this,
                                new PropertyChangedEventArgs(propertyName));
        }
    }
   
}
