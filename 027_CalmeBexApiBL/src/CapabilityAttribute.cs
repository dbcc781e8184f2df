using System;

namespace CalmeBexApiBL
{
    /// <summary>
    /// Represents a single data point about a cap polo fragment ( a property with value item )
    /// Unlike programming language data we cannot make assumptions about the name
    /// and value of these, so they are stored as a list in the capability main data storage entity
    /// </summary>
    public class CapabilityAttribute
    {
        /// <summary>
        /// Property item attribute name
        /// </summary>
        public string Name { get; set; }
        /// <summary>
        /// Property item attribute value
        /// </summary>
        public object Value { get; set; }

        /// <summary>
        /// The default has an empty name and a null value. A null value is exported as an empty
        /// cell and is skipped when values are cleaned.
        /// </summary>
        public CapabilityAttribute()
        {
            Name = String.Empty;
            Value = null;
        }

        /// <summary>
        /// There are no checks, so nulls are stored as given.
        /// </summary>
        public CapabilityAttribute(string n, object o)
        {
            Name = n;
            Value = o;
        }
    }
}
