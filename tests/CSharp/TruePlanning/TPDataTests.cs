using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using TPDomain;
using Xunit;

namespace Program.Tests.TruePlanning
{
    /// <summary>
    /// ITPData jobs through TPDataFactory, run against the TruePlanning stand-in (the 14.2 and 16.1
    /// implementations make the application with "new Application()", which reaches it).
    /// </summary>
    public class TPDataTests
    {
        static ITPData Data(string version)
        {
            TPDataFactory.Setup(TPDataFactory.DataFactoryType.Prod);
            return TPDataFactory.GetTPData(version);
        }

        /// <summary>
        /// Makes a project through CreateProject and CreateSysFolderAndChildrenInTP (an assembly
        /// with a hardware and a software component) and exports it to a .tpprj file.
        /// </summary>
        internal static string MakeProject(string version, string dir)
        {
            ITPData data = Data(version);
            var proj = new TPProject
            {
                Name = "Radar", Country = "United States", Escalation = "United States Escalation Table (2014)",
                StartDate = new DateTime(2016, 1, 1), EndDate = new DateTime(2016, 12, 31), FiscalYear = "10",
                OutputYear = new DateTime(2016, 1, 1), EconBaseYear = new DateTime(2016, 1, 1), IsApplyEscalation = true,
            };
            data.CreateProject(ref proj);
            var list = new TPCostObjectList();
            string[][] rows = { new[] { "0", "System Folder", "Radar" }, new[] { "1", "Assembly", "Array" },
                new[] { "2", "Hardware Component", "Antenna" }, new[] { "2", "Software Component", "Tracker" } };
            for (int i = 0; i < rows.Length; i++)
                list.coList.Add(new TPCostObjectListElement { Order = i, Indent = int.Parse(rows[i][0]), CODefName = rows[i][1], COCustName = rows[i][2] });
            list.AssignParentness();
            var root = new TPCostObjectNode(list.coList[0], null);
            root.BuildTree(list, false);
            TPCostObjectBase sysFolder = root;
            data.CreateSysFolderAndChildrenInTP(ref sysFolder);
            data.ExportProject("Radar.tpprj", dir);
            return Path.Combine(dir, "Radar.tpprj");
        }

        internal static string TempDir()
        {
            string dir = Path.Combine(Path.GetTempPath(), "tp-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        [Theory]
        [InlineData(TPUtility.TP2016SR1Name)]
        [InlineData(TPUtility.TP2014SR2Name)]
        public void CreatedProjectOpensCalculatesAndGivesItsCostObjectTree(string version)
        {
            string file = MakeProject(version, TempDir());

            ITPData data = Data(version);
            data.LoadAndCalcProjectFromFile(file);
            TPProject proj = data.GetProjectData();
            Assert.Equal("Radar", proj.Name);
            Assert.Equal("United States", proj.Country);

            TPCostObjectNode root = new TPProject().GetNodesFromProject(data);
            Assert.Equal("Radar", root.COCustName);
            var array = (TPCostObjectNode)root.GetChildren().Single();
            Assert.Equal(new[] { "Antenna", "Tracker" }, array.GetChildren().Select(c => c.COCustName));
        }
    }
}
