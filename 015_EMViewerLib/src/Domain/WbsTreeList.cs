/*
 * Turns rows of WBS data into a flat, ordered list of WbsTreeElement, which WbsTreeNode.BuildTree
 * then walks. FillList replaces the list with a synthetic root followed by one element per row. It
 * derives each element's depth from its dotted id, then flags parents by looking at the next row.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace EMViewerLib.Domain
{
    public class WbsTreeList
    {

        public List<WbsTreeElement> eleList { get; set; }

        public WbsTreeList()
        {
            eleList = new List<WbsTreeElement>();
        }

        public WbsTreeElement GetWbsTreeElement(String wbsId)
        {
            if (eleList == null) return null;
            return eleList.FirstOrDefault(x => x.WbsId == wbsId);
        }

        public WbsTreeElement GetWbsTreeElement(Guid uniqueId)
        {
            if (eleList == null) return null;
            return eleList.FirstOrDefault(x => x.UniqueId == uniqueId);

        }

        /// <summary>
        /// Each row is [WBS id, name] with up to two optional fields. Rows are numbered 1, 2, ...
        /// in key order, so the dictionary keys themselves are not kept.
        /// </summary>
        public void FillList(SortedDictionary<int, List<String>> wbsData)
        {

            eleList.Clear();

            WbsTreeElement ele = new WbsTreeElement();
            ele.WbsId = "";
            ele.Name = "Wbs";
            ele.UniqueId = new Guid();
            ele.Order = 0;
            ele.Indent = 0;
            eleList.Add(ele);

            int order = 1;
            foreach (KeyValuePair<int, List<string>> kvp in wbsData)
            {
                WbsTreeElement newele = new WbsTreeElement();
                newele.Name = kvp.Value[1];
                newele.Name = newele.Name.Trim();
                newele.WbsId = kvp.Value[0];
                // A trailing .0 is dropped, so "3.0" becomes "3".
                newele.WbsId = Regex.Replace(newele.WbsId, @"\.0$", "");
                newele.WbsId = newele.WbsId.Trim();
                newele.UniqueId = Guid.NewGuid();
                newele.BottomsUpCost = 0;

                double cost = 0;
                Guid uniqueGuid = new Guid();
                // Each optional field is tried both as a cost and as a Guid, and a field that
                // parses sets the matching value. The fourth field overrides the third when both
                // parse the same way.
                if (kvp.Value.Count() == 3)
                {
                    if (kvp.Value[2] != null)
                    {
                        if (double.TryParse(kvp.Value[2], out cost)) newele.BottomsUpCost = cost;
                        if (Guid.TryParse(kvp.Value[2], out uniqueGuid)) newele.UniqueId = uniqueGuid;
                    }
                }

                if (kvp.Value.Count() == 4)
                {
                    if (kvp.Value[2] != null)
                    {
                        if (double.TryParse(kvp.Value[2], out cost)) newele.BottomsUpCost = cost;
                        if (Guid.TryParse(kvp.Value[2], out uniqueGuid)) newele.UniqueId = uniqueGuid;
                    }

                    if (kvp.Value[3] != null)
                    {
                        if (double.TryParse(kvp.Value[3], out cost)) newele.BottomsUpCost = cost;
                        if (Guid.TryParse(kvp.Value[3], out uniqueGuid)) newele.UniqueId = uniqueGuid;
                    }
                }

                // Depth is the number of dots: "1.2.3" gets indent 2, and "1" gets 0.
                newele.Indent = newele.WbsId.Split(new char[] { '.' }).Length - 1;
                newele.Order = order;
                newele.SetIsParent(false);

                eleList.Add(newele);

                order++;
            }

            int minLevel = 10000;
            for (int i = 1; i < eleList.Count(); i++)
            {
                if (eleList[i].Indent < minLevel) minLevel = eleList[i].Indent;
            }

            // The root sits one level above the shallowest row: ids 1, 1.1 and 1.2 get indents 0,
            // 1 and 1, and the root gets -1. With no rows, the root's indent is 9999.
            eleList[0].Indent = minLevel - 1;

            SetParentStatus();
        }

        /// <summary>
        /// An element is a parent only when the row with the next Order is exactly one indent
        /// deeper. The root counts as a parent when the first row is at the shallowest level.
        /// </summary>
        private void SetParentStatus()
        {
            foreach (WbsTreeElement ele in eleList)
            {
                if (eleList.Where(q => q.Order == ele.Order + 1 && q.Indent == ele.Indent + 1).Count() > 0)
                {
                    ele.SetIsParent(true);
                }

            }
        }
    }
}
