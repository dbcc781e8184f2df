using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Threading;
using Ionic.Zip;
using TrueViewerLib;
using TrueViewerViewModels;
using TrueViewerViewModels.Interfaces;
using Xunit;

namespace Program.Tests.TrueViewer
{
    /// <summary>
    /// TPProject unpacks into one fixed temporary folder and the database is one static file, so
    /// these tests run one at a time.
    /// </summary>
    [CollectionDefinition("TrueViewer")]
    public class TrueViewerCollection
    {
    }

    /// <summary>
    /// The program's window as MainViewModel sees it: it keeps what it is told.
    /// </summary>
    public class RecordingGui : IGuiEngine
    {
        public readonly List<string> Displayed = new List<string>();
        public readonly List<string> Logged = new List<string>();
        public readonly ManualResetEventSlim Done = new ManualResetEventSlim();
        public string CompleteMsg;
        public DataTable Stats;
        public List<string> OpenedFiles;
        public List<List<int>> Highlights;

        public void DisplayMsg(string msg) { lock (Displayed) Displayed.Add(msg); }
        public void LogMsg(string msg) { lock (Logged) Logged.Add(msg); }
        public void SetStatusMsg(string msg) { }
        public void SetTaskComplete(bool complete, string msg) { CompleteMsg = msg; Done.Set(); }
        public void LaunchFileStats(DataTable stats) { Stats = stats; }
        public void OpenProject(List<string> files, List<List<int>> highlightRows) { OpenedFiles = files; Highlights = highlightRows; }

        /// <summary>
        /// Waits for the background task to end, and readies for the next one.
        /// </summary>
        public void WaitForTask()
        {
            Assert.True(Done.Wait(TimeSpan.FromSeconds(60)), "the background task did not end");
            Done.Reset();
        }
    }

    /// <summary>
    /// A fresh database and folder for each test, and project files made in it.
    /// </summary>
    public abstract class TrueViewerTestBase : IDisposable
    {
        protected readonly string Dir = Path.Combine(Path.GetTempPath(), "tv-" + Guid.NewGuid().ToString("N"));
        protected readonly RecordingGui Gui = new RecordingGui();
        protected readonly MainViewModel Vm;

        protected TrueViewerTestBase()
        {
            Directory.CreateDirectory(Dir);
            SLDatabase.DatabaseFile = Path.Combine(Dir, "test.sqlite");
            Vm = new MainViewModel(Gui);
        }

        /// <summary>
        /// A project file as the project reader takes it: a zip holding XmlProject.xml.
        /// </summary>
        protected string MakeProjectFile(string relativePath, string costObjectsXml, string version = "16,2,3044,973")
        {
            string path = Path.Combine(Dir, relativePath);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            using (ZipFile zip = new ZipFile())
            {
                zip.AddEntry("XmlProject.xml", "<Root><Project ProductVersionNum=\"" + version + "\"><CustomName>Rover</CustomName>" + costObjectsXml + "</Project></Root>");
                zip.Save(path);
            }
            return path;
        }

        protected const string RoverCostObjects =
            "<CostObject><DefinitionName>Assembly</DefinitionName><Name>Chassis</Name>" +
            "  <CostObject><DefinitionName>Hardware</DefinitionName><Name>Wheel</Name><Notes>spare tyre</Notes></CostObject>" +
            "  <CostObject><DefinitionName>Hardware</DefinitionName><Name>Axle</Name></CostObject>" +
            "</CostObject>";

        public void Dispose()
        {
            try { Directory.Delete(Dir, true); } catch (IOException) { }
        }
    }
}
