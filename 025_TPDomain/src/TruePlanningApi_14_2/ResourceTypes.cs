namespace TruePlanningApi_14_2
{
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    
    
    /// <summary>
    /// The following enumerations that support the ResourceDefinition.ResourceType property.
    /// </summary>
    [TypeIdentifier("b1723c7e-dcb7-4e07-9a6c-8a4b0c505ddd", "TruePlanningApi_14_2.ResourceTypes")]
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
