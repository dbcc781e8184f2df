/*
 * Covers the cost engine's Model: inserting, indenting, moving and removing rows with inherited
 * attributes, case inputs, calculation with roll-up and risk statistics, equation traceback, the
 * distribution generator, calculation errors, and refusal of out-of-range row operations.
 * CostModel builds the three-row model that these tests and the inflation tests calculate. It has
 * a Total row over Hardware, an input with triangular risk, and Software, which its equation
 * derives from Hardware; the Base case gives Hardware 100.
 */
using System.Collections.Generic;
using System.Linq;
using WeldeMex.Aceit.AceEngine;
using Xunit;
using Attr = WeldeMex.Aceit.AceEngine.Row.AttributeID;

namespace Program.Tests.AceEngine
{
    public class AceEngineTests
    {
        /// <summary>Total (level 0) over Hardware (input 100, triangular risk) and Software (= Hardware * 0.5).</summary>
        internal static Model CostModel(out CaseInputs baseCase)
        {
            Model model = new Model();
            // Inserts three rows at position 0, then indents rows 1 and 2 one level so both sit
            // under row 0.
            model.InsertAt(0, 3);
            model.IndentAt(1, 2, 1);
            string[] ids = { "Total", "Hardware", "Software" };
            for (int i = 0; i < 3; i++) model[i].SetAttribute((int)Attr.UniqueID, ids[i]);
            model[1].SetAttribute((int)Attr.RiskForm, "Triangular");
            model[1].SetAttribute((int)Attr.RiskLow, "0.8");
            model[1].SetAttribute((int)Attr.RiskHigh, "1.5");
            model[2].SetAttribute((int)Attr.Equation, "Hardware * 0.5");
            baseCase = model.Cases.Add("Base", "Point estimate");
            // Only Hardware is an input; Software's 50 comes from its equation and Total's 150
            // from rolling up both rows.
            baseCase.Add(new CaseInputs.Entry { Row = 1, Value = 100 });
            return model;
        }

        /// <summary>The variable and reference collections are enumerable but not IEnumerable.</summary>
        static List<T> Items<T>(System.Collections.IEnumerator items)
        {
            List<T> list = new List<T>();
            while (items.MoveNext()) list.Add((T)items.Current);
            return list;
        }

        [Fact]
        public void RowsInsertMoveAndIndentCarryTheirHierarchy()
        {
            Model model = new Model();
            Assert.True(model.InsertAt(0, 4));
            Assert.True(model.IndentAt(1, 2, 1));           // A, +B, +C, D
            model[0].SetAttribute((int)Attr.Appropriation, "3010");
            model[3].SetAttribute((int)Attr.Appropriation, "3600");
            Row b = model[1], d = model[3];
            // C has no appropriation of its own and takes A's from row 0.
            Assert.Equal(0, model[2].GetInheritedAttributeRow((int)Attr.Appropriation));

            Assert.True(model.MoveAt(3, 1, 1));             // A, D, +B, +C: B and C now sit under D
            // b and d still refer to the moved rows; only their Position changed, D from 3 to 1
            // and B from 1 to 2.
            Assert.Equal(1, d.Position);
            Assert.Equal(2, b.Position);
            // B now inherits D's 3600 from row 1.
            Assert.Equal(1, b.GetInheritedAttributeRow((int)Attr.Appropriation));
            Assert.Equal(new[] { 0, 0, 1, 1 }, model.Cast<Row>().Select(r => r.Indent));

            Assert.True(model.RemoveAt(1, 1));               // A, +B, +C under A again
            // With D gone, C's inherited appropriation again comes from row 0.
            Assert.Equal(0, model[2].GetInheritedAttributeRow((int)Attr.Appropriation));
        }

        [Fact]
        public void CaseInputsAreSetAndListed()
        {
            CaseInputs baseCase;
            Model model = CostModel(out baseCase);
            CaseInputs high = model.Cases.Add("High", "More hardware");
            high.Add(new CaseInputs.Entry { Row = 1, Value = 250, EntryType = CaseInputs.Entry.Type.Override });

            Assert.Equal(new[] { "Base", "High" }, model.Cases.Cast<CaseInputs>().Select(c => c.Title));
            Assert.Equal("More hardware", high.Description);
            CaseInputs.Entry entry = high.Cast<CaseInputs.Entry>().Single();
            Assert.Equal(1, entry.Row);
            Assert.Equal(250, entry.Value);
            // Column was never set on the entry, so it reads as the total-entry column.
            Assert.Equal(CaseInputs.Entry.TOTAL_ENTRY, entry.Column);
            Assert.Equal(CaseInputs.Entry.Type.Override, entry.EntryType);

            // A case is removed by its ID; the case that remains keeps its own ID.
            model.Cases.Remove(baseCase.ID);
            Assert.Equal(high.ID, model.Cases.Cast<CaseInputs>().Single().ID);
        }

        [Fact]
        public void CalculatedResultsRollUpAndCarryRiskStatistics()
        {
            CaseInputs baseCase;
            Model model = CostModel(out baseCase);
            Assert.True(model.Calculate(baseCase.ID));

            Results results = model.Results.GetLatestResult();
            Assert.Equal(new[] { 150.0, 100.0, 50.0 }, new[] { 0, 1, 2 }.Select(results.GetValue));
            Assert.True(results.HasRiskStats);
            // Find returns the result sets stored for one case, and one calculation stored exactly
            // one.
            Assert.Single(model.Results.Find(baseCase.ID).Cast<Results>());

            RiskStatistics total = results.GetRiskStatistics(0), software = results.GetRiskStatistics(2);
            Assert.False(total.IsPointDistribution);
            // Software is 0.5 × Hardware and Total is 1.5 × Hardware, so in every iteration
            // Total's draw is three times Software's.
            Assert.Equal(software.GetDraw(7) * 3, total.GetDraw(7), 6);    // both follow hardware's draw
            double median = total.GetCost(0.5);
            // The accepted range is the point total 150 scaled by the risk bounds: 150 × 0.8 = 120
            // up to 150 × 1.5 = 225.
            Assert.InRange(median, 120, 225);
            // GetConfidence inverts GetCost, to two decimals.
            Assert.Equal(0.8, total.GetConfidence(total.GetCost(0.8)), 2);
            Assert.True(total.GetSortedDraw(0) <= total.GetSortedDraw(999));
            // GetRankOrder gives the place of draw 3 among the sorted draws.
            Assert.Equal(total.GetSortedDraw(total.GetRankOrder(3)), total.GetDraw(3));
            Assert.InRange(total.StdDeviation, 1, 50);
        }

        [Fact]
        public void TracebackFindsPredecessorsAndSuccessors()
        {
            CaseInputs baseCase;
            CalculationTraceback trace = CostModel(out baseCase).Traceback;

            // Row 2's equation names one variable, Hardware, at row 1.
            Variable hardware = Items<Variable>(trace.GetDirectPredecessors(2).GetEnumerator()).Single();
            Assert.Equal("Hardware", hardware.Name);
            Assert.Equal(1, hardware.Row);
            // Successors are found either by row or by variable name; both lead to row 2.
            Assert.Equal(2, Items<Reference>(trace.GetAddressedSuccessors(1).GetEnumerator()).Single().Row);
            Assert.Equal(2, Items<Reference>(trace.GetDirectSuccessors("Hardware").GetEnumerator()).Single().Row);

            Assert.Null(trace.GetDirectPredecessors(1));       // an input row has no equation
            Assert.Null(trace.GetAddressedSuccessors(2));      // nothing refers to Software
            Assert.Null(trace.GetDirectSuccessors("Nothing"));
        }

        [Fact]
        public void DistributionGeneratorGivesAnIncreasingPdf()
        {
            List<RiskCDFEntry> pdf = new DistributionGenerator { Iterations = 500 }.GeneratePDF("Uniform(0.5,1.5)", 100, 5);

            Assert.Equal(4, pdf.Count);
            // The first entry sits near the low end, 0.5 × 100 = 50, and the entries step by 25, a
            // quarter of the 50 to 150 span.
            Assert.InRange(pdf[0].Value, 50, 51);
            Assert.Equal(25, pdf[1].Value - pdf[0].Value, 0);
            Assert.All(pdf, e => Assert.InRange(e.Confidence, 0, 1));
        }

        [Fact]
        public void CalculationErrorsAreReportedByRow()
        {
            CaseInputs baseCase;
            Model model = CostModel(out baseCase);
            // Total now refers to its own name, and the error is filed against row 0.
            model[0].SetAttribute((int)Attr.Equation, "Software + Total");
            Assert.False(model.Calculate(baseCase.ID));
            AceError circular = model.Errors.Cast<AceError>().Single();
            Assert.Equal(0, circular.Row);
            Assert.Contains("refers to itself", circular.Message);

            // An undefined name is reported in the message.
            model[0].SetAttribute((int)Attr.Equation, "Software + Firmware");
            Assert.False(model.Calculate(baseCase.ID));
            Assert.Contains("Firmware", model.Errors.Cast<AceError>().Single().Message);

            // Clearing the equation removes the cause of both errors. Case 99 does not exist, so
            // Calculate refuses it and stores no result for it.
            model[0].SetAttribute((int)Attr.Equation, null);
            Assert.False(model.Calculate(99));
            Assert.True(model.Calculate(baseCase.ID));
            Assert.Equal(0, model.Errors.Count);
            Assert.Null(model.Results.Find(99));
        }

        [Fact]
        public void RowOperationsOutOfRangeAreRefused()
        {
            Model model = new Model();
            model.InsertAt(0, 3);
            // Every refused operation leaves the three rows untouched, and the indexer past the
            // end returns null instead of throwing.
            Assert.False(model.IndentAt(0, 1, -1));          // no level above the top
            Assert.False(model.MoveAt(0, 2, 1));             // into the rows being moved
            Assert.False(model.RemoveAt(2, 2));
            Assert.False(model.InsertAt(5, 1));
            Assert.Null(model[3]);
            Assert.Equal(3, model.Count);
        }
    }
}
