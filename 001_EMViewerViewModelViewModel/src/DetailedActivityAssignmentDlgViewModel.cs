/*
 * Holds the values for an activity assignment form: a resource table, labor and non-labor
 * percentages, labor hours, and whether hours are given. The percentages start from a default text
 * looked up through the string mapper. Changes to the hours flag go through HoursSpeifiedFlipped,
 * which announces the new value to subscribers of its event.
 */
using System;
using System.Data;
using LaunchPadUtility;
using MvvmFoundation.Wpf;

namespace EMViewerViewModel.ViewModel
{
    public class DetailedActivityAssignmentDlgViewModel_EnableHoursTB : System.EventArgs
    {
        /// <summary>
        /// Carries the new HoursSpecified value to event handlers.
        /// </summary>
        public bool Msg { get; private set; }

        public DetailedActivityAssignmentDlgViewModel_EnableHoursTB(Boolean inMsg)
        {
            Msg = inMsg;
        }
    }

    public class DetailedActivityAssignmentDlgViewModel : ObservableObject
    {
        #region Class Data Members


        IStringMapper myStringMapper;
        /// <summary>
        /// These are plain auto-properties, so setting them raises no property-change notification;
        /// only the flip event reports a change.
        /// </summary>
        public DataTable ResourceInfo { get; set; }
        public String PercentLabor { get; set; }
        public String PercentNonLabor { get; set; }
        public String HoursLabor { get; set; }
        public bool HoursSpecified { get; set; }
        #endregion Class Data Members


        #region Constructor

        public DetailedActivityAssignmentDlgViewModel(IStringMapper sm)
        {
            myStringMapper = sm;
            ResourceInfo = null;
            // Both percentages take the same mapped default. A null sm makes this line throw
            // NullReferenceException.
            PercentLabor = myStringMapper.GetValue("Value_Default_ActAssignment_Percentage");
            PercentNonLabor = myStringMapper.GetValue("Value_Default_ActAssignment_Percentage");
            HoursLabor = String.Empty;
            HoursSpecified = false;
        }

        #endregion Constructor

        #region HourSpecifedFlipped

        public event EventHandler<DetailedActivityAssignmentDlgViewModel_EnableHoursTB> HoursSpecifiedFlippedEvent;
        

        public void HoursSpeifiedFlipped(bool HoursOn)
        {
            // The property is updated before the event is raised, so handlers reading
            // HoursSpecified see the same value as the event argument. With no subscribers, only
            // the property changes.
            HoursSpecified = HoursOn;
            if (HoursSpecifiedFlippedEvent != null)
            {
                HoursSpecifiedFlippedEvent(this, new DetailedActivityAssignmentDlgViewModel_EnableHoursTB(HoursSpecified));
            }
        }

        #endregion HourSpecifedFlipped
    }
}
