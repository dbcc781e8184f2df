/*
 * Abstract base for custom continuous distributions that plug into Accord's
 * UnivariateContinuousDistribution. Mean, deviation, median, mode, min and max are read from
 * public fields that start as NaN until a derived class or caller sets them. Support is read from
 * a public field of its own. The density is routed to ProbabilityFunction(double), which a derived
 * class overrides because the base version throws.
 */
using System;
using System.Collections.Generic;
using Accord.Statistics.Distributions.Univariate;
using Accord.Statistics.Distributions.Fitting;
using Accord;
using Accord.Math;

namespace EvroRix
{
    public abstract class PRICEDistributionBase : UnivariateContinuousDistribution
    {
        protected PRICEDistributionBase() { }

        public double m_mean = Double.NaN;
        public double m_stdDeviation = Double.NaN;
        public double m_median = Double.NaN;
        public double m_mode = Double.NaN;

        public double m_minValue = double.NaN;
        public double m_maxValue = double.NaN;
        public List<double> m_xValues = new List<double>();

        public override double Mean
        {
            get { return m_mean; }
        }

        public override double Variance
        {
            // Derived by squaring the stored deviation; e.g. 2.5 gives 6.25, and NaN stays NaN.
            get { return Math.Pow(m_stdDeviation, 2); }
        }

        public override double StandardDeviation
        {
            get { return m_stdDeviation; }
        }

        public override double Median
        {
            get { return m_median; }
        }

        public override double Mode
        {
            get { return m_mode; }
        }

        public double MinValue
        {
            get { return m_minValue; }
        }

        public double MaxValue
        {
            get { return m_maxValue; }
        }

        public override DoubleRange Support
        {
            get { return m_support; }
        }

        /// <summary>
        /// Backs Support; nothing in this class assigns it.
        /// </summary>
        public DoubleRange m_support;

        public virtual double ProbabilityFunction(double x)
        {
            throw new Exception("ProbabilityFunction() must be overridden");
        }

        public virtual double ProbabilityFunction(params double[] x)
        {
            throw new Exception("Not implemented");
        }

        /// <summary>
        /// Accord's density calls arrive here and forward to the one-argument ProbabilityFunction,
        /// so overriding that method gives a derived distribution its density.
        /// </summary>
        public override double ProbabilityDensityFunction(double x)
        {
            return ProbabilityFunction(x);
        }

        public double LogProbabilityFunction(double x)
        {
            throw new Exception("Not implemented");
        }

        public double LogProbabilityFunction(params double[] x)
        {
            throw new Exception("Not implemented");
        }

        public double ComplementaryDistributionFunction(params double[] x)
        {
            throw new Exception("Not implemented");
        }

        public void Fit(Array observations)
        {
            throw new Exception("Not implemented");
        }

        public void Fit(Array arr, double[] x)
        {
            throw new Exception("Not implemented");
        }

        public void Fit(Array arr, IFittingOptions options)
        {
            throw new Exception("Not implemented");
        }

        public void Fit(Array arr, double[] x, IFittingOptions options)
        {
            throw new Exception("Not implemented");
        }

        public override object Clone()
        {
            throw new Exception("Not implemented");
        }

        public override double Entropy
        {
            get { throw new Exception("Not implemented"); }
        }

        public override string ToString(string format, IFormatProvider formatProvider)
        {
            throw new Exception("Not implemented");
        }
    }
}
