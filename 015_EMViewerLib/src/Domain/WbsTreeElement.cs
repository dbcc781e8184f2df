/*
 * Data record for one WBS row: id, name, identity, position, depth, cost and a dynamic number,
 * plus a parent flag that can change only through SetIsParent.
 */
using System;

namespace EMViewerLib.Domain
{
    public class WbsTreeElement
    {
        private bool isParent;

        public String Name { get; set; }
        public String WbsId { get; set; }
        public Guid UniqueId { get; set; }
        public int Order { get; set; }
        public int Indent { get; set; }
        public double BottomsUpCost { get; set; }
        public String DynamicWbsId { get; set; }

        /// <summary>
        /// New elements start with zero cost and are not parents.
        /// </summary>
        public WbsTreeElement()
        {
            BottomsUpCost = 0;
            isParent = false;
        }

        public void SetIsParent(bool IsParent)
        {
            isParent = IsParent;
        }

        public bool IsParent
        {
            get
            {
                return isParent;
            }
        }

    }
}
