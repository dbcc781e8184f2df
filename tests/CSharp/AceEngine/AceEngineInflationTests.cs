/*
 * Checks that base-year results are converted to a reporting year by an appropriation's compound
 * indices, which are looked up by code or by term. Each test builds the shared three-row cost
 * model, sets the top row's appropriation and fiscal year, attaches a cache holding one
 * appropriation and calculates. The conversion runs only when base-year results are read. An
 * unknown appropriation, or a year with no index, therefore shows up at that read as a null result
 * and a single model error.
 */
using System.Linq;
using WeldeMex.Aceit.AceEngine;
using WeldeMex.Aceit.Librarian;
using WeldeMex.Aceit.Librarian.Inflation;
using Xunit;
using Attr = WeldeMex.Aceit.AceEngine.Row.AttributeID;

namespace Program.Tests.AceEngine
{
    /// <summary>Base-year results, inflated by the engine through InflateDelegate's callbacks.</summary>
    public class AceEngineInflationTests
    {
        /// <summary>Procurement (code 3010, term APN), base year 2020, base-year indices 2019 to 2023.</summary>
        static AppropriationCache Cache()
        {
            AppropriationCache cache = new AppropriationCache("cache");
            Appropriation procurement = new Appropriation(cache.Appropriations)
            {
                Name = "Procurement", Code = 3010, Term = "APN", BaseYear = 2020, CompositeRatesMethod = CompositeRateMethodEnum.DirectRates
            };
            // Indices rise 2% a year from 1.0 in the base year 2020, so 2022 is 1.02 × 1.02 =
            // 1.0404.
            double[] compound = { 0.98, 1.0, 1.02, 1.0404, 1.061208 };
            for (int i = 0; i < compound.Length; i++)
                procurement.InflationRates.Add(new InflationRates((short)(2019 + i)) { Compound = compound[i], Composite = compound[i] });
            cache.Appropriations.Add(procurement);
            return cache;
        }

        /// <summary>The cost model with its total in 2020 dollars of an appropriation, reported in 2022 dollars.</summary>
        static Model InflatedModel(string appropriation, string fiscalYear, out CaseInputs baseCase)
        {
            Model model = AceEngineTests.CostModel(out baseCase);
            model[0].SetAttribute((int)Attr.Appropriation, appropriation);
            model[0].SetAttribute((int)Attr.FiscalYear, fiscalYear);
            // Reporting 2020 dollars in 2022 multiplies by 1.0404 / 1.0, so the base case's 150,
            // 100 and 50 become 156.06, 104.04 and 52.02.
            model[0].SetAttribute((int)Attr.ReportableBaseYear, "2022");
            model.SetInflation(Cache());
            Assert.True(model.Calculate(baseCase.ID));
            return model;
        }

        [Fact]
        public void BaseYearResultsAreInflatedByCodeAndByTerm()
        {
            CaseInputs baseCase;
            Model model = InflatedModel("3010", "2020", out baseCase);
            Results byCode = model.Results.GetLatestResult().GetBYResults(true);
            Assert.Equal(new[] { 156.06, 104.04, 52.02 }, new[] { 0, 1, 2 }.Select(row => System.Math.Round(byCode.GetValue(row), 6)));
            // Risk draws are scaled by the same 1.0404 as the point values.
            Assert.Equal(model.Results.GetLatestResult().GetRiskStatistics(1).GetDraw(5) * 1.0404, byCode.GetRiskStatistics(1).GetDraw(5), 6);

            // There is no recalculation here: the latest result is converted again, and the row's
            // value is now matched against Term rather than Code.
            model[0].SetAttribute((int)Attr.Appropriation, "APN");
            model.Properties.SearchMode = ModelProperties.AppropMode.SearchByTerm;
            Assert.Equal(104.04, model.Results.GetLatestResult().GetBYResults(false).GetValue(1), 6);
        }

        [Fact]
        public void AnUnknownAppropriationOrAFailedInflationGivesNoResults()
        {
            CaseInputs baseCase;
            Model model = InflatedModel("9999", "2020", out baseCase);
            // Calculate already succeeded inside InflatedModel, so the failure appears only when
            // base-year results are requested.
            Assert.Null(model.Results.GetLatestResult().GetBYResults(true));
            Assert.Contains("9999", model.Errors.Cast<AceError>().Single().Message);

            // 1990 lies outside the 2019 to 2023 indices.
            model = InflatedModel("3010", "1990", out baseCase);
            Assert.Null(model.Results.GetLatestResult().GetBYResults(true));
            Assert.Contains("1990", model.Errors.Cast<AceError>().Single().Message);
        }
    }
}
