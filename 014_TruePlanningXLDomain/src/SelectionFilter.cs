using System;

namespace TruePlanningXLDomain
{
    /// <summary>
    /// Holds all the values that the user can set to filter calculator data.
    /// </summary>
    public class SelectionFilter
    {
        /// <summary>
        /// Selection Type: Can be a Selection or a Calculator.
        /// </summary>
        public enum SelectionType
        {
            /// <summary>
            /// Selection is pinned to 0, so a filter whose ItemType was never set counts as a
            /// Selection; Calculator follows as 1.
            /// </summary>
            Selection = 0,
            Calculator,
        }

        /// <summary>
        /// Both ids are Guids, so an unset id reads as Guid.Empty rather than null.
        /// </summary>
        public Guid DISelectionId { get; set; }     //< Calculator Selection ID
        public Guid SelectionListId { get; set; }   //< Input List ID
        public SelectionType ItemType { get; set; } //< Slection Type: Can be a Selection or a Calculator.
        public string COName { get; set; }          //< Cost Object Name.
        public string InputName { get; set; }       //< Input Name.
        public string ShortName { get; set; }       //< Short Name of input.
        public string DispName { get; set; }        //< Display Name.
        public string SelectionValue { get; set; }  //< String representing the selection/enum value.
    }
}
