/*
 * Checks two statistics types on small hand-built inputs. The first is a pairwise correlation over
 * columns that never share a filled row. The second is the support interval of a log-normal fit.
 */
using System;
using System.Data;
using EvroRix;
using Xunit;

namespace Program.Tests.EvroRix
{
    /// <summary>
    /// The Dependency Finder's correlations and the Distribution Finder's log-normal fit.
    /// </summary>
    public class StatisticsTests
    {
        [Fact]
        public void PairWithoutACommonRowIsNotCorrelatedOverItsEmptyCells()
        {
            DataTable table = new DataTable();
            table.Columns.Add("Weight", typeof(double));
            table.Columns.Add("Power", typeof(double));
            // Weight is filled only in the first two rows and Power only in the last two, so
            // pairwise preprocessing leaves no common row and the expected correlation is 0 rather
            // than a value computed over empty cells.
            table.Rows.Add(1.0, DBNull.Value);
            table.Rows.Add(2.0, DBNull.Value);
            table.Rows.Add(DBNull.Value, 3.0);
            table.Rows.Add(DBNull.Value, 5.0);
            PriceDescriptiveAnalysis analysis = new PriceDescriptiveAnalysis(table, new[] { "Weight", "Power" }, GlobalDefinitions.CorrelationDataPrepocessType.Pair);

            analysis.Compute();

            Assert.Equal(0, analysis.CorrelationMatrix[0, 1]);
        }

        [Fact]
        public void LogNormalLivesOnThePositiveNumbers()
        {
            PRICELogNormalDistribution logNormal = new PRICELogNormalDistribution(new[] { Math.E, Math.Pow(Math.E, 3) });

            Assert.Equal(new Accord.DoubleRange(0, double.PositiveInfinity), logNormal.Support);
        }
    }
}
