// Stand-in for Accord.NET's statistics (Accord.Statistics.*): descriptive measures and correlations, multiple linear
// regression with its coefficient tests and ANOVA table, and the log-normal distribution, computed with MathNet.Numerics.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Accord.Statistics.Testing;
using MathNet.Numerics.LinearAlgebra;
using MathNet.Numerics.Statistics;
using MathNet.Numerics.Distributions;

namespace Accord.Statistics.Testing
{
    public class TTest
    {
        /// <summary>
        /// In this stub the constructor is internal and the p-value is always two-tailed, whereas
        /// Accord's TTest constructor is public and takes a hypothesis argument that can make the
        /// test one-tailed.
        /// </summary>
        internal TTest(double statistic, double degreesOfFreedom)
        {
            Statistic = statistic;
            PValue = 2 * (1 - StudentT.CDF(0, 1, degreesOfFreedom, System.Math.Abs(statistic)));
        }
        public double Statistic { get; private set; }
        public double PValue { get; private set; }
    }

    public class FTest
    {
        internal FTest(double statistic, int numerator, int denominator)
        {
            Statistic = statistic;
            PValue = 1 - FisherSnedecor.CDF(numerator, denominator, statistic);
        }
        public double Statistic { get; private set; }
        public double PValue { get; private set; }
    }

    public class AnovaVariationSource
    {
        public string Source { get; internal set; }
        public double SumOfSquares { get; internal set; }
        public int DegreesOfFreedom { get; internal set; }
        public double MeanSquares { get { return SumOfSquares / DegreesOfFreedom; } }
        public FTest Significance { get; internal set; }
        /// <summary>The F statistic of the row's test; NaN for a row without one.</summary>
        public double Statistic { get { return Significance == null ? double.NaN : Significance.Statistic; } }
    }

    public class AnovaSourceCollection : List<AnovaVariationSource> { }
}

namespace Accord.Statistics.Distributions.Fitting
{
    public interface IFittingOptions { }
}

namespace Accord.Statistics.Distributions.Univariate
{
    public abstract class UnivariateContinuousDistribution
    {
        public abstract double Mean { get; }
        public abstract double Variance { get; }
        public virtual double StandardDeviation { get { return System.Math.Sqrt(Variance); } }
        public abstract double Median { get; }
        public abstract double Mode { get; }
        public abstract double Entropy { get; }
        public abstract DoubleRange Support { get; }
        public abstract double DistributionFunction(double x);
        public abstract double ProbabilityDensityFunction(double x);
        public virtual double LogProbabilityDensityFunction(double x) { return System.Math.Log(ProbabilityDensityFunction(x)); }
        public abstract object Clone();
        public abstract string ToString(string format, IFormatProvider formatProvider);
        public override string ToString() { return ToString(null, null); }
    }

    /// <summary>The log-normal distribution of location μ and shape σ (the mean and deviation of ln x).</summary>
    public class LognormalDistribution : UnivariateContinuousDistribution
    {
        private readonly LogNormal _d;
        public LognormalDistribution(double location, double shape) { _d = new LogNormal(location, shape); }
        public override double Mean { get { return _d.Mean; } }
        public override double Variance { get { return _d.Variance; } }
        public override double Median { get { return _d.Median; } }
        public override double Mode { get { return _d.Mode; } }
        public override double Entropy { get { return _d.Entropy; } }
        public override DoubleRange Support { get { return new DoubleRange(0, double.PositiveInfinity); } }
        public override double DistributionFunction(double x) { return _d.CumulativeDistribution(x); }
        public override double ProbabilityDensityFunction(double x) { return _d.Density(x); }
        public override object Clone() { return new LognormalDistribution(_d.Mu, _d.Sigma); }
        public override string ToString(string format, IFormatProvider formatProvider) { return "Lognormal(x; μ = " + _d.Mu.ToString(format, formatProvider) + ", σ = " + _d.Sigma.ToString(format, formatProvider) + ")"; }
    }
}

namespace Accord.Statistics.Analysis
{
    /// <summary>The measures of one variable (one column of the learned data).</summary>
    public class DescriptiveMeasures
    {
        internal DescriptiveMeasures(string name, double[] values)
        {
            Name = name;
            var sorted = values.OrderBy(v => v).ToArray();
            Min = sorted.Length == 0 ? double.NaN : sorted[0];
            Max = sorted.Length == 0 ? double.NaN : sorted[sorted.Length - 1];
            Mean = values.Mean();
            StandardDeviation = values.StandardDeviation();
            Variance = values.Variance();
            Median = sorted.Length == 0 ? double.NaN : sorted.Length % 2 == 1 ? sorted[sorted.Length / 2] : (sorted[sorted.Length / 2 - 1] + sorted[sorted.Length / 2]) / 2;
            // The most frequent value; among equally frequent values the smallest.
            Mode = sorted.Length == 0 ? double.NaN : sorted.GroupBy(v => v).OrderByDescending(g => g.Count()).First().Key;
            Sum = values.Sum();
        }
        public string Name { get; private set; }
        public double Min { get; private set; }
        public double Max { get; private set; }
        public double Mean { get; private set; }
        public double Median { get; private set; }
        public double Mode { get; private set; }
        public double StandardDeviation { get; private set; }
        public double Variance { get; private set; }
        public double Sum { get; private set; }
    }

    public class DescriptiveMeasureCollection : List<DescriptiveMeasures> { }

    /// <summary>Descriptive statistics of each column of the data and the Pearson correlations between the columns.</summary>
    public class DescriptiveAnalysis
    {
        private readonly string[] _columnNames;
        public DescriptiveAnalysis() { }
        public DescriptiveAnalysis(string[] columnNames) { _columnNames = columnNames; }
        public DescriptiveMeasureCollection Measures { get; private set; }
        public double[,] CorrelationMatrix { get; private set; }

        /// <summary>Each inner array is one observation (row); each position in it is one variable.</summary>
        public DescriptiveAnalysis Learn(double[][] x)
        {
            int variables = x.Length == 0 ? 0 : x[0].Length;
            var columns = Enumerable.Range(0, variables).Select(j => x.Select(row => row[j]).ToArray()).ToArray();
            Measures = new DescriptiveMeasureCollection();
            for (int j = 0; j < variables; j++)
                Measures.Add(new DescriptiveMeasures(_columnNames != null && j < _columnNames.Length ? _columnNames[j] : "Column " + j, columns[j]));
            CorrelationMatrix = new double[variables, variables];
            for (int i = 0; i < variables; i++)
                for (int j = 0; j < variables; j++)
                    CorrelationMatrix[i, j] = Correlation.Pearson(columns[i], columns[j]);
            return this;
        }
    }

    public class LinearRegressionCoefficient
    {
        public string Name { get; internal set; }
        public double Value { get; internal set; }
        public bool IsIntercept { get; internal set; }
        public double StandardError { get; internal set; }
        public TTest TTest { get; internal set; }
        public FTest FTest { get; internal set; }
        public double ConfidenceLower { get; internal set; }
        public double ConfidenceUpper { get; internal set; }
    }

    public class LinearRegressionCoefficientCollection : List<LinearRegressionCoefficient> { }

    /// <summary>Least-squares fit of the output on the inputs. The coefficients follow the inputs' order, and the
    /// intercept, when asked for, comes last.</summary>
    public class MultipleLinearRegressionAnalysis
    {
        private readonly bool _intercept;
        public MultipleLinearRegressionAnalysis(bool intercept = false) { _intercept = intercept; }
        public LinearRegressionCoefficientCollection Coefficients { get; private set; }
        public AnovaSourceCollection Table { get; private set; }
        public double RSquared { get; private set; }
        public double RSquareAdjusted { get; private set; }
        public double StandardError { get; private set; }
        public int NumberOfSamples { get; private set; }
        public double Confidence { get { return 0.95; } }

        /// <summary>
        /// In this stub, Learn returns the analysis object itself, whereas Accord's Learn returns
        /// the fitted MultipleLinearRegression model.
        /// </summary>
        public MultipleLinearRegressionAnalysis Learn(double[][] inputs, double[] outputs)
        {
            int n = inputs.Length, p = n == 0 ? 0 : inputs[0].Length, k = p + (_intercept ? 1 : 0);
            var x = Matrix<double>.Build.Dense(n, k, (i, j) => j < p ? inputs[i][j] : 1.0);
            var y = Vector<double>.Build.Dense(outputs);
            var b = x.QR().Solve(y);
            var residuals = y - x * b;
            double mean = _intercept ? y.Average() : 0;
            double sse = residuals.DotProduct(residuals), sst = y.Sum(v => (v - mean) * (v - mean)), ssr = sst - sse;
            int dfError = n - k, dfRegression = _intercept ? p : k, dfTotal = _intercept ? n - 1 : n;
            double mse = sse / dfError;
            NumberOfSamples = n;
            RSquared = 1 - sse / sst;
            RSquareAdjusted = 1 - (1 - RSquared) * dfTotal / dfError;
            StandardError = System.Math.Sqrt(mse);

            var covariance = (x.TransposeThisAndMultiply(x)).Inverse() * mse;
            double critical = StudentT.InvCDF(0, 1, dfError, 1 - (1 - Confidence) / 2);
            Coefficients = new LinearRegressionCoefficientCollection();
            for (int j = 0; j < k; j++)
            {
                double se = System.Math.Sqrt(covariance[j, j]), t = b[j] / se;
                Coefficients.Add(new LinearRegressionCoefficient
                {
                    Name = j < p ? "x" + j : "Intercept",
                    Value = b[j],
                    IsIntercept = j >= p,
                    StandardError = se,
                    TTest = new TTest(t, dfError),
                    FTest = new FTest(t * t, 1, dfError),
                    ConfidenceLower = b[j] - critical * se,
                    ConfidenceUpper = b[j] + critical * se,
                });
            }

            Table = new AnovaSourceCollection
            {
                new AnovaVariationSource { Source = "Regression", SumOfSquares = ssr, DegreesOfFreedom = dfRegression, Significance = new FTest(ssr / dfRegression / mse, dfRegression, dfError) },
                new AnovaVariationSource { Source = "Error", SumOfSquares = sse, DegreesOfFreedom = dfError },
                new AnovaVariationSource { Source = "Total", SumOfSquares = sst, DegreesOfFreedom = dfTotal },
            };
            return this;
        }
    }
}

namespace Accord.Statistics.Models.Regression.Linear
{
    // The callers import these namespaces; they use none of their types.
    internal static class NamespaceMarker { }
}

namespace Accord.Statistics.Models.Regression.Fitting
{
    internal static class NamespaceMarker { }
}

namespace Accord.Statistics.Models.Regression
{
    internal static class NamespaceMarker { }
}
