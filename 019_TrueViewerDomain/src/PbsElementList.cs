/*
 * Holds elements as a flat list in reading order and derives parent flags from neighbouring
 * indents and highlight flags from Order numbers.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace TrueViewerDomain
{
    public class PbsElementList
    {
        public List<PbsElement> eleList { get; set; }
        public PbsElementList()
        {
            eleList = new List<PbsElement>();
        }

        public void SetIsParent()
        {
            for (int i = 0; i < eleList.Count(); i++)
            {
                eleList[i].isParent = false;
                // Parenthood rests only on the next list item: indents 0,2,2 mark just the first,
                // and the last item is always reset to false.
                int j = i + 1;
                if ((j < eleList.Count())
                    && (eleList[j].Indent > eleList[i].Indent))
                {
                    eleList[i].isParent = true;
                }
            }
        }

        public void SetHighlight(List<int> highlightRows)
        {
            foreach (PbsElement ele in eleList)
            {
                // Matches Order, not list position; flags are only set here, never cleared.
                if (highlightRows.Contains(ele.Order))
                    ele.Highlight = true;
            }
        }
    }
}
