/*
 * Keeps cost object definitions in a single observable collection exposed through CODefData, which
 * grows each time a list is passed to AddCODefDataData.
 */
using EMViewerLib.Domain;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;

namespace EMViewerViewModel.ViewModel
{
    public class CODefViewModel : INotifyPropertyChanged
    {
        private readonly ObservableCollection<CostObjectDefinition> _coDefInfo;
        public ObservableCollection<CostObjectDefinition> CODefData { get { return _coDefInfo; } }

        public CODefViewModel()
        {
            _coDefInfo = new ObservableCollection<CostObjectDefinition>();
        }


        // **************************** PropertyUpdates ****************************

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }


        // **************************************************************************

        public void AddCODefDataData(List<CostObjectDefinition> info)
        {
            // Unlike AddActivityData this never clears, so passing the same list twice leaves
            // every definition in the collection twice. Each Add raises its own collection-change
            // notification.
            foreach (CostObjectDefinition cd in info)
            {
                _coDefInfo.Add(cd);
            }
        }



    }
}
