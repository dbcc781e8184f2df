// Stand-in for the TruePlanning application's Monte Carlo optimizer view
// (CProjectElementMCOptimizerDataEngine): it samples each numeric input that has an uncertainty
// (Optimistic and Pessimistic, as values or, with UncertaintyMethod Percent, as percents of the
// input's value) from a triangular distribution around the input's value, recalculates the
// project each iteration and gives the spread of each cost object's cost. Without
// ProjectElementToken one row per cost object (mean, standard deviation, 10th, 50th and 90th
// percentile of the cost); with it, that cost object's cost and hours at each confidence level.
using System;
using System.Collections.Generic;
using System.Linq;
using MathNet.Numerics.Distributions;
using MathNet.Numerics.Statistics;

namespace TruePlanningStandIn
{
    public static class MonteCarlo
    {
        public const string View = "CProjectElementMCOptimizerDataEngine";
        private static readonly string[] Summary = { "MC Mean", "MC Std Dev", "MC 10%", "MC 50%", "MC 90%" };
        private static readonly string[] Detail = { "Confidence Level", "Estimated Cost", "Total Labor Hours" };

        /// <summary>
        /// The view of the project that ProjectToken names (its columns alone when none does);
        /// Iterations (1000 by default) and Seed (1) set the run.
        /// </summary>
        public static DataSet Make(StandInApplication app, GridOptions options)
        {
            string element = options.Feature("ProjectElementToken");
            DataSet d = new DataSet { Columns = element == null ? Summary : Detail };
            Project p = app.Projects.ItemById(options.Feature("ProjectToken"));
            if (p == null) return d;
            int iterations = options.Feature("Iterations") == null ? 1000 : int.Parse(options.Feature("Iterations"));
            int seed = options.Feature("Seed") == null ? 1 : int.Parse(options.Feature("Seed"));
            List<CostObject> cos = p.CostObjects.List;
            double[][] cost = cos.Select(c => new double[iterations]).ToArray(), hours = cos.Select(c => new double[iterations]).ToArray();
            Simulate(p, new Random(seed), cost, hours);
            if (element == null)
            {
                d.Rows.AddRange(cost.Select(c => new object[] { c.Mean(), c.StandardDeviation(), c.Quantile(0.1), c.Quantile(0.5), c.Quantile(0.9) }));
                return d;
            }
            int row = cos.FindIndex(c => c.Id == element);
            if (row < 0) throw new ArgumentException("No cost object " + element + " in the project");
            for (int level = 5; level < 100; level += 5)
            {
                d.Rows.Add(new object[] { (double)level, cost[row].Quantile(level / 100.0), hours[row].Quantile(level / 100.0) });
            }
            return d;
        }

        /// <summary>
        /// Fills each iteration's cost and hours of every cost object; the inputs get their values
        /// back at the end and the project is calculated with them.
        /// </summary>
        private static void Simulate(Project p, Random random, double[][] cost, double[][] hours)
        {
            List<CostObject> cos = p.CostObjects.List;
            List<Input> uncertain = cos.SelectMany(c => c.Inputs.List).Where(i => Bounds(i) != null).ToList();
            object[] values = uncertain.Select(i => i.Value).ToArray();
            double[][] bounds = uncertain.Select(Bounds).ToArray();
            try
            {
                for (int k = 0; k < cost[0].Length; k++)
                {
                    for (int i = 0; i < uncertain.Count; i++)
                    {
                        uncertain[i].Value = Triangular.Sample(random, bounds[i][0], bounds[i][2], bounds[i][1]);
                    }
                    p.Calculate();
                    for (int c = 0; c < cos.Count; c++)
                    {
                        cost[c][k] = cos[c].EstimatedCost;
                        hours[c][k] = cos[c].LaborRequirement;
                    }
                }
            }
            finally
            {
                for (int i = 0; i < uncertain.Count; i++) uncertain[i].Value = values[i];
                p.Calculate();
            }
        }

        /// <summary>The lowest, likeliest and highest value of an uncertain numeric input; null for the others.</summary>
        private static double[] Bounds(Input input)
        {
            object optimistic, pessimistic, method;
            bool hasLow = input.Uncertainty.TryGetValue("Optimistic", out optimistic), hasHigh = input.Uncertainty.TryGetValue("Pessimistic", out pessimistic);
            if (input.Definition.IsTemporal || input.Definition.DataType != Catalog.Number || !(hasLow || hasHigh)) return null;
            double value = Project.ToDouble(input.Value);
            bool percent = input.Uncertainty.TryGetValue("UncertaintyMethod", out method) && Convert.ToString(method) == "Percent";
            double low = !hasLow ? value : percent ? value * (1 - Project.ToDouble(optimistic) / 100) : Project.ToDouble(optimistic);
            double high = !hasHigh ? value : percent ? value * (1 + Project.ToDouble(pessimistic) / 100) : Project.ToDouble(pessimistic);
            double min = Math.Min(Math.Min(low, high), value), max = Math.Max(Math.Max(low, high), value);
            return min < max ? new[] { min, value, max } : null;
        }
    }
}
