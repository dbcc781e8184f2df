namespace TruePlanningApi_14_2
{
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    
    
    /// <summary>
    /// The following enumerations that support the ResourceDefinition.ResourceType property.
    /// </summary>
    public enum ResourceTypes
    {
        
        /// <summary>
        /// These values are compared as integers with the server's, so renumbering misreads every
        /// resource.
        /// </summary>
        Labor = 0,
        
        Material = 1,
        
        OtherCost = 2,
    }
}
