/*
 * Builds a subtree by repeatedly looking up the element whose Order follows the last one consumed;
 * deeper elements flagged as parents recurse into new nodes, the rest become leaves, and the
 * returned Order lets the caller resume after the subtree.
 */
using System;
using System.Linq;
using System.Collections.Generic;

namespace TrueViewerDomain
{
    public class PbsTreeNode : PbsTreeBase
    {
        private List<PbsTreeBase> children;

        public PbsTreeNode(PbsElement inEle) : base(inEle)
        {
            children = new List<PbsTreeBase>();
        }

        public override List<PbsTreeBase> GetChildren()
        {
            return children;
        }

        /// <summary>
        /// Relies on isParent already set, as SetIsParent does; returns the Order of the last
        /// element placed under this node.
        /// </summary>
        public int BuildTree(PbsElementList pbsList)
        {
            PbsTreeBase newbie = this;
            bool moreRaw = true;
            int currentJ = myEle.Order;

            while (moreRaw)
            {
                int nextOrder = currentJ + 1;

                // Stops at the first following element not indented deeper: with orders 0 to 3 at
                // indents 0,2,4,2, node 1 takes 2 and returns 2, then the root adds 3 as a leaf.
                IEnumerable<PbsElement> q =
                    from something in pbsList.eleList
                    where something.Order == nextOrder && something.Indent > myEle.Indent
                    select something;


                if (q.Count() == 0)
                {
                    moreRaw = false; // break out
                }
                else
                {
                    PbsElement element = q.First();
                    if (element == null)
                    {
                        throw new Exception(string.Format("BuildTree unable to cast PbsElement for order number: {0}", currentJ + 1));
                    }

                    if (element.isParent)
                    {
                        newbie = new PbsTreeNode(element);
                        currentJ = ((PbsTreeNode)newbie).BuildTree(pbsList);
                        children.Add(newbie);
                    }
                    else
                    {
                        newbie = new PbsTreeLeaf(element);
                        children.Add(newbie);
                        currentJ = currentJ + 1;
                    }
                }
            }

            return currentJ;
        }
    }
}
