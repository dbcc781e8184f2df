/*
 * Drives MainViewModel through the RecordingGui set up by TrueViewerTestBase, so each test gets a
 * fresh SQLite file and temp folder and reads its results from what the view model told the
 * window. Imports run as background tasks, so each import or bulk import is followed by
 * WaitForTask before the database is searched, counted, dumped or cleared. Together the tests
 * cover the licence check, single and bulk import, searching by note text, opening a hit, the
 * per-version file statistics, and dumping and clearing the database.
 */
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using TrueViewerViewModels;
using Xunit;

namespace Program.Tests.TrueViewer
{
    [Collection("TrueViewer")]
    public class MainViewModelTests : TrueViewerTestBase
    {
        [Fact]
        public void LicenceIsRefusedAndTheUserIsTold()
        {
            // No licence is present under test, so the check fails and the refusal reaches the
            // user through DisplayMsg.
            Assert.False(Vm.IsLicensed());
            Assert.Contains(Gui.Displayed, m => m.Contains("License not found"));
        }

        [Fact]
        public void ImportedFileIsFoundByItsNotesAndOpensWithTheHitsHighlighted()
        {
            string file = MakeProjectFile("rover.tpprj", RoverCostObjects);
            Vm.SingleImport(file);
            Gui.WaitForTask();

            List<bool> buttons = new List<bool>();
            Vm.EnableFileGenButtonsEvent += (s, e) => buttons.Add(e.Enabled);
            // The query matches Wheel's note "spare tyre" even though its letter case differs.
            List<ProjectSelectionListItemViewModel> found = Vm.SearchForFiles("spare TYRE");
            ProjectSelectionListItemViewModel item = Assert.Single(found);
            Assert.Equal("rover", item.ProjectName);
            // Version is the first two parts of ProductVersionNum followed by a word for the
            // extension: .tpprj gives Project here, and .tpprt gives Template in the bulk test.
            Assert.Equal("16,2 Project ", item.Version);
            item.IsChecked = true;
            // Across the search and the check, the event reports one disabled state and then one
            // enabled state.
            Assert.Equal(new[] { false, true }, buttons);

            Vm.FileSelectedInListBox("rover");
            Assert.Equal(new[] { Dir + "\\rover.tpprj" }, Gui.OpenedFiles);
            // Row 2 is Wheel, because the element list puts the project's own name first, then
            // Chassis, then Wheel.
            Assert.Equal(new[] { 2 }, Gui.Highlights.Single());

            Assert.Empty(Vm.SearchForFiles("gearbox"));
        }

        [Fact]
        public void BulkImportWalksSubfoldersSkipsBadFilesAndCountsByVersion()
        {
            MakeProjectFile("a.tpprj", RoverCostObjects);
            MakeProjectFile(Path.Combine("sub", "b.tpprt"), RoverCostObjects);
            MakeProjectFile(Path.Combine("sub", "old.tpprj"), RoverCostObjects, "16,1,1,1");
            File.WriteAllText(Path.Combine(Dir, "broken.tpprj"), "not a zip");
            File.WriteAllText(Path.Combine(Dir, "notes.txt"), "Wheel");

            Vm.BulkImport(Dir);
            Gui.WaitForTask();
            Assert.Equal("Bulk Import Complete", Gui.CompleteMsg);
            Assert.Contains(Gui.Logged, m => m.StartsWith("Failed to parse: " + Path.Combine(Dir, "broken.tpprj")));

            Vm.FileDataDisplay();
            // Rows come out sorted by version and then by extension, with an All row totalling
            // three. broken.tpprj and notes.txt add nothing, and the 16,1,1,1 file counts under
            // 16,1.
            Assert.Equal(new[] { "16,1;.tpprj;1", "16,2;.tpprj;1", "16,2;.tpprt;1", "All;All;3" },
                Gui.Stats.Rows.Cast<DataRow>().Select(r => r["Version"] + ";" + r["Extension"] + ";" + r["Count"]));
            Assert.Equal(new[] { "16,2 Template" }, Vm.SearchForFiles("wheel").Where(i => i.ProjectName == "b").Select(i => i.Version));
        }

        [Fact]
        public void BulkImportOfAMissingFolderIsReportedAsNotFound()
        {
            string missing = Path.Combine(Dir, "no such folder");
            Vm.BulkImport(missing);
            Gui.WaitForTask();
            Assert.Contains(missing + " was not found", Gui.CompleteMsg);
        }

        [Fact]
        public void DatabaseIsDumpedToAFileAndCleared()
        {
            Vm.SingleImport(MakeProjectFile("rover.tpprj", RoverCostObjects));
            Gui.WaitForTask();

            string dump = Path.Combine(Dir, "dump.txt");
            Vm.DumpDatabase(dump);
            string[] lines = File.ReadAllLines(dump);
            Assert.Equal("rover;" + Dir + ";.tpprj;16,2", lines[0]);
            // The first dump line describes the project, element lines are tab-indented, and the
            // note keeps the leading space the reader gives it.
            Assert.Equal("\t2;3;Wheel;Hardware; spare tyre", lines[3]);

            Vm.ClearDatabase();
            Assert.Empty(Vm.SearchForFiles("wheel"));
            Vm.FileDataDisplay();
            // After clearing, the statistics still hold a single row, with a count of 0.
            Assert.Equal("0", Assert.Single(Gui.Stats.Rows.Cast<DataRow>())["Count"]);
        }
    }
}
