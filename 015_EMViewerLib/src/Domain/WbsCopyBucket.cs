/*
 * Groups assignment elements being copied from a source id to a target id, and shifts their WBS
 * order by a fixed offset.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace EMViewerLib.Domain
{
    public class WbsCopyBucket
    {
        public int PbsOrder {get; set;}
        public string PbsSourceIdString { get; set; }
        public Guid PbsSourceId { get; set; }
        public Guid PbsTargetId { get; set; }
        public List<WbsCopyBucketAssignmentElement> elementList { get; set; }

        public WbsCopyBucket()
        {
            elementList = new List<WbsCopyBucketAssignmentElement>();
        }

        /// <summary>
        /// Only the keys of data are read. Each element whose WbsElementOrder equals a key gets
        /// NewOrder = key + sourceTargetWbsOrderDiff; for example, key 5 with a diff of 3 gives 8.
        /// Elements that match no key keep their current NewOrder.
        /// </summary>
        public void UpdateOrder(SortedDictionary<int, int> data, int sourceTargetWbsOrderDiff)
        {
            foreach(KeyValuePair<int, int> kvp in data)
            {
                IEnumerable<WbsCopyBucketAssignmentElement> e = elementList.Where(y => y.element.WbsElementOrder == kvp.Key);
                if (e.Count() < 1) continue;
                foreach(WbsCopyBucketAssignmentElement element in e)
                {
                    element.NewOrder = kvp.Key + sourceTargetWbsOrderDiff;
                }
            }
        }
    }

    public class WbsCopyBucketAssignmentElement
    {
        public Guid ActivityId { get; set; }
        public string ActivyName { get; set; }
        public Guid ResourceId { get; set; }
        public string ResourceName { get; set; }
        public PbsTreeWbsAssignmentElement element { get; set; }
        public int NewOrder { get; set; }
    }
}
