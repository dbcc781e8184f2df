using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using MathNet.Numerics;

namespace Trendline
{
    /// <summary>
    /// The curve forms a trend line can take. Manual is an equation whose coefficients come from
    /// elsewhere (a multiple regression), so it is never fitted here.
    /// </summary>
    public enum TrendLineType
    {
        Linear,
        Log,
        Exponential,
        Power,
        Polynomial2,
        Polynomial3,
        Alcost,
        Manual
    }

    public static class Globals
    {
        /// <summary>The types a trend line can be fitted to, in display order.</summary>
        public static List<TrendLineType> GetValidTrendlineTypes()
        {
            return Enum.GetValues(typeof(TrendLineType)).Cast<TrendLineType>().Where(t => t != TrendLineType.Manual).ToList();
        }
    }

    /// <summary>
    /// The trend lines of one x/y data set, one fit a type. TrendLineType picks the fit that
    /// Coefficients, R2, StandardError, EquationForm and SolveForYValue report.
    /// </summary>
    public class TrendLineClass
    {
        private readonly Dictionary<TrendLineType, double[]> m_fits = new Dictionary<TrendLineType, double[]>();
        private readonly Dictionary<TrendLineType, double> m_r2 = new Dictionary<TrendLineType, double>();
        private readonly Dictionary<TrendLineType, double> m_standardError = new Dictionary<TrendLineType, double>();
        private readonly uint m_decimals;

        public TrendLineType TrendLineType { get; set; }

        internal TrendLineClass(double[] x, double[] y, uint decimals)
        {
            m_decimals = decimals;
            foreach (TrendLineType type in Globals.GetValidTrendlineTypes())
            {
                double[] c = Fit(type, x, y);
                if (c == null || c.Any(v => double.IsNaN(v) || double.IsInfinity(v)))
                {
                    continue;
                }
                m_fits[type] = c;
                double mean = y.Average();
                double sse = x.Select((xi, i) => Math.Pow(y[i] - Solve(type, c, xi), 2)).Sum();
                double sst = y.Sum(v => (v - mean) * (v - mean));
                m_r2[type] = sst == 0 ? 1 : 1 - sse / sst;
                int freedom = x.Length - c.Length;
                m_standardError[type] = freedom > 0 ? Math.Sqrt(sse / freedom) : 0;
            }
            TrendLineType = TrendLineType.Linear;
        }

        /// <summary>Coefficients of the chosen type, in the order they stand in EquationForm.</summary>
        public double[] Coefficients
        {
            get { return m_fits.ContainsKey(TrendLineType) ? m_fits[TrendLineType].ToArray() : new double[0]; }
        }

        public double R2 { get { return m_r2.ContainsKey(TrendLineType) ? m_r2[TrendLineType] : double.NaN; } }

        public double StandardError { get { return m_standardError.ContainsKey(TrendLineType) ? m_standardError[TrendLineType] : double.NaN; } }

        /// <summary>The chosen fit written with x and y, e.g. "y = 2x + 3".</summary>
        public string EquationForm
        {
            get
            {
                if (!m_fits.ContainsKey(TrendLineType))
                {
                    return "";
                }
                double[] c = m_fits[TrendLineType];
                switch (TrendLineType)
                {
                    case TrendLineType.Linear: return "y = " + Sum(c[0], "x", c[1], "");
                    case TrendLineType.Log: return "y = " + Sum(c[0], "ln(x)", c[1], "");
                    case TrendLineType.Exponential: return "y = " + Format(c[0]) + "e^(" + Format(c[1]) + "x)";
                    case TrendLineType.Power: return "y = " + Format(c[0]) + "x^" + Format(c[1]);
                    case TrendLineType.Polynomial2: return "y = " + Sum(c[0], "x^2", c[1], "x", c[2], "");
                    case TrendLineType.Polynomial3: return "y = " + Sum(c[0], "x^3", c[1], "x^2", c[2], "x", c[3], "");
                    default: return "y = " + Sum(c[0], "", c[1], "x^" + Format(c[2]));
                }
            }
        }

        /// <summary>Coefficient and term pairs joined with their signs: 2, "x", -3, "" gives "2x - 3".</summary>
        private string Sum(params object[] coefficientsAndTerms)
        {
            string sum = "";
            for (int i = 0; i < coefficientsAndTerms.Length; i += 2)
            {
                double coefficient = (double)coefficientsAndTerms[i];
                string sign = coefficient < 0 ? (i == 0 ? "-" : " - ") : (i == 0 ? "" : " + ");
                sum += sign + Format(Math.Abs(coefficient)) + coefficientsAndTerms[i + 1];
            }
            return sum;
        }

        public double SolveForYValue(double x)
        {
            return m_fits.ContainsKey(TrendLineType) ? Solve(TrendLineType, m_fits[TrendLineType], x) : double.NaN;
        }

        /// <summary>Name of the fitted type with the highest R², or "" when none was fitted.</summary>
        public string GetBestShownR2TrendlineTypeName()
        {
            return m_r2.Count == 0 ? "" : m_r2.OrderByDescending(p => p.Value).First().Key.ToString();
        }

        private string Format(double value)
        {
            // Math.Round takes at most 15 decimals; more means "as computed".
            double shown = m_decimals <= 15 ? Math.Round(value, (int)m_decimals) : value;
            return shown.ToString(CultureInfo.InvariantCulture);
        }

        private static double Solve(TrendLineType type, double[] c, double x)
        {
            switch (type)
            {
                case TrendLineType.Linear: return c[0] * x + c[1];
                case TrendLineType.Log: return c[0] * Math.Log(x) + c[1];
                case TrendLineType.Exponential: return c[0] * Math.Exp(c[1] * x);
                case TrendLineType.Power: return c[0] * Math.Pow(x, c[1]);
                case TrendLineType.Polynomial2: return (c[0] * x + c[1]) * x + c[2];
                case TrendLineType.Polynomial3: return ((c[0] * x + c[1]) * x + c[2]) * x + c[3];
                default: return c[0] + c[1] * Math.Pow(x, c[2]);
            }
        }

        /// <summary>Least-squares fit of one type, or null where the data don't allow it.</summary>
        private static double[] Fit(TrendLineType type, double[] x, double[] y)
        {
            bool positiveX = x.All(v => v > 0);
            bool positiveY = y.All(v => v > 0);
            switch (type)
            {
                case TrendLineType.Linear:
                    var line = MathNet.Numerics.Fit.Line(x, y);
                    return new[] { line.B, line.A };
                case TrendLineType.Log:
                    if (!positiveX) return null;
                    var log = MathNet.Numerics.Fit.Logarithm(x, y);
                    return new[] { log.B, log.A };
                case TrendLineType.Exponential:
                    if (!positiveY) return null;
                    var exp = MathNet.Numerics.Fit.Exponential(x, y);
                    return new[] { exp.A, exp.R };
                case TrendLineType.Power:
                    if (!positiveX || !positiveY) return null;
                    var power = MathNet.Numerics.Fit.Power(x, y);
                    return new[] { power.A, power.B };
                case TrendLineType.Polynomial2:
                case TrendLineType.Polynomial3:
                    int order = type == TrendLineType.Polynomial2 ? 2 : 3;
                    if (x.Distinct().Count() <= order) return null;
                    return MathNet.Numerics.Fit.Polynomial(x, y, order).Reverse().ToArray();
                default:
                    return positiveX && x.Distinct().Count() > 2 ? FitAlcost(x, y) : null;
            }
        }

        /// <summary>
        /// y = a + b·x^c: for each exponent c on a grid, a and b are a straight-line fit on x^c;
        /// the c of least squared error is then narrowed down by golden-section search.
        /// </summary>
        private static double[] FitAlcost(double[] x, double[] y)
        {
            Func<double, double> error = c =>
            {
                double[] xc = x.Select(v => Math.Pow(v, c)).ToArray();
                var ab = MathNet.Numerics.Fit.Line(xc, y);
                double e = xc.Select((v, i) => Math.Pow(y[i] - ab.A - ab.B * v, 2)).Sum();
                return double.IsNaN(e) ? double.MaxValue : e;
            };
            double best = 1;
            for (double c = -3; c <= 3; c += 0.05)
            {
                if (Math.Abs(c) > 1e-9 && error(c) < error(best)) best = c;
            }
            double lo = best - 0.05, hi = best + 0.05, g = (Math.Sqrt(5) - 1) / 2;
            for (int i = 0; i < 60; i++)
            {
                double c1 = hi - g * (hi - lo), c2 = lo + g * (hi - lo);
                if (error(c1) < error(c2)) hi = c2; else lo = c1;
            }
            best = (lo + hi) / 2;
            var fit = MathNet.Numerics.Fit.Line(x.Select(v => Math.Pow(v, best)).ToArray(), y);
            return new[] { fit.A, fit.B, best };
        }
    }

    public static class TrendlineEngine
    {
        /// <summary>
        /// Fits every valid type to the pairs where both x and y are set. Returns null with fewer
        /// than two such pairs or when every x is the same. decimals rounds the coefficients
        /// written in EquationForm.
        /// </summary>
        public static TrendLineClass CalculateTrendline(List<double?> xData, List<double?> yData, uint decimals)
        {
            List<int> valid = Enumerable.Range(0, Math.Min(xData.Count, yData.Count)).Where(i => xData[i].HasValue && yData[i].HasValue).ToList();
            double[] x = valid.Select(i => xData[i].Value).ToArray();
            double[] y = valid.Select(i => yData[i].Value).ToArray();
            if (x.Length < 2 || x.Distinct().Count() < 2)
            {
                return null;
            }
            return new TrendLineClass(x, y, decimals);
        }
    }
}
