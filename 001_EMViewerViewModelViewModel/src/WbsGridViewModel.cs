/*
 * Holds the DataTable shown in the WBS grid and raises WbsGridTable whenever a table is assigned,
 * even if it is the same instance.
 */
using MvvmFoundation.Wpf;
using System.Data;
using EMViewerLib.Domain;
using System.Data.Common;

namespace EMViewerViewModel.ViewModel
{
    public class WbsGridViewModel : ObservableObject
    {

        private DataTable _dt;
        public DataTable WbsGridTable
        {
            get 
            {
                return _dt;
            }
            set
            {
                _dt = value;
                RaisePropertyChanged("WbsGridTable");
            }
        }

        /// <summary>
        /// Does the same as the property setter, and raises even for the same table, so a binding
        /// re-reads changed rows.
        /// </summary>
        public void RefreshWbsGrid(DataTable dt)
        {
            _dt = dt;
            RaisePropertyChanged("WbsGridTable");
        }

        public WbsGridViewModel()
        {
        }
    }
}
