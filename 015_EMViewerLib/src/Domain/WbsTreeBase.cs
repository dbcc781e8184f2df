/*
 * Abstract base of a composite WBS tree: each node wraps one WbsTreeElement and exposes its data
 * through read-through properties, while subclasses supply the children through GetChildren. Every
 * traversal here recurses depth-first in pre-order, visiting a node before its children in list
 * order. Searches stop at the first match. Collectors fill a caller-supplied list or dictionary,
 * most of them keyed by Order, so Order is expected to be unique across the tree. Lookups by
 * dynamic id compare against values written by AssignDynamicWbsNumber or the DynamicWbsId setter.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace EMViewerLib.Domain
{
    public abstract class WbsTreeBase
    {
        protected WbsTreeElement _element;
        public abstract void Add(WbsTreeBase treeEle);
        public abstract WbsTreeBase Get(Guid Id);
        public abstract List<WbsTreeBase> GetChildren();
        public abstract String GetPath(Guid Id);

        public WbsTreeBase(WbsTreeElement ele)
        {
            _element = ele;
        }

        /// <summary>
        /// After Clear, IsElementParnet returns false, but every property that reads _element
        /// throws NullReferenceException.
        /// </summary>
        public virtual void Clear()
        {
            _element = null;
        }

        public bool IsElementParnet()
        {
            if (_element == null) return false;
            return _element.IsParent;
        }

        public String Id
        {
            get
            {
                return _element.WbsId;
            }
        }

        public String Name
        {
            get
            {
                return _element.Name;
            }
        }

        public Guid UniqueId
        {
            get
            {
                return _element.UniqueId;
            }

        }
        
        public int Order
        {
            get
            {
                return _element.Order;
            }
        }

        public int Indent
        {
            get
            {
                return _element.Indent;
            }
        }

        public double BottomsUpCost
        {
            get
            {
                return _element.BottomsUpCost;
            }
        }

        public String DynamicWbsId
        {
            get
            {
                return _element.DynamicWbsId;

            }
            set
            {
                _element.DynamicWbsId = value;
            }
        }

        /// <summary>
        /// Adds this node and all its descendants keyed by Order; a repeated Order makes
        /// SortedDictionary.Add throw ArgumentException.
        /// </summary>
        public void GetWbsElementInFlatList(ref SortedDictionary<int, WbsTreeBase> sd)
        {

            sd.Add(Order, this);

            foreach (WbsTreeBase wb in GetChildren())
            {
                wb.GetWbsElementInFlatList(ref sd);
            }
        
        }

        /// <summary>
        /// Appends the wrapped elements in pre-order, so the list follows the tree's top-to-bottom
        /// order.
        /// </summary>
        public void FillWBSTreeList(ref WbsTreeList list)
        {
            list.eleList.Add(_element);
            foreach (WbsTreeBase wb in GetChildren())
                wb.FillWBSTreeList(ref list);
        }

        /// <summary>
        /// Builds a new list at each level and copies the children's lists into it. This gives the
        /// same pre-order as GetWbsElementInFlatList without requiring unique orders.
        /// </summary>
        public List<WbsTreeBase> GetWbsBasesInOrder()
        {
            List<WbsTreeBase> data = new List<WbsTreeBase>();

            data.Add(this);
            foreach (WbsTreeBase wb in GetChildren())
            {
                foreach (WbsTreeBase wb2 in wb.GetWbsBasesInOrder())
                {
                    data.Add(wb2);
                }
            }

            return data;
        }

        /// <summary>
        /// Returns an empty string when no node in this subtree has the id.
        /// </summary>
        public String GetWbsFullNameById(Guid WbsId)
        {
            if (_element.UniqueId == WbsId) return TPProject.GetFullWBSIdName(_element.WbsId, _element.Name);

            String Name = String.Empty;

            foreach (WbsTreeBase tE in GetChildren())
            {
                Name = tE.GetWbsFullNameById(WbsId);
                if (Name != String.Empty) return Name;
            }

            return Name;
        }

        /// <summary>
        /// Returns -1 when the id is not in this subtree; any non-negative order ends the search.
        /// </summary>
        public int GetWbsOrder(Guid WbsId)
        {
            if (_element.UniqueId == WbsId) return _element.Order;

            int order = -1;
            foreach (WbsTreeBase tE in GetChildren())
            {
                order = tE.GetWbsOrder(WbsId);
                if (order > -1) return order;
            }

            return order;
        }

        public WbsTreeBase GetWbsElement(Guid wbsId)
        {
            if (_element.UniqueId == wbsId) return this;

            WbsTreeBase e = null;

            foreach (WbsTreeBase tE in GetChildren())
            {
                e = tE.GetWbsElement(wbsId);
                if (e != null) return e;
            }

            return e;
        }

        public WbsTreeBase GetWbsElementByOrder(int order)
        {
            if (_element.Order == order) return this;

            WbsTreeBase e = null;

            foreach (WbsTreeBase tE in GetChildren())
            {
                e = tE.GetWbsElementByOrder(order);
                if (e != null) return e;
            }


            return e;
        }

        /// <summary>
        /// Keys are built from each node's Id and Name in Order sequence. Two nodes that produce
        /// the same full name make Dictionary.Add throw, as do repeated orders in the flat list.
        /// </summary>
        public Dictionary<String, WbsTreeBase> GetWbsElementFullNameDict()
        {
            Dictionary<String, WbsTreeBase> values = new Dictionary<string, WbsTreeBase>();

            SortedDictionary<int, WbsTreeBase> eleData = new SortedDictionary<int, WbsTreeBase>();
            GetWbsElementInFlatList(ref eleData);

            foreach (KeyValuePair<int, WbsTreeBase> kvp in eleData)
            {
                values.Add(TPProject.GetFullWBSIdName(kvp.Value.Id, kvp.Value.Name), kvp.Value);
            }

            return values;
        }

        /// <summary>
        /// Collects the ids of WbsTreeLeaf descendants only. This node is never included, and a
        /// WbsTreeNode with no children adds nothing.
        /// </summary>
        public void GetAllLeaves(ref List<Guid> wbsKids)
        {
            foreach (WbsTreeBase base1 in GetChildren())
            {
                if (base1 is WbsTreeLeaf)
                {
                    wbsKids.Add(base1.UniqueId);
                }
                else
                {
                    base1.GetAllLeaves(ref wbsKids);
                }
            }
        }

        /// <summary>
        /// Unlike GetAllLeaves, this adds this node's own id first, then every descendant, nodes
        /// and leaves alike, in pre-order.
        /// </summary>
        public void GetAllChildren(ref List<Guid> wbsKids)
        {
            wbsKids.Add(UniqueId);

            foreach (WbsTreeBase base1 in GetChildren())
            {
                if (base1 is WbsTreeLeaf)
                {
                    wbsKids.Add(base1.UniqueId);
                }
                else
                {
                    base1.GetAllChildren(ref wbsKids);
                }
            }
        }

        public List<int> GetChildrensOrder()
        {
            List<int> childrenOrder = new List<int>();
            foreach (WbsTreeBase wb in GetChildren())
            {
                childrenOrder.Add(wb.Order);
            }

            return childrenOrder;
        }

        /// <summary>
        /// Every node scans the whole dictionary, so the cost is nodes times entries. An entry
        /// matches when its WbsElementName equals Id, a space and Name, and its WbsElementOrder
        /// equals this Order. A matching entry gets this node's UniqueId written into it.
        /// </summary>
        public void UpdateWbsIdsInGenericAssigmentsBatch(ref SortedDictionary<String, PbsTreeWbsAssignmentElement> data)
        {
            foreach (KeyValuePair<string, PbsTreeWbsAssignmentElement> kvp in data)
            {
                String SearchWbsElementName = this.Id + " " + this.Name;

                if (kvp.Value.WbsElementName == SearchWbsElementName && kvp.Value.WbsElementOrder == this.Order)
                    kvp.Value.WbsElementId = this.UniqueId;
            }

            foreach (WbsTreeBase tE in GetChildren())
                tE.UpdateWbsIdsInGenericAssigmentsBatch(ref data);
        }

        /// <summary>
        /// Numbers children by their position, not by their Order or WbsId. Called with "1", the
        /// children get "1.1" and "1.2", and the second child's first child gets "1.2.1".
        /// </summary>
        public void AssignDynamicWbsNumber(String myWbsId)
        {
            DynamicWbsId = myWbsId;
            int childOrder = 0;
            foreach (WbsTreeBase wb in GetChildren())
            {
                childOrder++;
                String childWbs = myWbsId + "." + childOrder.ToString();
                wb.AssignDynamicWbsNumber(childWbs);
            }
        }

        /// <summary>
        /// Returns the node with childWbsId, or null if it is absent. On the way back up, the
        /// target and each ancestor whose Indent is at least indentLevel are added by Order,
        /// skipping orders already present. With indentLevel 1, for example, an ancestor at indent
        /// 0 is left out.
        /// </summary>
        public WbsTreeBase GetParentAtIndentLevel(int indentLevel, Guid childWbsId, ref SortedDictionary<int, WbsTreeBase> parentsAndTarget)
        {
            if (this.UniqueId == childWbsId)
            {
                if (!parentsAndTarget.Keys.Contains(this.Order)) parentsAndTarget.Add(this.Order, this);
                return this;
            }

            foreach (WbsTreeBase wb in GetChildren())
            {
                WbsTreeBase data = wb.GetParentAtIndentLevel(indentLevel, childWbsId, ref parentsAndTarget);
                if (data != null)
                {
                    if (this.Indent >= indentLevel)
                    {
                        if (!parentsAndTarget.Keys.Contains(this.Order)) parentsAndTarget.Add(this.Order, this);

                    }
                    return data;
                }
            }
            return null;
        }

        /// <summary>
        /// Works like GetParentAtIndentLevel, but remembers the children visited before the branch
        /// that holds the target. When a qualifying node sits exactly one indent above the target,
        /// those earlier children are added as well. The result holds the target, its preceding
        /// siblings and the qualifying ancestors.
        /// </summary>
        public WbsTreeBase GetParentAtIndentLevelAndPreviousSiblings(int minLevelIndent, Guid childWbsId, ref SortedDictionary<int, WbsTreeBase> parentsAndTarget)
        {
            if (this.UniqueId == childWbsId)
            {
                if (!parentsAndTarget.Keys.Contains(this.Order)) parentsAndTarget.Add(this.Order, this);
                return this;
            }

            SortedDictionary<int, WbsTreeBase> siblings = new SortedDictionary<int, WbsTreeBase>();
            foreach (WbsTreeBase wb in GetChildren())
            {
                WbsTreeBase data = wb.GetParentAtIndentLevelAndPreviousSiblings(minLevelIndent, childWbsId, ref parentsAndTarget);
                if (data != null)
                {
                    if (this.Indent >= minLevelIndent)
                    {
                        if (data.Indent == this.Indent + 1)
                        {
                            foreach (KeyValuePair<int, WbsTreeBase> kvp in siblings)
                            {
                                if (!parentsAndTarget.Keys.Contains(kvp.Value.Order)) parentsAndTarget.Add(kvp.Value.Order, kvp.Value);
                            }
                        }

                        if (!parentsAndTarget.Keys.Contains(this.Order)) parentsAndTarget.Add(this.Order, this);

                    }
                    return data;
                }

                // A child is recorded only after its branch failed to contain the target, so
                // siblings holds exactly the earlier children. A repeated child Order throws here.
                siblings.Add(wb.Order, wb);
            }
            return null;
        }

        /// <summary>
        /// Descends only through nodes shallower than indent and never goes below it. It collects
        /// nodes at exactly indent whose Order lies strictly between the bounds, so indent 2 with
        /// minOrder 3 and maxOrder 9 takes orders 4 to 8.
        /// </summary>
        public void GetWbsElementAtIndentbetweenMinMaxOrder(int indent, int minOrder, int maxOrder, ref SortedDictionary<int, WbsTreeBase> data)
        {
            if (this.Indent < indent)
            {
                foreach (WbsTreeBase wb in GetChildren())
                    wb.GetWbsElementAtIndentbetweenMinMaxOrder(indent, minOrder, maxOrder, ref data);

                return;
            }

            if (this.Indent > indent) return;
            if (this.Indent == indent && this.Order > minOrder && this.Order < maxOrder)
            {
                if (!data.Keys.Contains(this.Order)) data.Add(this.Order, this);
            }
        }

        /// <summary>
        /// Checks the children rather than this node, and returns the descendant whose UniqueId
        /// matches, or null when none does.
        /// </summary>
        public WbsTreeBase GetWbsElementParent(Guid wbsId)
        {
            WbsTreeBase parent = null;

            foreach (WbsTreeBase wb in GetChildren())
            {
                if (wb.UniqueId == wbsId)
                {
                    return wb;
                }
                else
                {
                    parent = wb.GetWbsElementParent(wbsId);
                    if (parent != null) return parent;
                }
            }

            // couldn't find it
            return null;
        }

        /// <summary>
        /// Compares this node first, then searches the subtree depth-first.
        /// </summary>
        public bool DynamicWbsIdFound(String dynamicId)
        {

            if (dynamicId == DynamicWbsId) return true;

            bool found = false;

            foreach (WbsTreeBase wb in GetChildren())
            {
                found = wb.DynamicWbsIdFound(dynamicId);
                if (found) return found;
            }

            return false;
        }

        /// <summary>
        /// Returns the first node in pre-order with that dynamic id, or null.
        /// </summary>
        public WbsTreeBase GetWbsElementByDynamicWbsId(String dynaimcWbsId)
        {

            if (DynamicWbsId == dynaimcWbsId) return this;

            WbsTreeBase e = null;

            foreach (WbsTreeBase tE in GetChildren())
            {
                e = tE.GetWbsElementByDynamicWbsId(dynaimcWbsId);
                if (e != null) return e;
            }

            return e;
        }

        /// <summary>
        /// Maps each node's Order to a two-item list holding its DynamicWbsId and then its Id;
        /// repeated orders throw.
        /// </summary>
        public void GetDynamicWbsMap(ref SortedDictionary<int, List<string>> map)
        {
            List<string> wbsIDMap = new List<string>() { DynamicWbsId, Id };

            map.Add(Order, wbsIDMap);

            foreach (WbsTreeBase ch in GetChildren())
                ch.GetDynamicWbsMap(ref map);
        }
    }
}
