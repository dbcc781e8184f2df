using System.Collections.Generic;
using System.Linq;
using TPDomain;
using TrueViewerDomain;
using TrueViewerLib;
using Xunit;

namespace Program.Tests.TruePlanning
{
    /// <summary>
    /// The stand-in's input view as TrueViewer's findings (TP2016_2) read it: the column that
    /// they head as the start date is the cost objects' start date, and every input keeps its own
    /// header.
    /// </summary>
    public class FindingsLayoutTests
    {
        [Fact]
        public void FindingsKeepEachInputUnderItsOwnHeader()
        {
            string dir = TPDataTests.TempDir();
            TPDataTests.MakeProject(TPUtility.TP2016SR1Name, dir);

            ExcelData findings = new TP2016_2().GenerateFindingsFile(new List<DirFileElement> { new DirFileElement { Path = dir, FileName = "Radar", Extension = ".tpprj" } });

            List<string> headers = Enumerable.Range(0, findings.ColCnt).Select(c => (string)findings.GetCell(0, c)).ToList();
            Assert.Equal("Start Date (Date;;Input)", headers[7]);
            int array = Enumerable.Range(1, findings.RowCnt - 1).Single(r => (string)findings.GetCell(r, 2) == "Array");
            Assert.Equal("1", findings.GetCell(array, headers.IndexOf("Integration Complexity (Number;;Input)")).ToString());
        }
    }
}
