using System;

namespace CalmeBexApiBL
{
    /// <summary>
    /// Not currently a priority for viable compiling
    /// </summary>
    public class DBConnector : IDBConnector
    {
        /// <summary>
        /// Will not work2
        /// </summary>
        /// <returns></returns>
        public string GetConnectionString()
        {
            // Always returns this fixed literal, and nothing is read from configuration.
            return "Con String";
        }
    }
}
