/*
 * Holds one resource's name and its cost for each activity, sorted by activity name.
 */
namespace CalmeBexApiBL
{
using System.Collections.Generic;
    public class SMReportTopRes
    {
        public string Name { get; set; }
        public SortedDictionary<string, double> actData;
        public SMReportTopRes()
        {
            actData = new SortedDictionary<string, double>();
        }
    }
}
