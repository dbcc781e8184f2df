/*
 * Accumulates labor and non-labor cost, hours and three int-keyed spreads for one item, and merges
 * another bucket into this one by summing. The spreads are summed key by key through AddTo.
 * EarliestStartDate starts at DateTime.MaxValue, so the first merged real date always replaces it.
 */
using System;
using System.Collections.Generic;

namespace EMViewerLib.Domain
{
    /// <summary>
    /// Cost, hours and their spread over fiscal years gathered for one WBS element, cost object or
    /// activity.
    /// </summary>
    public class CostBucket
    {
        public CostBucket()
        {
            LaborCostOverTime = new SortedDictionary<int, double>();
            NonLaborCostOverTime = new SortedDictionary<int, double>();
            LaborOverTime = new SortedDictionary<int, double>();
            EarliestStartDate = DateTime.MaxValue;
        }

        public double LaborCost { get; set; }
        public double NonLaborCost { get; set; }
        public double Hours { get; set; }
        public double LaborPercent { get; set; }
        public double NonLaborPercent { get; set; }
        public double TotalCost { get { return LaborCost + NonLaborCost; } }
        public DateTime EarliestStartDate { get; set; }
        public SortedDictionary<int, double> LaborCostOverTime { get; private set; }
        public SortedDictionary<int, double> NonLaborCostOverTime { get; private set; }
        public SortedDictionary<int, double> LaborOverTime { get; private set; }

        /// <summary>
        /// Adds cost and hours, keeps the earlier of the two start dates and merges each spread key
        /// by key; the other bucket is only read.
        /// </summary>
        public void AddCostFromOtherBucket(CostBucket other)
        {
            LaborCost += other.LaborCost;
            NonLaborCost += other.NonLaborCost;
            Hours += other.Hours;
            if (other.EarliestStartDate < EarliestStartDate) EarliestStartDate = other.EarliestStartDate;
            foreach (var kv in other.LaborCostOverTime) AddTo(LaborCostOverTime, kv.Key, kv.Value);
            foreach (var kv in other.NonLaborCostOverTime) AddTo(NonLaborCostOverTime, kv.Key, kv.Value);
            foreach (var kv in other.LaborOverTime) AddTo(LaborOverTime, kv.Key, kv.Value);
        }

        /// <summary>
        /// A missing key reads as 0 through TryGetValue, so {3: 10} plus (3, 5) gives {3: 15}, and
        /// plus (4, 2) adds the key 4 with value 2.
        /// </summary>
        internal static void AddTo(SortedDictionary<int, double> d, int key, double value)
        {
            double v;
            d.TryGetValue(key, out v);
            d[key] = v + value;
        }
    }
}
