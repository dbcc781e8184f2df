using System;
using System.Data;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using SpreadsheetGear;
using TrueBOE;
using TrueBOE.Model;
using Xunit;

namespace Program.Tests.TrueBOE
{
    public class TrueBOETests
    {
        private readonly TrueBOEProject _project = new TrueBOEProject();
        private readonly ReportDataSource _dataSource = new ReportDataSource();
        private readonly ReportConfiguration _configuration = new ReportConfiguration();
        private readonly DataEngine _engine;

        public TrueBOETests()
        {
            var saved = new UserConfiguration { SelectMappingName = "M1" };
            _project.BOEConfiguration = JsonConvert.SerializeObject(saved);
            _engine = _project.Engine(_dataSource, _configuration);
        }

        /// <summary>Open as DataSourceView and MainWindow run it: open, choose the mapping, load.</summary>
        private void Open()
        {
            Tuple<string, string> opened = _engine.OpenProject("Estimate.tpprj");
            Assert.Equal("P1", opened.Item1);
            Assert.Equal(new[] { "M1" }, _engine.GetMappingNames(opened.Item1));
            _configuration.SelectMappingName = "M1";
            _engine.FillCER(_configuration.SelectMappingName);
            _engine.CreateReportData();
            _engine.FillReportData();
        }

        [Fact]
        public void OpenLoadsTheReportDataIntoRateMainMappingAndActivitySheets()
        {
            Open();

            Assert.Equal("M1", _project.Features["MappingName"]);
            IWorksheets sheets = _dataSource.Workbook.Worksheets;
            Assert.NotNull(sheets["Direct Rates"]);
            Assert.NotNull(sheets["Burden Rates"]);
            Assert.NotNull(sheets["Mapping_M1"]);
            Assert.NotNull(sheets["A1"]);
            IWorksheet main = sheets["Main Data"];
            // Jan labor: 10 h at 100 = 1000 direct, fringe 300, overhead 650, overtime 195: 2145, G&A 214.5.
            int total = _dataSource.MainDataColumnAddressDict[NameDefinition.TotalCost].Index;
            Assert.Equal(2359.5, Convert.ToDouble(main.Cells[1, total].Value), 6);
            // Jan material: 500 with a burden of 20 % = 600, G&A 60.
            Assert.Equal(660.0, Convert.ToDouble(main.Cells[3, total].Value), 6);
            Assert.Equal(2359.5 * 3 + 660, _dataSource.ActivityIdToRowIndexesDict["A1"].TotalCost, 6);
        }

        [Fact]
        public void CERSelectionPerWBSActivityTakesTheCostObjectsOfItsResources()
        {
            var saved = new UserConfiguration { SelectMappingName = "M1" };
            saved.Options.WBSActRes = true;
            _project.BOEConfiguration = JsonConvert.SerializeObject(saved);

            Open();

            DataTable perActivity = _dataSource.CERDataSet.Tables[NameDefinition.CERSelectionForCostObjectsJalvelinTableName];
            DataRow row = Assert.Single(perActivity.AsEnumerable());
            Assert.Equal("1.1", row[NameDefinition.MappingItemID]);
            Assert.Equal("1.1", row[NameDefinition.CostObjectID]);
        }
    }
}
