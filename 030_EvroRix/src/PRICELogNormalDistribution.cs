/*
 * Fits a log-normal distribution to a sample. The location is the mean of ln x and the scale is
 * the sample standard deviation of ln x with an N-1 divisor, and together they build an Accord
 * LognormalDistribution. Mean, standard deviation and support come from that object, and the mode
 * and median are computed directly. The density, distribution and log-density functions all
 * delegate to it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Accord.Statistics.Distributions.Univariate;

namespace EvroRix
{
    public class PRICELogNormalDistribution : PRICEDistributionBase
    {
        LognormalDistribution m_lognormalDistribution = null;

        private List<double> m_logXValues = new List<double>();
        private List<double> m_logSquaredXValues = new List<double>();

        private double m_locationParam = double.NaN;
        private double m_scaleParam = double.NaN;

        /// <summary>
        /// Values must be positive: zero gives a log of -Infinity and a negative value gives NaN.
        /// An empty array makes Average throw.
        /// </summary>
        public PRICELogNormalDistribution(double[] values)
        {
            m_xValues = values.ToList();

            foreach(double db in m_xValues)
            {
                m_logXValues.Add(Math.Log(db));
                m_logSquaredXValues.Add(Math.Pow(Math.Log(db), 2));
            }

            m_locationParam = m_logXValues.Average();
            int N = m_logSquaredXValues.Count();
            // Single-pass sample variance. For the sample e and e³, the logs are 1 and 3, so μ = 2
            // and (2·10 − 16)/(2·1) = 2, giving σ = √2. A single value gives 0/0, which is NaN.
            m_scaleParam = N * m_logSquaredXValues.Sum() - Math.Pow(m_logXValues.Sum(), 2);
            m_scaleParam /= N * (N - 1);
            m_scaleParam = Math.Sqrt(m_scaleParam);

            m_lognormalDistribution = new LognormalDistribution(m_locationParam, m_scaleParam);

            m_mean = m_lognormalDistribution.Mean;
            m_stdDeviation = m_lognormalDistribution.StandardDeviation;
            m_support = m_lognormalDistribution.Support;
            // Mode is exp(μ − σ²) and median is exp(μ), so in the example they are 1 and e².
            double expValue = m_locationParam - Math.Pow(m_scaleParam, 2);
            m_mode = Math.Pow(Math.E, expValue);
            m_median = Math.Pow(Math.E, m_locationParam);
        }

        public override double ProbabilityFunction(double x)
        {
            return m_lognormalDistribution.ProbabilityDensityFunction(x);
        }

        public override double DistributionFunction(double x)
        {
            return m_lognormalDistribution.DistributionFunction(x);
        }

        public override double LogProbabilityDensityFunction(double x)
        {
            return m_lognormalDistribution.LogProbabilityDensityFunction(x);
        }

    }

}
