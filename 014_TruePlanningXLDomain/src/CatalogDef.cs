using System.Collections.Generic;

namespace TruePlanningXLDomain
{
    // Structure used for Catalog mapping with Cost Objects

    public class CatalogDef
    {
        /// <summary>
        /// Starts empty so myCOs is not null after construction; the public setter can still
        /// replace it.
        /// </summary>
        public CatalogDef()
        {
            myCOs = new List<CostObjectDef>();
        }

        public string Name {get; set;}
        public List<CostObjectDef> myCOs { get;  set; }

    }
}
