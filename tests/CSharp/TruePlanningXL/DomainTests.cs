/*
 * Tests the domain classes without Excel on small hand-built grids. It checks that preferences
 * survive an XML round trip, that the wizard parser and the update merge read sets by row, and the
 * text of findings headers. Grid wraps a cell array in the ExcelData that the parsers take.
 */
using System.Collections.Generic;
using System.Linq;
using TruePlanningXLDomain;
using TrueViewerDomain;
using Xunit;

namespace Program.Tests.TruePlanningXL
{
    public class DomainTests
    {
        [Fact]
        public void PreferencesRoundTripKeepsSelectionsWithTheirPaths()
        {
            var prefs = new Preferences();
            prefs.selectedImpMet.Add(0, new InputMetricSelection { Name = "Weight", Type = "Input", Order = 0, FullPath = "Hardware~!~Weight" });
            // Selections are keyed by their order, so keys 0 and 3 check that the keys are kept
            // and that past selections stay apart from current ones.
            prefs.pastImpMet.Add(3, new InputMetricSelection { Name = "Cost", Type = "Metric", Order = 3, FullPath = "Hardware~!~Cost" });
            prefs.UpdateSelectedTemporalInputs(new List<string> { "Hardware~!~Labor~!~Rate" });

            var back = new Preferences();
            back.LoadFromXml(prefs.GetPreferencesAsXml());

            Assert.Equal("Hardware~!~Weight", back.selectedImpMet[0].FullPath);
            Assert.Equal("Hardware~!~Cost", back.pastImpMet[3].FullPath);
            Assert.Equal(new List<string> { "Hardware~!~Labor~!~Rate" }, back.GetSelectedTemporalInputFullPaths());
            // Loading adds nothing of its own, so only the one current selection comes back.
            Assert.Single(back.selectedImpMet);
        }

        static ExcelData Grid(object[,] cells)
        {
            return new ExcelData { Data = cells };
        }

        [Fact]
        public void WizardSheetParsesOneSetPerNamedRow()
        {
            // Row 1 names the inputs, and each input takes a four-column block starting at columns
            // 2 and 6. Set rows carry their name in column 1, then a value, a unit, a
            // semicolon-separated unit list and semicolon-separated selections. An empty Size
            // value on "Light" gives that set no Size input.
            var sheet = Grid(new object[,]
            {
                { null, null, null, null, null, null, null, null, null, null },
                { null, null, "Weight", null, null, null, "Size", null, null, null },
                { null, "Light", "10", "lbs", "lbs;kg;", "", "", null, null, null },
                { null, "Big", "900", "kg", null, null, "5", "ft", null, "S;M;L" },
            });
            // Sets are keyed by their sheet row, so "Light" is 2 and "Big" is 3.
            SortedList<int, TPWizard> sets = TPWizard.ParseTPWizard(sheet);

            Assert.Equal(new[] { "Light", "Big" }, sets.Values.Select(s => s.Name));
            Assert.Single(sets[2].myInputs);
            // The trailing semicolon in "lbs;kg;" adds no empty unit.
            Assert.Equal(new List<string> { "lbs", "kg" }, sets[2].myInputs[0].Units);
            Assert.Equal(new[] { "Weight", "Size" }, sets[3].myInputs.Select(i => i.Name));
            Assert.Equal(new List<string> { "S", "M", "L" }, sets[3].myInputs[1].Selections);
        }

        [Fact]
        public void UpdateGridTakesEachSetsOwnRowsOnly()
        {
            // In the input grid, a name in column 0 starts a set. The rows under it give an input
            // name, value and unit, and rows 0 and 1 are a header.
            var input = Grid(new object[,]
            {
                { null, null, null, null },
                { null, null, null, null },
                { "Light", null, null, null },
                { null, "Size", "3", "ft" },
                { "Big", null, null, null },
                { null, "Weight", "800", "kg" },
            });
            var current = Grid(new object[,]
            {
                { null, null, null, null, null, null, null, null, null, null },
                { null, null, "Weight", null, null, null, "Size", null, null, null },
                { null, "Light", "1", "lbs", "", "", "1", "in", "", "" },
                { null, "Big", "2", "lbs", "", "", "2", "in", "", "" },
            });
            TPWizard.BuildUpdateGrid(input, ref current);

            // "Light" keeps its Weight of 1 because its own rows change only Size. "Big" gets 800
            // kg from its row and keeps its Size of 2.
            Assert.Equal("1", current.Data[2, 2]);
            Assert.Equal("3", current.Data[2, 6]);
            Assert.Equal("800", current.Data[3, 2]);
            Assert.Equal("kg", current.Data[3, 3]);
            Assert.Equal("2", current.Data[3, 6]);
            // The Weight unit-list cell of "Light" held "" before the merge and is null after it.
            Assert.Null(current.Data[2, 4]);
        }

        /// <summary>
        /// The header is the name followed by type, default unit and Input in parentheses. Weight
        /// maps to lbs, and the currency-per-length and number-per-size types give Number with no
        /// unit. A plain Number type gives Text, and a temporal input loses the space before the
        /// parenthesis.
        /// </summary>
        [Theory]
        [InlineData("Mass", "Weight", 0, "Mass (Weight;lbs;Input)")]
        [InlineData("Cost", "CurrencyPerUnitLength", 0, "Cost (Number;;Input)")]
        [InlineData("Lines", "NumberPerSoftwareSize", 0, "Lines (Number;;Input)")]
        [InlineData("Component Type", "Number", 0, "Component Type (Text;;Input)")]
        [InlineData("Rate", "Number", 1, "Rate(Text;;Input)")]
        public void FindingsHeaderNamesTypeAndDefaultUnit(string name, string type, int temporal, string header)
        {
            var input = new InputDef { Name = name, DataTypeString = type, IsTemporal = temporal };
            Assert.Equal(header, input.GetFindingsHeader());
        }
    }
}
