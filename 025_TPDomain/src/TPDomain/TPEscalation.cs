/*
 * Holds one escalation set's settings plus per-year values kept in ascending key order; the
 * dictionary is created once, and only its contents change after that.
 */
using System.Collections.Generic;

namespace TPDomain
{
    public class TPEscalation
    {
        public string Name { get; set; }
        public int YearOfEcon { get; set; }
        public int StartOfFY { get; set; }
        public string Country { get; set; }
        public SortedDictionary<int, double> YearData { get; private set; }

        public TPEscalation()
        {
            YearData = new SortedDictionary<int, double>();
        }
    }
}
