/*
 * Builds Wbs trees, maps TP resource keys to their elements with labour and non-labour
 * percentages, and feeds them hours, costs or monthly data. The test then reads the results back.
 * Every key is a run of parts joined by D, and element paths begin with the root's name "W".
 */
using System.Collections.Generic;
using System.Linq;
using TPDomain;
using Xunit;

namespace Program.Tests.TruePlanning
{
    public class WbsElementTests
    {
        /// <summary>
        /// Joins the parts of every resource, percent and result key.
        /// </summary>
        const string D = "~!~";

        /// <summary>
        /// The WBS tree of the ACEIT/ProPricer exports: resources mapped to elements take their
        /// labour share of the hours and their non-labour share of the cost, per fiscal year, and
        /// the element rows come out in tree order with a row per resource.
        /// </summary>
        [Fact]
        public void ResourcesTakeTheirSharesOfHoursAndCostAndFillTheRowsInTreeOrder()
        {
            var wbs = new Wbs();
            wbs.AddElement("1", "Program");
            wbs.AddElement("1.1", "Design");
            wbs.AddElement("1.2", "Build");
            var root = new WbsElement("W", null);
            // Item2 comes back as 2 for this tree. Program is not a child of its own; each child
            // path holds it, with the "." inside an id written as "\." because "." separates the
            // levels of a path.
            Assert.Equal(2, root.BuildTree(wbs, "", -1, "W").Item2);
            Assert.Equal(new[] { "1 Program.1\\.1 Design", "1 Program.1\\.2 Build" }, root.children.Select(c => c.Path));

            string engineer = "Radar" + D + "Array" + D + "Development" + D + "Engineer";
            string material = "Radar" + D + "Array" + D + "Production" + D + "Material";
            root.AddResources(new SortedList<string, List<string>>
            {
                { "W.1 Program.1\\.1 Design", new List<string> { engineer } },
                { "W.1 Program.1\\.2 Build", new List<string> { material } },
            }, "W", D);
            // A percent key is the resource key, then the element path, then PctLabor or
            // PctNonLabor.
            root.AddResPercents(new SortedList<string, double>
            {
                { engineer + D + "W.1 Program.1\\.1 Design" + D + "PctLabor", 50 },
                { material + D + "W.1 Program.1\\.2 Build" + D + "PctNonLabor", 25 },
            }, D);
            var years = new List<int> { 2016, 2017 };
            // Engineer hours at 50 %: 1000 in 2016 gives 500, 200 in 2017 gives 100, so the total
            // is 600.
            root.CalcHoursResults(new SortedList<string, double> { { engineer + D + "PctLabor" + D + "2016", 1000 }, { engineer + D + "PctLabor" + D + "2017", 200 } }, years, D);
            // Material cost at 25 %: 400 in 2017 gives 100.
            root.CalcCostResults(new SortedList<string, double> { { material + D + "PctNonLabor" + D + "2017", 400 } }, years, D);

            int rows = 0;
            root.GetRowCnt(ref rows);
            Assert.Equal(5, rows);
            // Rows 2 and 4 are the two resource rows. Column 1 holds the total, and columns 3 and
            // 4 hold 2016 and 2017.
            var values = new object[rows, 5];
            // FillData returns the next free row, which equals the row count when every row is
            // filled.
            Assert.Equal(5, root.FillData(ref values, 0, years));
            Assert.Equal(600.0, values[2, 1]);   // Engineer: 500 + 100 hours
            Assert.Equal(500.0, values[2, 3]);
            Assert.Equal(100.0, values[4, 1]);   // Material: a quarter of 400 in 2017
            Assert.Equal(100.0, values[4, 4]);
        }

        /// <summary>
        /// The BOE report's monthly results: a resource mapped with 50 % labour and 25 % non-labour
        /// takes half of its monthly labour cost.
        /// </summary>
        [Fact]
        public void MonthlyLaborCostTakesTheLaborShare()
        {
            var wbs = new Wbs();
            wbs.AddElement("1", "Program");
            var root = new WbsElement("W", null);
            root.BuildTree(wbs, "", -1, "W");
            // The first part here is "1", matching cost.Order, rather than a project name.
            string engineer = "1" + D + "Array" + D + "Development" + D + "Engineer";
            root.AddResources(new SortedList<string, List<string>> { { "W.1 Program", new List<string> { engineer } } }, "W", D);
            root.AddResPercents(new SortedList<string, double>
            {
                { engineer + D + "W.1 Program" + D + "PctLabor", 50 },
                { engineer + D + "W.1 Program" + D + "PctNonLabor", 25 },
            }, D);
            var labor = new TPRes { Name = "Engineer", Type = "Labor" };
            // A monthly key is the year, then D, then the month.
            labor.Data.Add("2016" + D + "1", 1000);
            var cost = new TPCo { Order = "1", Name = "Array" };
            cost.myAct.Add(new TPAct { Name = "Development" });
            cost.myAct[0].myRes.Add(labor);
            root.CalcFancyMonthCostResults(cost, new List<string> { "2016" + D + "1" }, D);

            var acts = new List<TPBOEAct>();
            root.GetBoeActivityData(new SortedList<string, TPCo>(), ref acts);
            // The labour share is 1000 × 50 % = 500; the 25 % non-labour share does not touch a
            // Labor resource's cost.
            Assert.Equal(500.0, acts.Single().myRes.Single().LabCost);
        }
    }
}
