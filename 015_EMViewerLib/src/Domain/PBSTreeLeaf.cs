/*
 * Childless tree element built by PBSTreeNode.BuildTree: GetChildren always yields a fresh empty
 * list, and GetPath matches only this element's own cost object.
 */
using System;
using System.Collections.Generic;

namespace EMViewerLib.Domain
{
    public class PBSTreeLeaf
        : PBSTreeBase
    {
        public PBSTreeLeaf(PBSTreeCO co, IEMVLog inLog)
            : base(co, inLog)
        {
        }

        public override List<PBSTreeBase> GetChildren()
        {
            return new List<PBSTreeBase>();
        }

        public override string GetPath(Guid Id)
        {
            if (Id == myCO.Id)
                return myCO.Name;

            // An empty string tells the calling PBSTreeNode.GetPath that the id is not in this
            // branch.
            return string.Empty;
        }
    }
}
