/*
 * Two static helpers: one tallies how often each value appears, the other collects summary
 * statistics of an Accord distribution into a name-to-number dictionary.
 */
using System.Collections.Generic;
using System.Collections;

using Accord.Statistics.Distributions.Univariate;

namespace EvroRix
{
    public class DataUtility
    {
        /// <summary>
        /// The map is cleared, then keyed by each double with an int count; e.g. {2, 5, 2} gives
        /// 2→2 and 5→1.
        /// </summary>
        public static void GetDataProbability(double[] values, ref Hashtable valueMap)
        {
            valueMap.Clear();
            foreach (double value in values)
            {
                if (valueMap.ContainsKey(value))
                {
                    valueMap[value] = (int)valueMap[value] + 1;
                }
                else
                {
                    valueMap.Add(value, 1);
                }
            }
        }

        public static Dictionary<string, double> GetStatData(UnivariateContinuousDistribution obj)
        {
            Dictionary<string, double> Data = new Dictionary<string, double>();
            // A null distribution yields an empty dictionary rather than an exception.
            if (obj == null)
                return Data;

            Data.Add("Mean", obj.Mean);
            Data.Add("Median", obj.Median);
            Data.Add("Mode", obj.Mode);
            Data.Add("Standard Deviation", obj.StandardDeviation);
            Data.Add("Coefficient of Variation", GlobalDefinitions.GetCoefficientOfVariation(obj.StandardDeviation, obj.Mean));
            return Data;
        }
    }
}
