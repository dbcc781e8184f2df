/*
 * Tree node with a child list that can grow its subtree from a flat WbsTreeList by walking the
 * elements in Order.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace EMViewerLib.Domain
{
    public class WbsTreeNode : WbsTreeBase
    {
        List<WbsTreeBase> children;

        public WbsTreeNode(WbsTreeElement e)
            : base(e)
        {
            children = new List<WbsTreeBase>();
        }

        public override void Add(WbsTreeBase treeEle)
        {
            children.Add(treeEle);
        }

        public override WbsTreeBase Get(Guid Id)
        {
            if (_element.UniqueId == Id) return this;

            foreach (WbsTreeBase wb in children)
            {
                WbsTreeBase result = wb.Get(Id);
                if (result != null) return result;
            }

            return null;
        }

        public override List<WbsTreeBase> GetChildren()
        {
            return children;
        }

        /// <summary>
        /// Must be called on a parent element, otherwise it throws. Starting after its own Order,
        /// it takes each next element that is deeper than this node: parents recurse and return the
        /// last Order they consumed, while leaves advance the counter by one. It stops at the first
        /// Order that is missing or not deeper, and returns the last Order consumed so the caller
        /// resumes after it.
        /// </summary>
        public int BuildTree(WbsTreeList wbs)
        {
            if (!IsElementParnet()) throw new Exception("Should not call BuildTree on elements that are not parents");
            WbsTreeBase wbsBase = this;
            bool isLeafFound = true;
            int orderCounter = _element.Order;

            while (isLeafFound)
            {
                int nextOrder = orderCounter + 1;
                // Any deeper indent qualifies, not only one level down. For rows 1 (parent), 1.1,
                // 1.2 (parent), 1.2.1 and 2, building from order 1 adds 1.1 as a leaf, recurses
                // into 1.2 (which returns 4), and stops at row 2, which is at indent 0; the call
                // returns 4.
                IEnumerable<WbsTreeElement> WbsTreeEleList = wbs.eleList.Where(q => q.Order == nextOrder && q.Indent > this._element.Indent);
                if (WbsTreeEleList.Count() == 0)
                {
                    isLeafFound = false;
                }
                else
                {
                    WbsTreeElement ele = WbsTreeEleList.First();
                    if (ele == null) throw new Exception("BuildTree unable to cast TPWbsElement");

                    if (ele.IsParent)
                    {
                        wbsBase = new WbsTreeNode(ele);
                        orderCounter = ((WbsTreeNode)wbsBase).BuildTree(wbs);
                        this.children.Add(wbsBase);
                    }
                    else
                    {
                        wbsBase = new WbsTreeLeaf(ele);
                        this.children.Add(wbsBase);
                        orderCounter++;
                    }
                }
            }

            return orderCounter;
        }

        public override void Clear()
        {
            this.children.Clear();
            base.Clear();
        }

        /// <summary>
        /// Joins names with dots from this node down to the match, so names A, B and C give
        /// "A.B.C"; the result is empty when the id is absent.
        /// </summary>
        public override string GetPath(Guid Id)
        {
            if (UniqueId == Id) return Name;

            String Path = String.Empty;
            foreach (WbsTreeBase tE in GetChildren())
            {
                Path = tE.GetPath(Id);
                if (Path != String.Empty)
                {
                    Path = Name + "." + Path;
                    return Path;
                }
            }

            return Path;
        }

        /// <summary>
        /// Returns Guid.Empty when there are no children.
        /// </summary>
        public Guid GetFirstChildsUniqueId()
        {
            Guid id = Guid.Empty;

            if (children != null && children.Count() > 0) id = children.First().UniqueId;

            return id;

        }
    }
}
