/*
 * Holds a list of metric details for binding and replaces its contents wholesale. The collection
 * object is created once and never swapped, so a bound view keeps the same instance and sees each
 * clear and add through collection change notifications. AddMetricData clears first, so repeated
 * loads do not accumulate.
 */
using System.Collections.Generic;

using System.Collections.ObjectModel;

using EMViewerLib.Domain;
using System.ComponentModel;


namespace EMViewerViewModel.ViewModel
{

    public class MetricInfoViewModel
        : INotifyPropertyChanged
    {
        readonly ObservableCollection<TPMetricDetails> _metricInfo;

        public ObservableCollection<TPMetricDetails> MetricData
        {
            get
            {
                return _metricInfo;
            }
        }

        public MetricInfoViewModel()
        {
            _metricInfo = new ObservableCollection<TPMetricDetails>();
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this,
                                new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// A null list throws once the clear has run, which leaves the collection empty.
        /// </summary>
        public void AddMetricData(List<TPMetricDetails> info)
        {
            ClearData();

            foreach (TPMetricDetails m in info)
            {
                _metricInfo.Add(m);
            }
        }

        public void ClearData()
        {
            _metricInfo.Clear();
        }
    }

}
