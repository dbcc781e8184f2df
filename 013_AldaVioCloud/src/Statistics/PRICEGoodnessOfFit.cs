using System;
using System.Linq;

namespace AldaVio.Statistics
{
    /// <summary>
    /// How well an equation's expected Y values fit observed X/Y data: the standard error of the
    /// estimate and R² (1 - SSE / SST).
    /// </summary>
    public class PRICEGoodnessOfFit
    {
        public double StandardError { get; private set; }
        public double R2 { get; private set; }

        /// <summary>
        /// With twoParameterEquation the standard error divides the squared errors by n - 2 (an
        /// equation of two fitted parameters), otherwise by n.
        /// </summary>
        public PRICEGoodnessOfFit(double[] xValues, double[] yValues, double[] expectedYValues, bool twoParameterEquation)
        {
            if (xValues.Length != yValues.Length || yValues.Length != expectedYValues.Length)
            {
                throw new ArgumentException("The X, Y and expected Y values must be of one length.");
            }
            int n = yValues.Length;
            double mean = n == 0 ? 0 : yValues.Average();
            double sse = yValues.Select((y, i) => (y - expectedYValues[i]) * (y - expectedYValues[i])).Sum();
            double sst = yValues.Sum(y => (y - mean) * (y - mean));
            int freedom = twoParameterEquation ? n - 2 : n;
            StandardError = freedom > 0 ? Math.Sqrt(sse / freedom) : double.NaN;
            R2 = sst == 0 ? double.NaN : 1 - sse / sst;
        }
    }
}
