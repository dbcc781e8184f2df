using System;
using System.Collections.Generic;

namespace TrueBOE.Model
{
    /// <summary>
    /// Report data for one activity. Every string starts empty, never null.
    /// </summary>
    public class ActivityReport
    {
        /// <summary>
        /// It is unique for each CA. However, each CER has a unique activity for the cost object and 
        /// this Activity can be dragged to the mapping item and shared with multiple CERs.
        /// On the other hand, and each time when a new CER is added to the table, a new 
        /// activity ID is assigned. The time period for each CA is stored in the property schedule, which is a JArray with 
        /// items of date information with key of "periodDate".
        /// </summary>
        public string ActivityId { get; set; }
        /// <summary>
        /// Use this property only when there is a real value assigned. And the charts are
        /// also generated only when this value is defined.
        /// </summary>
        public DateTime StartPeriod { get; set; }
        public DateTime EndPeriod { get; set; }
        /// <summary>
        /// Cost type defined by the user, e.g. "Purchase Part", "Prototype", "Support Equipment",
        /// "Touch Labor", NRC, "Non-Recurring-Production" etc.
        /// </summary>
        public string CostObjectName { get; set; }
        /// <summary>
        /// The unique activity name. The activity names are unique within the same CA. However, they 
        /// can be repeatedly used for the different CAs.
        /// </summary>
        public string ActivityName { get; set; }
        /// <summary>
        /// Description for activity, like " 775000 (engine) - Machinery (25)" or 
        /// "630.E CERs - Manufacturing FTE's (total of 1,500 FTE's). This is the default 
        /// from the activity you are copying from.  Please change this to something that describes your 
        /// individual activity."
        /// </summary>
        public string ActivityDescription { get; set; }
        /// <summary>
        /// This defines which cost element is used to generate the explanation for T2 chart
        /// </summary>
        public string InputName { get; set; }
        /// <summary>
        /// The real value to be mapped to better explain the impact/cost or whatever else
        /// might be of interest
        /// </summary>
        public Object InputValue { get; set; }

        /// <summary>
        /// key1: Resource Type, key2: ResourceDef.Name, value: index of the RowNumber
        /// </summary>
        public Dictionary<Tuple<Global.ResourceType, string>, int> ResourceToRowIndexDict { get; set; }//this dictinary can give row index for a resource type & res name pair.


        public ActivityReport()
        {
            this.ActivityId = string.Empty;
            // A MaxValue start and MinValue end let the earliest start and latest end be taken
            // from the first real period onward. While both are untouched, StartPeriod lies after
            // EndPeriod.
            this.StartPeriod = DateTime.MaxValue;
            this.EndPeriod = DateTime.MinValue;
            this.CostObjectName = string.Empty;
            this.ActivityName = string.Empty;
            this.ActivityDescription = string.Empty;
            this.InputName = string.Empty;
            // Null until a value is assigned.
            this.InputValue = null;

            // Tuple keys compare by value, so a separately built (type, name) pair finds the same
            // entry. The name part is compared case-sensitively.
            this.ResourceToRowIndexDict = new Dictionary<Tuple<Global.ResourceType, string>, int>();
        }
    }
}
