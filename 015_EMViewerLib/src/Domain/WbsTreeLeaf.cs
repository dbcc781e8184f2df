/*
 * Childless tree node: adding a child is ignored, and lookups match only the wrapped element.
 */
using System;
using System.Collections.Generic;

namespace EMViewerLib.Domain
{
    public class WbsTreeLeaf : WbsTreeBase
    {
        public WbsTreeLeaf(WbsTreeElement ele)
            : base(ele)
        {
        }

        public override void Add(WbsTreeBase treeEle)
        {
            return;
        }

        public override WbsTreeBase Get(Guid Id)
        {
            if (_element.UniqueId == Id) return this;
            return null;
        }

        /// <summary>
        /// Returns a fresh empty list on each call, so items added to it never reach the leaf.
        /// </summary>
        public override List<WbsTreeBase> GetChildren()
        {
            return new List<WbsTreeBase>();
        }

        public override void Clear()
        {
            base.Clear();
        }

        /// <summary>
        /// Ends a GetPath chain with this name; an empty string tells the caller to keep searching.
        /// </summary>
        public override string GetPath(Guid Id)
        {
            if (UniqueId == Id) return Name;
            return String.Empty;
        }

    }
}
