/*
 * Wraps an element with no children; each GetChildren call returns a new empty list.
 */
using System.Collections.Generic;

namespace TrueViewerDomain
{
    public class PbsTreeLeaf : PbsTreeBase
    {
        public PbsTreeLeaf(PbsElement inEle) : base(inEle)
        {
        }

        public override List<PbsTreeBase> GetChildren()
        {
            return new List<PbsTreeBase>();
        }
    }
}
