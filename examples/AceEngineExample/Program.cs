/*
 * Main drives one Model through its steps in a fixed order: rows are arranged, then named by
 * position, then given attributes, then calculated for one case. Results and the traceback are
 * read only after Calculate succeeds. Procurement builds the inflation table that SetInflation
 * must receive before base-year results are asked for.
 */
using System;
using System.Collections.Generic;
using WeldeMex.Aceit.AceEngine;
using WeldeMex.Aceit.Librarian;
using WeldeMex.Aceit.Librarian.Inflation;
using Attr = WeldeMex.Aceit.AceEngine.Row.AttributeID;

namespace AceEngineExample
{
    /// <summary>
    /// Runs the calculation engine's jobs and prints what they give: a model of three rows built by
    /// inserting, indenting and moving, a case's inputs, the calculated results with their risk
    /// statistics, the equation traceback, a distribution's PDF, and base-year results inflated
    /// through the appropriation cache.
    /// </summary>
    internal static class Program
    {
        private static void Main()
        {
            Model model = new Model();
            model.InsertAt(0, 3);
            model.IndentAt(0, 2, 1);                       // +Hardware, +Software, Total
            model.MoveAt(2, 1, 0);                         // Total, +Hardware, +Software
            string[] ids = { "Total", "Hardware", "Software" };
            // Names go by position, so this relies on the move having already put Total first and
            // Hardware and Software after it.
            for (int i = 0; i < ids.Length; i++) model[i].SetAttribute((int)Attr.UniqueID, ids[i]);
            model[1].SetAttribute((int)Attr.RiskForm, "Triangular");
            model[1].SetAttribute((int)Attr.RiskLow, "0.8");
            model[1].SetAttribute((int)Attr.RiskHigh, "1.5");
            // The equation names Hardware by the UniqueID set above, so renaming that row would
            // break the reference.
            model[2].SetAttribute((int)Attr.Equation, "Hardware * 0.5");
            model[0].SetAttribute((int)Attr.Appropriation, "3010");        // inherited by the rows below
            model[0].SetAttribute((int)Attr.FiscalYear, "2020");
            model[0].SetAttribute((int)Attr.ReportableBaseYear, "2022");
            foreach (Row row in model)
                Console.WriteLine("Row {0}: {1}{2} {3}", row.Position, new string(' ', row.Indent * 2), row.GetAttribute((int)Attr.UniqueID), row.GetAttribute((int)Attr.Equation));

            CaseInputs baseCase = model.Cases.Add("Base", "Hardware at 100");
            // Row 1 is Hardware, so with Software at Hardware * 0.5 its point estimate should come
            // to 50.
            baseCase.Add(new CaseInputs.Entry { Row = 1, Value = 100 });
            Console.WriteLine("Case {0} '{1}': {2} input(s)", baseCase.ID, baseCase.Title, baseCase.Count);

            // On failure the errors are printed and nothing else runs, since no latest result
            // exists to read.
            if (!model.Calculate(baseCase.ID))
            {
                foreach (AceError error in model.Errors) Console.WriteLine("Error {0} in row {1}: {2}", error.ErrorCode, error.Row, error.Message);
                return;
            }
            Results results = model.Results.GetLatestResult();
            for (int row = 0; row < model.Count; row++)
            {
                RiskStatistics stats = results.GetRiskStatistics(row);
                // GetCost takes a confidence level, so 0.5 gives the median and 0.8 the 80th
                // percentile of each row's distribution.
                Console.WriteLine("{0,-9} point estimate {1,7:F2}   50% {2,7:F2}   80% {3,7:F2}   std dev {4,6:F2}",
                    ids[row], results.GetValue(row), stats.GetCost(0.5), stats.GetCost(0.8), stats.StdDeviation);
            }

            CalculationTraceback trace = model.Traceback;
            // Row 2 is Software, whose equation makes Hardware its one direct predecessor.
            foreach (Variable variable in trace.GetDirectPredecessors(2)) Console.WriteLine("Software uses {0} (row {1})", variable.Name, variable.Row);
            foreach (Reference reference in trace.GetDirectSuccessors("Hardware")) Console.WriteLine("Hardware is used by row {0}", reference.Row);

            model.SetInflation(Procurement());
            // This needs the cache installed just above; the base year of 2022 comes from row 0.
            Results baseYear = results.GetBYResults(true);
            Console.WriteLine("In 2022 dollars: Total {0:F2}, 80% {1:F2}", baseYear.GetValue(0), baseYear.GetRiskStatistics(0).GetCost(0.8));

            List<RiskCDFEntry> pdf = new DistributionGenerator().GeneratePDF("Triangular(0.8,1.5)", 100, 6);
            Console.WriteLine("PDF of Triangular(0.8,1.5) around 100:");
            foreach (RiskCDFEntry entry in pdf) Console.WriteLine("  from {0,7:F2}: {1:P1}", entry.Value, entry.Confidence);
        }

        /// <summary>Procurement (code 3010), base year 2020, rising 2% a year.</summary>
        private static AppropriationCache Procurement()
        {
            AppropriationCache cache = new AppropriationCache("example");
            Appropriation procurement = new Appropriation(cache.Appropriations)
            {
                Name = "Procurement", Code = 3010, Term = "APN", BaseYear = 2020, CompositeRatesMethod = CompositeRateMethodEnum.DirectRates
            };
            for (short year = 2019; year <= 2023; year++)
            {
                // The index is 1 in the base year 2020 and compounds 2% a year, so 2019 gives
                // about 0.980 and 2022 gives 1.0404.
                double index = Math.Pow(1.02, year - 2020);
                procurement.InflationRates.Add(new InflationRates(year) { Compound = index, Composite = index });
            }
            // The appropriation is only added to the cache's list after its rates are filled, even
            // though it was built with that list.
            cache.Appropriations.Add(procurement);
            return cache;
        }
    }
}
