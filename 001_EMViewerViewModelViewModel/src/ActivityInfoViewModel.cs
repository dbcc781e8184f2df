/*
 * Holds the activity details shown by the view in one observable collection. The collection
 * instance never changes, so bindings to ActivityData stay attached while AddActivityData swaps
 * its contents.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using EMViewerLib.Domain;

namespace EMViewerViewModel.ViewModel
{
    public class ActivityInfoViewModel : INotifyPropertyChanged
    {
        private readonly ObservableCollection<TPActivityDetails> _actInfo;
        public ObservableCollection<TPActivityDetails> ActivityData { get { return _actInfo; } }

        public ActivityInfoViewModel()
        {
            _actInfo = new ObservableCollection<TPActivityDetails>();
        }

        #region PropertyUpdates

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        #endregion

        public void AddActivityData(List<TPActivityDetails> info)
        {
            // Clearing first makes each call replace rather than append. A null list throws
            // NullReferenceException in the loop only after the old rows are already gone.
            ClearData();

            foreach (TPActivityDetails act in info)
            {
                _actInfo.Add(act);
            }
        }

        public void ClearData()
        {
            _actInfo.Clear();
        }




    }
}
