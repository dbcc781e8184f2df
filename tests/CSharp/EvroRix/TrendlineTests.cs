/*
 * Drives TrendlineEngine.CalculateTrendline with short x and y lists, then checks the chosen type,
 * equation text, R² and solving for y.
 */
using System.Collections.Generic;
using System.Linq;
using Trendline;
using Xunit;

namespace Program.Tests.EvroRix
{
    public class TrendlineTests
    {
        [Fact]
        public void LinearDataFitsExactlyAndSolves()
        {
            // The null x drops the fifth pair, so the outlier 100 never counts; the other four
            // give slope 2 and intercept -3, and x = 10 gives 2·10 - 3 = 17.
            List<double?> x = new List<double?> { 1, 2, 3, 4, null };
            List<double?> y = new List<double?> { -1, 1, 3, 5, 100 };

            TrendLineClass line = TrendlineEngine.CalculateTrendline(x, y, 3);

            Assert.Equal(TrendLineType.Linear, line.TrendLineType);
            Assert.Equal("y = 2x - 3", line.EquationForm);
            Assert.Equal(1, line.R2, 9);
            Assert.Equal(17, line.SolveForYValue(10), 9);
        }

        [Fact]
        public void BestTypeIsTheOneOfHighestR2()
        {
            List<double?> x = new List<double?> { 1, 2, 3, 4, 5 };
            // y is exactly 3·x^1.5, so once the best type is applied the line must reproduce
            // 3·6^1.5 ≈ 44.09 at x = 6.
            List<double?> y = x.Select(v => (double?)(3 * System.Math.Pow(v.Value, 1.5))).ToList();

            TrendLineClass line = TrendlineEngine.CalculateTrendline(x, y, 15);
            string best = line.GetBestShownR2TrendlineTypeName();
            line.TrendLineType = (TrendLineType)System.Enum.Parse(typeof(TrendLineType), best);

            Assert.Contains(best, new[] { "Power", "Alcost" });
            Assert.Equal(3 * System.Math.Pow(6, 1.5), line.SolveForYValue(6), 4);
        }

        [Fact]
        public void TooFewPairsGiveNoTrendline()
        {
            // Each pair has one null, so no complete pair is left and no trendline is expected.
            Assert.Null(TrendlineEngine.CalculateTrendline(new List<double?> { 1, null }, new List<double?> { null, 2 }, 2));
            Assert.DoesNotContain(TrendLineType.Manual, Globals.GetValidTrendlineTypes());
        }
    }
}
