namespace TruePlanningApi_14_2
{
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    
    
    /// <summary>
    /// The following enumerations specify the placement of new nodes or new cost objects in their respective collections.
    /// </summary>
    public enum InsertAs
    {
        
        /// <summary>
        /// These cross to the server as integers, so renumbering changes where new items are
        /// placed.
        /// </summary>
        Child = 0,
        
        Sibling = 1,
    }
}
