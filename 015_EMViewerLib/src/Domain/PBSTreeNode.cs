/*
 * Inner tree element that owns its child elements. BuildTree fills them by walking the flat
 * PBSTreeList in Order sequence, and GetPath searches them depth-first.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace EMViewerLib.Domain
{
    public class PBSTreeNode
        : PBSTreeBase
    {
        private List<PBSTreeBase> children;

        public PBSTreeNode(PBSTreeCO co, IEMVLog log)
            : base(co, log)
        {
            children = new List<PBSTreeBase>();
        }

        public override List<PBSTreeBase> GetChildren()
        {
            return children;
        }

        /// <summary>
        /// Returns the dotted chain of names from this node down to the element with Id, such as
        /// "Root.Sub.Item", or an empty string if Id is not below here.
        /// </summary>
        public override string GetPath(Guid Id)
        {
            string listDesc = string.Empty;

            if (Id == myCO.Id)
                return myCO.Name;

            foreach (PBSTreeBase wbs in GetChildren())
            {
                listDesc = wbs.GetPath(Id);
                if (listDesc != string.Empty)
                {
                    listDesc = myCO.Name + "." + listDesc;
                    return listDesc;
                }
            }

            return listDesc;
        }

        /// <summary>
        /// Consumes rows with consecutive Order numbers while they are indented deeper than this
        /// node. It returns the last Order consumed so the caller can continue after this subtree.
        /// For example, with a node at Order 1 Indent 0 and rows 2(Indent 1, parent), 3(2), 4(1),
        /// 5(0): row 2 recurses, takes 3 and returns 3; then row 4 becomes a leaf; row 5 stops the
        /// walk, so the result is 4.
        /// </summary>
        public int BuildTree(PBSTreeList pbsList, IEMVLog log)
        {
            log.AddMessage(string.Format("Adding to Tree: {0} is Parent? {1}", Name, IsElementParent().ToString()));

            if (!IsElementParent())
                throw new Exception("Should not call BuildTree on elements that are not parents");

            PBSTreeBase wbs = this;

            bool MoreChildren = true;
            int index = myCO.Order;
            while (MoreChildren)
            {
                int nextOrder = index + 1;
                IEnumerable<PBSTreeCO> qry = pbsList.coList.Where(q => q.Order == nextOrder && q.Indent > myCO.Indent);
                if (qry.Count() == 0)
                {
                    MoreChildren = false;
                }
                else
                {
                    PBSTreeCO child = qry.First();

                    if (child == null)
                        throw new Exception("BuildTree unable to cast TPWbsElement");

                    // A parent child consumes its whole subtree recursively, and index jumps to
                    // the last Order it took. A leaf advances index by one.
                    if (child.isParent)
                    {
                        wbs = new PBSTreeNode(child, log);
                        index = ((PBSTreeNode)wbs).BuildTree(pbsList, log);
                        children.Add(wbs);
                    }
                    else
                    {
                        wbs = new PBSTreeLeaf(child, log);
                        children.Add(wbs);
                        index++;
                    }
                }
            }

            return index;
        }
    }
}
