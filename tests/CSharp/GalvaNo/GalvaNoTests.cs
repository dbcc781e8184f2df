/*
 * Runs MasterControl inside a shown Form and checks its start, search, open and update pages
 * against data the static constructor writes once. That constructor points the version's
 * AppDataPath and the client's three template folders at a temp folder. It writes two local
 * templates and one unreadable zip, and puts one template plus an index of three entries into the
 * bucket folder. Host builds the control, wires the callback that appends each message to
 * Messages, and sets drive, state, product and starting page before showing the form. Pump spins
 * the message loop until a condition holds or 20 seconds pass.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using global::GalvaNo;
using Ionic.Zip;
using Microsoft.Win32;
using Xunit;

namespace Program.Tests.GalvaNo
{
    /// <summary>
    /// GalvaNo's MasterControl as its host runs it: the client's settings in the registry, template
    /// files on disk, the cloud templates and update list on the S3 stand-in, the control in a
    /// shown window, and the messages it sends back caught by the host's callback.
    /// </summary>
    [Collection("TruePlanning registry")]
    public class GalvaNoTests
    {
        /// <summary>
        /// These fields are static, so all tests in the class share one folder tree and the
        /// templates the static constructor writes into it.
        /// </summary>
        private static readonly string Folder = Path.Combine(Path.GetTempPath(), "galvano-" + Guid.NewGuid().ToString("N"));
        private static readonly string Featured = Path.Combine(Folder, "Featured");
        private static readonly string Personal = Path.Combine(Folder, "Personal");
        private static readonly string Downloads = Path.Combine(Folder, "Downloads");
        /// <summary>
        /// Assigned in the static constructor, once the version is read from the assembly file.
        /// </summary>
        private static readonly string ClientKey;
        /// <summary>
        /// Every message the control sends the host lands here; Host clears the list, so each test
        /// sees only its own messages.
        /// </summary>
        private static readonly List<string> Messages = new List<string>();
        /// <summary>
        /// Kept in a static field so the delegate stays reachable for as long as the control holds
        /// the function pointer made from it; a collected delegate would leave that pointer
        /// invalid.
        /// </summary>
        private static readonly DotNetMessage.MessageBackCallback Callback = (message, param, path) => Messages.Add(message + " " + path);

        static GalvaNoTests()
        {
            // Files written into the returned folder are what the cloud drive later lists and
            // downloads.
            string bucket = S3StandIn.Bucket("ustemplates");
            Directory.CreateDirectory(Featured);
            Directory.CreateDirectory(Personal);
            Directory.CreateDirectory(Downloads);

            // The key name takes the assembly's file version parts, and the index's current entry
            // uses the full file version, so that entry counts as made for this program.
            FileVersionInfo version = FileVersionInfo.GetVersionInfo(typeof(MasterControl).Assembly.Location);
            string truePlanningKey = @"Software\TorsaNo\TruePlanning_" + version.FileMajorPart + "_" + version.FileMinorPart;
            ClientKey = truePlanningKey + @"\Client\TruePlanner";
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(truePlanningKey))
                key.SetValue("AppDataPath", Folder);
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(ClientKey))
            {
                key.SetValue("InstalledTemplatesPath", Featured);
                key.SetValue("UserTemplatesPath", Personal);
                key.SetValue("WebTemplatesPath", Downloads);
                // An empty value means no template starts pinned; the pinning test expects each
                // pinned title written as "Title;".
                key.SetValue("PinnedTemplates", "");
            }

            MakeTemplate(Path.Combine(Featured, "Fighter Aircraft.tpprt"), "Fighter Aircraft", "Aircraft", "fighter;jet", 2);
            MakeTemplate(Path.Combine(Personal, "Radar Upgrade.tpprt"), "Radar Upgrade", "Electronics", "radar", 1);
            using (ZipFile zip = new ZipFile())
            {
                zip.AddEntry("content.xml", "<Project/>");
                // A zip without the docProps parts, which the start page is expected to skip and
                // log.
                zip.Save(Path.Combine(Personal, "Broken.tpprt"));
            }

            // The two categories are separated by a semicolon, so the UAV also counts under
            // Aircraft.
            MakeTemplate(Path.Combine(bucket, "Small UAV.tpprt"), "Small UAV", "Unmanned Air Vehicles;Aircraft", "uav;drone", 1);
            // The search reads this index when it exists; the test that moves it away covers
            // reading the drive's templates instead.
            File.WriteAllText(Path.Combine(bucket, "templatesIndexFile.xml"),
                "<Templates>" +
                Index("Small UAV", "Unmanned Air Vehicles;Aircraft", "uav;drone", version.FileVersion) +
                // Listed but not on the drive.
                Index("Ground Vehicle", "Surface Vehicles", "truck", "16.0.0.0") +
                // For a later version of the program than this one.
                Index("Future Frigate", "Ships and Maritime;Aircraft", "ship", "99.0.0.0") +
                "</Templates>");
        }

        private static string Index(string name, string category, string keywords, string appVersion)
        {
            // Values go into the XML unescaped, so names must not contain markup characters such
            // as < or &.
            return "<Template><Name>" + name + "</Name><Category>" + category + "</Category><Keywords>" + keywords +
                "</Keywords><Version>1</Version><AppVersion>" + appVersion + "</AppVersion></Template>";
        }

        private static void MakeTemplate(string path, string title, string category, string keywords, int revision)
        {
            using (ZipFile zip = new ZipFile())
            {
                // core.xml supplies title, creator, category, keywords and revision; the
                // start-page test expects them back as Title, Author, Category, Keywords and
                // Version.
                zip.AddEntry("docProps/core.xml",
                    "<cp:coreProperties xmlns:cp=\"http://schemas.openxmlformats.org/package/2006/metadata/core-properties\" " +
                    "xmlns:dc=\"http://purl.org/dc/elements/1.1/\"><dc:title>" + title + "</dc:title><dc:creator>A. Author</dc:creator>" +
                    "<cp:category>" + category + "</cp:category><cp:keywords>" + keywords + "</cp:keywords>" +
                    "<cp:revision>" + revision + "</cp:revision></cp:coreProperties>");
                // The manager value is padded with spaces, and the start-page test expects it back
                // trimmed.
                zip.AddEntry("docProps/app.xml",
                    "<Properties xmlns=\"http://schemas.openxmlformats.org/officeDocument/2006/extended-properties\">" +
                    "<Manager> M. Manager </Manager><Company>Example Co</Company></Properties>");
                zip.Save(path);
            }
        }

        /// <summary>
        /// The host's part: the control in a shown window, given its drive, state, product and a
        /// starting page.
        /// </summary>
        private static Form Host(string startingControl, string projectState = "False;False;False;;;False")
        {
            // Clearing first drops messages left over from a previous form.
            Messages.Clear();
            MasterControl control = new MasterControl();
            Form form = new Form() { Width = 1000, Height = 700 };
            form.Controls.Add(control);
            // SetAdapterDllPtr takes a raw function pointer, so the managed callback is marshalled
            // into one.
            control.SetAdapterDllPtr(Marshal.GetFunctionPointerForDelegate(Callback));
            control.SetResourceDllPtr(new IntPtr(1));
            control.SetCloudDrive("Amazon");
            // Six semicolon-separated fields: the default is three False flags, two empty fields
            // and a last False, while the escape test passes True flags and a project path.
            control.SetProjectState(projectState);
            control.SetProductName("TruePlanning");
            control.SetProductVersion("16,2,0,0");
            control.SetStartingControl(startingControl);
            // Showing the form and pumping events once lets the control create its handles and
            // build the starting page before any assert runs.
            form.Show();
            Application.DoEvents();
            return form;
        }

        private static MasterControl MasterOf(Form form)
        {
            // The control is the form's only child, added in Host.
            return (MasterControl)form.Controls[0];
        }

        /// <summary>
        /// Walks the control tree in pre-order, yielding each child and then everything under it;
        /// the parent itself is never yielded.
        /// </summary>
        private static IEnumerable<T> Find<T>(Control parent) where T : Control
        {
            foreach (Control child in parent.Controls)
            {
                if (child is T)
                    yield return (T)child;
                foreach (T found in Find<T>(child))
                    yield return found;
            }
        }

        private static List<string> Shown(Control parent)
        {
            // Titles come in control-tree order; the pinning test compares them in that order.
            return Find<TemplateSummaryControl>(parent).Select(c => c.Template.Title).ToList();
        }

        /// <summary>
        /// Opens the search page of the File page's New item and waits for its load.
        /// </summary>
        private static SearchControl Search(Form form, Selection selection)
        {
            MasterControl control = MasterOf(form);
            // The New page must be switched to first; the search control exists only after the
            // second switch.
            control.SwitchControls(typeof(FileMasterControl), Globals.FILECONTROL_TYPE.NEW);
            control.GetFileMasterControl().GetNewMasterControl().SwitchControls(selection);
            SearchControl search = Find<SearchControl>(form).Single();
            bool loaded = false;
            // RunWorkerCompleted is raised on the UI thread, which Pump keeps serving through
            // DoEvents, so loaded flips inside the loop.
            search.BackgroundWorker.RunWorkerCompleted += (sender, e) => loaded = true;
            Pump(() => loaded);
            return search;
        }

        private static void Pump(Func<bool> done)
        {
            Stopwatch watch = Stopwatch.StartNew();
            // The 20-second cap keeps a load that never ends from hanging the run; the caller's
            // asserts then fail instead.
            while (!done() && watch.ElapsedMilliseconds < 20000)
            {
                Application.DoEvents();
                // The short sleep keeps the loop from spinning a full core between DoEvents calls.
                Thread.Sleep(10);
            }
        }

        private static void DoubleClick(TemplateSummaryControl control)
        {
            // OnDoubleClick is protected, so reflection calls it to raise DoubleClick as a user's
            // double click would.
            typeof(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(control, new object[] { EventArgs.Empty });
        }

        [Fact]
        public void StartPageShowsTheTemplatesReadFromTheirFiles()
        {
            using (Form form = Host("StartMasterControl"))
            {
                // Globals holds the template lists that were filled while the host showed the
                // start page.
                Template fighter = Globals.FeaturedTemplates.Single(t => t.Name == "Fighter Aircraft");
                // Entry 0 is the blank project, which comes from no file.
                Assert.Equal(Globals.TEMPLATE_TYPE.BLANK, Globals.FeaturedTemplates[0].Type);
                Assert.Equal(Globals.TEMPLATE_TYPE.USERCREATE, fighter.Type);
                // The file carries no description, so Description is expected to be
                // Globals.DefaultDescription.
                Assert.Equal(new object[] { "Aircraft", "fighter;jet", 2, "A. Author", "M. Manager", "Example Co", Globals.DefaultDescription },
                    new object[] { fighter.Category, fighter.Keywords, fighter.Version, fighter.Author, fighter.Manager, fighter.Company, fighter.Description });
                Assert.Equal(new[] { "Radar Upgrade" }, Globals.PersonalTemplates.Select(t => t.Title));

                // The blank project first, then by last use and title; personal folders count as featured too.
                Assert.Equal("Blank Project", Shown(form)[0]);
                // The two file templates are sorted here because their order depends on last use.
                Assert.Equal(new[] { "Fighter Aircraft", "Radar Upgrade" }, Shown(form).Skip(1).OrderBy(t => t));
                Assert.Contains("Aircraft", Find<Button>(form).Select(b => b.Text));

                // A file that isn't a template is left out, and the reason logged.
                Assert.Contains("Broken.tpprt", File.ReadAllText(Path.Combine(Folder, "templates.log")));
            }
        }

        [Fact]
        public void SearchFindsLocalAndCloudTemplatesByCategoryAndKeyword()
        {
            using (Form form = Host("FileMasterControl"))
            {
                SearchControl search = Search(form, new Selection("Aircraft", ""));
                // Future Frigate also lists Aircraft but is expected absent, being for version 99;
                // the UAV matches through its second category.
                Assert.Equal(new[] { "Fighter Aircraft", "Small UAV" }, Shown(search).OrderBy(t => t));

                DataGridView categories = search.GetCategoryDataGridView();
                Dictionary<string, int> counts = categories.Rows.Cast<DataGridViewRow>().ToDictionary(r => r.Cells["Name"].Value.ToString(), r => (int)r.Cells["Count"].Value);
                // Aircraft counts 2, the fighter and the UAV, so the frigate is left out of the
                // counts too, while Ground Vehicle, listed but missing from the drive, still
                // counts under Surface Vehicles.
                Assert.Equal(4, counts["All Categories"]);
                Assert.Equal(2, counts["Aircraft"]);
                Assert.Equal(1, counts["Surface Vehicles"]);

                // Keyword matching ignores case: DRONE finds the keyword drone.
                search = Search(form, new Selection("All Categories", "DRONE"));
                Assert.Equal(new[] { "Small UAV" }, Shown(search));

                search = Search(form, new Selection("All Categories", "no such template"));
                Assert.Empty(Shown(search));
                Assert.Contains("couldn't find", Find<RichTextBox>(search).Single().Text);
            }
        }

        [Fact]
        public void WithoutAnIndexTheSearchReadsTheDrivesTemplatesAndTheirMetadata()
        {
            // Moving the index away makes the search read the drive's objects; finally puts it
            // back so the shared data holds for the other tests.
            string index = Path.Combine(S3StandIn.Bucket("ustemplates"), "templatesIndexFile.xml");
            string saved = index + ".saved";
            File.Move(index, saved);
            try
            {
                using (Form form = Host("FileMasterControl"))
                {
                    string file = Path.Combine(Folder, "Weather Satellite.tpprt");
                    MakeTemplate(file, "Weather Satellite", "Space", "", 1);
                    // Here the title and categories come from the upload's metadata, not from a
                    // local file's properties.
                    AldaVio.Cloud.UploadFile upload = new AldaVio.Cloud.UploadFile() { Key = "Weather Satellite.tpprt", Path = file };
                    upload.MetaData.Add(Globals.CloudDrive.MetaDataDefinition.Title, "Weather Satellite");
                    upload.MetaData.Add(Globals.CloudDrive.MetaDataDefinition.Category, "Satellites;Space");
                    Assert.True(Globals.CloudDrive.UploadFile(upload));

                    SearchControl search = Search(form, new Selection("Satellites", ""));
                    TemplateSummaryControl found = Find<TemplateSummaryControl>(search).Single();
                    Assert.Equal("Weather Satellite", found.Template.Title);
                    // Value holds the drive key, and the DOWNLOADED type marks the template as one
                    // to fetch before use.
                    Assert.Equal("Weather Satellite.tpprt", found.Template.Value);
                    Assert.Equal(Globals.TEMPLATE_TYPE.DOWNLOADED, found.Template.Type);
                    // Deleted while the form is still open, so later searches don't find it on the
                    // drive.
                    Assert.True(Globals.CloudDrive.DeleteFile("Weather Satellite.tpprt"));
                }
            }
            finally
            {
                File.Move(saved, index);
            }
        }

        [Fact]
        public void StoppingALoadEndsItAsCancelled()
        {
            AbortableBackgroundWorker worker = new AbortableBackgroundWorker();
            ManualResetEvent started = new ManualResetEvent(false);
            RunWorkerCompletedEventArgs completed = null;
            // DoWork sleeps 30 seconds, longer than Pump's 20-second cap, so only Abort can end it
            // in time.
            worker.DoWork += (sender, e) => { started.Set(); Thread.Sleep(30000); };
            worker.RunWorkerCompleted += (sender, e) => completed = e;

            worker.RunWorkerAsync();
            // Abort is called only once DoWork is running, so the test stops a running load rather
            // than one not yet started.
            Assert.True(started.WaitOne(5000));
            worker.Abort();
            Pump(() => completed != null);

            Assert.True(completed.Cancelled);
            Assert.False(worker.IsBusy);
        }

        [Fact]
        public void PinningKeepsTheTemplateInTheRegistryAndPutsItFirst()
        {
            using (Form form = Host("StartMasterControl"))
            {
                // Each summary control holds one button, its pin.
                Button pin = Find<Button>(Find<TemplateSummaryControl>(form).Single(c => c.Template.Title == "Radar Upgrade")).Single();
                pin.PerformClick();
                // A pinned template goes straight after the blank project, ahead of the unpinned
                // ones.
                Assert.Equal(new[] { "Blank Project", "Radar Upgrade", "Fighter Aircraft" }, Shown(form));
                Assert.Equal("Radar Upgrade;", Registry.CurrentUser.OpenSubKey(ClientKey).GetValue("PinnedTemplates"));

                // The button is looked up again after the first click; clicking the same
                // template's pin a second time unpins it and empties the value.
                pin = Find<Button>(Find<TemplateSummaryControl>(form).Single(c => c.Template.Title == "Radar Upgrade")).Single();
                pin.PerformClick();
                Assert.Equal("", Registry.CurrentUser.OpenSubKey(ClientKey).GetValue("PinnedTemplates"));
            }
        }

        [Fact]
        public void ChoosingATemplateTellsTheHostWhichFileToOpen()
        {
            using (Form form = Host("FileMasterControl"))
            {
                SearchControl search = Search(form, new Selection("All Categories", ""));

                // A cloud template is first downloaded into the WebTemplatesPath folder, and the
                // host gets USEDOWNLOADED with that local path.
                DoubleClick(Find<TemplateSummaryControl>(search).Single(c => c.Template.Title == "Small UAV"));
                string downloaded = Path.Combine(Downloads, "Small UAV.tpprt");
                Assert.Equal(new[] { DotNetMessage.DOTNETMESSAGE_NEW_USEDOWNLOADED + " " + downloaded }, Messages);
                Assert.True(File.Exists(downloaded));

                Messages.Clear();
                DoubleClick(Find<TemplateSummaryControl>(search).Single(c => c.Template.Title == "Fighter Aircraft"));
                // A local template is not copied; the host gets USELOCAL with the file's own path.
                Assert.Equal(new[] { DotNetMessage.DOTNETMESSAGE_NEW_USELOCAL + " " + Path.Combine(Featured, "Fighter Aircraft.tpprt") }, Messages);

                // A listed template missing from the drive: the host hears nothing, the page says so.
                Messages.Clear();
                Label noInternet = Find<Label>(search).Single(l => l.Name == "labelNoInternet");
                DoubleClick(Find<TemplateSummaryControl>(search).Single(c => c.Template.Title == "Ground Vehicle"));
                Assert.Empty(Messages);
                Assert.True(noInternet.Visible);
            }
        }

        [Fact]
        public void EscapeGoesBackToTheStartPageOrCancelsToTheHost()
        {
            using (Form form = Host("FileMasterControl"))
            {
                MasterControl control = MasterOf(form);
                Search(form, new Selection("Aircraft", ""));
                // The first Escape leaves the search for the start page without telling the host;
                // the second, on the start page, sends CANCEL with an empty path.
                control.EscKeyPressed();
                Assert.Single(Find<StartMasterControl>(form));
                Assert.Empty(Messages);

                control.EscKeyPressed();
                Assert.Equal(new[] { DotNetMessage.DOTNETMESSAGE_CANCEL + " " }, Messages);
            }
            // Opened from the client's File menu, Escape on the New page returns to the client.
            using (Form form = Host("FileMasterControl", "True;True;False;/p/a.tpprj;;True"))
            {
                Search(form, new Selection("Aircraft", ""));
                MasterOf(form).EscKeyPressed();
                Assert.Equal(new[] { DotNetMessage.DOTNETMESSAGE_CANCEL + " " }, Messages);
            }
        }

        [Fact]
        public void PagesLeftForAnotherAreReleased()
        {
            using (Form form = Host("FileMasterControl"))
            {
                SearchControl search = Search(form, new Selection("Aircraft", ""));
                // Going home replaces the search page, which is expected to be disposed; searching
                // again disposes the start page in turn.
                Find<Button>(search).Single(b => b.Name == "buttonHome").PerformClick();
                StartControl start = Find<StartControl>(form).Single();
                Assert.True(search.IsDisposed);

                Search(form, new Selection("Aircraft", ""));
                Assert.True(start.IsDisposed);
            }
        }

        [Fact]
        public void OpenPageListsTheRecentProjectsAndConnectionsAndHandsTheChosenOneBack()
        {
            // The version key is the part of ClientKey before \Client.
            string truePlanningKey = ClientKey.Substring(0, ClientKey.IndexOf(@"\Client"));
            string recentKey = ClientKey + @"\Workspace\MRU_List\Recent_Projects";
            string cost = Path.Combine(Folder, "Bids", "Cost Study.tpprj");
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(recentKey))
            {
                // Recent projects are read from the numbered File values, and the list shows each
                // one without its folder or extension.
                key.SetValue("File1", Path.Combine(Folder, "Radar.tpprj"));
                key.SetValue("File2", cost);
            }
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(truePlanningKey + @"\Connections\A"))
                key.SetValue("ConnectionName", "Estimates Server");
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(truePlanningKey + @"\Connections\B"))
                key.SetValue("ConnectionName", "");
            try
            {
                using (Form form = Host("FileMasterControl"))
                {
                    ListView list = Find<ListView>(form).Single();
                    Assert.Equal(new[] { "Cost Study", "Radar" }, list.Items.Cast<ListViewItem>().Select(i => i.Text).OrderBy(t => t));
                    list.Items.Cast<ListViewItem>().Single(i => i.Text == "Cost Study").Selected = true;
                    MasterOf(form).EnterKeyPressed();
                    // The OPEN message joins the full path, the place name, the folder and the
                    // file name with Globals.PlaceSeparator.
                    Assert.Equal(new[] { DotNetMessage.DOTNETMESSAGE_OPEN + " " + cost + Globals.PlaceSeparator + "Computer" + Globals.PlaceSeparator + Path.Combine(Folder, "Bids") + Globals.PlaceSeparator + "Cost Study.tpprj" }, Messages);

                    // The database place lists the named connections.
                    Messages.Clear();
                    Find<Button>(form).Single(b => b.Text == "Database").PerformClick();
                    Assert.Equal(new[] { "Estimates Server" }, list.Items.Cast<ListViewItem>().Select(i => i.Text));
                    list.Items[0].Selected = true;
                    MasterOf(form).EnterKeyPressed();
                    // For a database connection the message carries only the connection's name.
                    Assert.Equal(new[] { DotNetMessage.DOTNETMESSAGE_OPEN + " Estimates Server" }, Messages);
                }
            }
            finally
            {
                // Removed in finally so the recent list and connections don't appear on other
                // tests' Open pages.
                Registry.CurrentUser.DeleteSubKeyTree(recentKey, false);
                Registry.CurrentUser.DeleteSubKeyTree(truePlanningKey + @"\Connections", false);
            }
        }

        [Fact]
        public void SearchButtonsHaveTheirImage()
        {
            using (Form form = Host("StartMasterControl"))
            {
                // Both pages have a button named buttonSearch, and each one is checked for an
                // image.
                Button start = Find<Button>(Find<StartControl>(form).Single()).Single(b => b.Name == "buttonSearch");
                Button search = Find<Button>(Search(form, new Selection("Aircraft", ""))).Single(b => b.Name == "buttonSearch");
                Assert.NotNull(start.Image);
                Assert.NotNull(search.Image);
            }
        }

        [Fact]
        public void CheckForUpdatesNamesTheNewerUpdateAndRelease()
        {
            string list = Path.Combine(S3StandIn.Bucket("ustemplates"), "UpdateAndReleaseInfo.txt");
            using (Form form = Host("StartMasterControl"))
            {
                CheckForUpdatesEngine engine = new CheckForUpdatesEngine(Globals.CloudDrive);

                // Each line holds version, bitness, kind, a date and a link, separated by
                // semicolons.
                File.WriteAllText(list,
                    "16,2,1,0;64;Update;2026-11-02;https://download.example/\n" +
                    "16,2,0,9;64;Update;2026-10-02;https://download.example/\n" +
                    "16,2,3,0;32;Update;2026-11-03;https://download.example/\n" +
                    "17,0,0,0;64;Full Build;2026-12-01;https://contact.example/\n");
                string messages = engine.GetVersionUpdateMessages("TruePlanning", "16,2,0,0", false);
                // From 16,2,0,0 the newest 64-bit update, 16,2,1,0, is named first, and the Full
                // Build line becomes a New Release; 16,2,3,0, the only 32-bit line, is not named
                // although it is newer.
                Assert.StartsWith("New Update: TruePlanning (16,2,1,0) ( 64 bit )", messages);
                Assert.Contains("New Release: TruePlanning (17,0,0,0) ( 64 bit )", messages);
                Assert.DoesNotContain("16,2,3,0", messages);
                // At 17,0,0,0 no line is newer, so the up-to-date text is all that comes back.
                Assert.Equal("Your application is up to date.", engine.GetVersionUpdateMessages("TruePlanning", "17,0,0,0", false));

                File.WriteAllText(list, "16,2,1,0;64;Patch;someday;https://download.example/\n");
                // A line with an unknown kind and a date that isn't a date turns the whole result
                // into the invalid-information message.
                Assert.StartsWith("Invalid update information:", engine.GetVersionUpdateMessages("TruePlanning", "16,2,0,0", false));

                File.Delete(list);
                // With the list file deleted, the engine reports that it couldn't fetch the file.
                Assert.Equal("Can not get the update information file on the cloud.", engine.GetVersionUpdateMessages("TruePlanning", "16,2,0,0", false));
            }
        }
    }
}
