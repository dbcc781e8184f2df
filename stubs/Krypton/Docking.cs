// Stand-in for Krypton's navigator, workspace and docking (ComponentFactory.Krypton.Navigator, .Workspace, .Docking):
// pages shown as tabs, a workspace of one cell filling its area, and a docking manager that places pages in
// dockspaces along the edges of the managed control or in the workspace, shows and hides them, and saves and loads
// that layout as XML in the file named:
//   <KryptonDocking><Global>custom global data</Global><Page UniqueName Visible Location Size>custom page data</Page>...</KryptonDocking>
// where Location is "Workspace" or the edge (Top, Bottom, Left, Right) of the page's dockspace.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using ComponentFactory.Krypton.Navigator;
using ComponentFactory.Krypton.Workspace;

namespace ComponentFactory.Krypton.Navigator
{
    public enum CloseButtonAction { None, RemovePage, RemovePageAndDispose, HidePage }

    /// <summary>A page of a navigator, workspace or dockspace. Visible reports what was last set, whether or not it is on screen.</summary>
    public class KryptonPage : Panel, ISupportInitialize
    {
        private bool _lastVisibleSet = true;
        public KryptonPage() { Dock = DockStyle.Fill; }
        public string TextTitle { get; set; }
        public string TextDescription { get; set; }
        public string UniqueName { get; set; }
        public string ToolTipTitle { get; set; }
        public int Flags { get; set; }
        public Size AutoHiddenSlideSize { get; set; }
        public bool LastVisibleSet { get { return _lastVisibleSet; } set { _lastVisibleSet = value; } }

        public new bool Visible
        {
            get { return _lastVisibleSet; }
            set
            {
                bool changed = _lastVisibleSet != value;
                _lastVisibleSet = value;
                base.Visible = value;
                if (changed && !IsHandleCreated) OnVisibleChanged(EventArgs.Empty);
            }
        }

        public override string Text
        {
            get { return base.Text; }
            set { base.Text = value; var tab = Parent as TabPage; if (tab != null) tab.Text = value; }
        }

        public void BeginInit() { }
        public void EndInit() { }
    }

    public class NavigatorButtons
    {
        public CloseButtonAction CloseButtonAction { get; set; }
    }

    /// <summary>Shows its visible pages as tabs.</summary>
    public class KryptonNavigator : Panel, ISupportInitialize
    {
        internal readonly TabControl Tabs = new TabControl { Dock = DockStyle.Fill };
        private readonly List<KryptonPage> _pages = new List<KryptonPage>();

        public KryptonNavigator()
        {
            Controls.Add(Tabs);
            Button = new NavigatorButtons();
            Tabs.SelectedIndexChanged += (s, e) => { if (SelectedPageChanged != null) SelectedPageChanged(this, EventArgs.Empty); };
        }

        public event EventHandler SelectedPageChanged;
        public NavigatorButtons Button { get; private set; }
        /// <summary>
        /// Pages is a read-only view here, and pages go in through AddPage, unlike Krypton, where
        /// pages are added to and removed from this collection itself.
        /// </summary>
        public IList<KryptonPage> Pages { get { return _pages.AsReadOnly(); } }
        public string UniqueName { get; set; }

        public KryptonPage SelectedPage
        {
            get { return Tabs.SelectedTab == null ? null : Tabs.SelectedTab.Controls.OfType<KryptonPage>().FirstOrDefault(); }
            set { if (value != null && value.Parent is TabPage && Tabs.TabPages.Contains((TabPage)value.Parent)) Tabs.SelectedTab = (TabPage)value.Parent; }
        }

        public void AddPage(KryptonPage page)
        {
            _pages.Add(page);
            if (page.Visible) ShowPage(page);
        }

        public void RemovePage(KryptonPage page)
        {
            HidePage(page);
            _pages.Remove(page);
        }

        internal void ShowPage(KryptonPage page)
        {
            if (page.Parent is TabPage && Tabs.TabPages.Contains((TabPage)page.Parent)) return;
            var tab = new TabPage(page.Text);
            tab.Controls.Add(page);
            int index = _pages.Where(p => p != page && p.Parent is TabPage && Tabs.TabPages.Contains((TabPage)p.Parent)).Count(p => _pages.IndexOf(p) < _pages.IndexOf(page));
            Tabs.TabPages.Insert(index, tab);
        }

        internal void HidePage(KryptonPage page)
        {
            var tab = page.Parent as TabPage;
            if (tab == null || !Tabs.TabPages.Contains(tab)) return;
            tab.Controls.Remove(page);
            Tabs.TabPages.Remove(tab);
            tab.Dispose();
        }

        internal bool HasVisiblePages { get { return Tabs.TabPages.Count > 0; } }

        public void BeginInit() { }
        public void EndInit() { }
    }
}

namespace ComponentFactory.Krypton.Workspace
{
    [Flags]
    public enum CompactFlags { None = 0, RemoveEmptyCells = 1, RemoveEmptySequences = 2, PromoteLeafs = 4, AtLeastOneVisibleCell = 8, All = 15 }

    public class KryptonWorkspaceCell : KryptonNavigator { }

    public class KryptonWorkspaceSequence
    {
        public string UniqueName { get; set; }
        public Control WorkspaceControl { get; set; }
    }

    public class WorkspaceCellEventArgs : EventArgs
    {
        public WorkspaceCellEventArgs(KryptonWorkspaceCell cell) { Cell = cell; }
        public KryptonWorkspaceCell Cell { get; private set; }
    }

    public class ActivePageChangedEventArgs : EventArgs
    {
        public ActivePageChangedEventArgs(KryptonPage oldPage, KryptonPage newPage) { OldPage = oldPage; NewPage = newPage; }
        public KryptonPage OldPage { get; private set; }
        public KryptonPage NewPage { get; private set; }
    }
}

namespace ComponentFactory.Krypton.Docking
{
    public enum DockingEdge { Top, Bottom, Left, Right }

    /// <summary>The workspace of a docking manager: one cell of tabs filling the area.</summary>
    public class KryptonDockableWorkspace : Panel, ISupportInitialize
    {
        private KryptonWorkspaceCell _cell;
        private KryptonPage _active;

        public KryptonDockableWorkspace() { Root = new KryptonWorkspaceSequence(); }
        public event EventHandler<WorkspaceCellEventArgs> WorkspaceCellAdding;
        public event EventHandler<ActivePageChangedEventArgs> ActivePageChanged;
        public bool AutoHiddenHost { get; set; }
        public CompactFlags CompactFlags { get; set; }
        public KryptonWorkspaceSequence Root { get; private set; }
        /// <summary>
        /// CompactFlags, AutoHiddenHost and ShowMaximizeButton are only stored in this stub. In
        /// Krypton, setting ShowMaximizeButton shows a maximize button on workspace cells, which
        /// never appears here.
        /// </summary>
        public bool ShowMaximizeButton { get; set; }
        public KryptonPage ActivePage { get { return _active; } }

        /// <summary>
        /// This stub only ever has one cell, made on first use. Krypton's workspace can split into
        /// many cells and sequences.
        /// </summary>
        internal KryptonWorkspaceCell Cell
        {
            get
            {
                if (_cell != null) return _cell;
                _cell = new KryptonWorkspaceCell { Dock = DockStyle.Fill };
                if (WorkspaceCellAdding != null) WorkspaceCellAdding(this, new WorkspaceCellEventArgs(_cell));
                _cell.SelectedPageChanged += (s, e) => SetActive(_cell.SelectedPage);
                Controls.Add(_cell);
                return _cell;
            }
        }

        private void SetActive(KryptonPage page)
        {
            if (page == _active) return;
            var old = _active;
            _active = page;
            if (ActivePageChanged != null) ActivePageChanged(this, new ActivePageChangedEventArgs(old, page));
        }

        /// <summary>The cell that holds the page of that unique name, or null.</summary>
        public KryptonWorkspaceCell CellForUniqueName(string uniqueName)
        {
            return _cell != null && _cell.Pages.Any(p => p.UniqueName == uniqueName) ? _cell : null;
        }

        internal void AddPage(KryptonPage page)
        {
            Cell.AddPage(page);
            if (_active == null) SetActive(Cell.SelectedPage);
        }

        public void BeginInit() { }
        public void EndInit() { }
    }

    public class KryptonDockingWorkspace
    {
        internal KryptonDockingWorkspace(KryptonDockableWorkspace workspace) { Workspace = workspace; }
        public KryptonDockableWorkspace Workspace { get; private set; }
    }

    /// <summary>A strip of tabs along one edge of the managed control, with a splitter to resize it.</summary>
    public class KryptonDockingDockspace
    {
        internal readonly KryptonNavigator Navigator = new KryptonNavigator();
        internal readonly Splitter Splitter = new Splitter();
        internal KryptonDockingDockspace(DockingEdge edge) { Edge = edge; }
        public DockingEdge Edge { get; private set; }
        internal int Size
        {
            get { return Edge == DockingEdge.Top || Edge == DockingEdge.Bottom ? Navigator.Height : Navigator.Width; }
            set { if (Edge == DockingEdge.Top || Edge == DockingEdge.Bottom) Navigator.Height = value; else Navigator.Width = value; }
        }
        internal void UpdateVisibility() { Navigator.Visible = Splitter.Visible = Navigator.HasVisiblePages; }
    }

    public class DockGlobalSavingEventArgs : EventArgs
    {
        public DockGlobalSavingEventArgs(XmlWriter writer) { XmlWriter = writer; }
        public XmlWriter XmlWriter { get; private set; }
    }

    public class DockGlobalLoadingEventArgs : EventArgs
    {
        public DockGlobalLoadingEventArgs(XmlReader reader) { XmlReader = reader; }
        public XmlReader XmlReader { get; private set; }
    }

    public class DockPageSavingEventArgs : EventArgs
    {
        public DockPageSavingEventArgs(KryptonPage page, XmlWriter writer) { Page = page; XmlWriter = writer; }
        public KryptonPage Page { get; private set; }
        public XmlWriter XmlWriter { get; private set; }
    }

    public class DockPageLoadingEventArgs : EventArgs
    {
        public DockPageLoadingEventArgs(KryptonPage page, XmlReader reader) { Page = page; XmlReader = reader; }
        public KryptonPage Page { get; private set; }
        public XmlReader XmlReader { get; private set; }
    }

    /// <summary>Places pages in the workspace or in dockspaces along the managed control's edges, shows and hides
    /// them by unique name, and saves and loads where each page is.</summary>
    public class KryptonDockingManager : Component
    {
        private readonly List<KryptonPage> _pages = new List<KryptonPage>();
        private readonly Dictionary<KryptonPage, KryptonDockingDockspace> _dockOf = new Dictionary<KryptonPage, KryptonDockingDockspace>();
        private readonly List<KryptonDockingDockspace> _dockspaces = new List<KryptonDockingDockspace>();
        private KryptonDockingWorkspace _workspace;
        private Control _control;

        public KryptonDockingManager() { }
        public KryptonDockingManager(IContainer container) { container.Add(this); }

        public event EventHandler<DockGlobalSavingEventArgs> GlobalSaving;
        public event EventHandler<DockGlobalLoadingEventArgs> GlobalLoading;
        public event EventHandler<DockPageSavingEventArgs> PageSaving;
        public event EventHandler<DockPageLoadingEventArgs> PageLoading;

        public KryptonPage[] Pages { get { return _pages.ToArray(); } }

        public KryptonDockingWorkspace ManageWorkspace(KryptonDockableWorkspace workspace) { return _workspace = new KryptonDockingWorkspace(workspace); }
        public void ManageControl(Control control, KryptonDockingWorkspace workspace) { _control = control; _workspace = workspace; }
        /// <summary>
        /// This does nothing in this stub, so pages can never float. In Krypton, this call lets
        /// pages float in windows owned by the form.
        /// </summary>
        public void ManageFloating(Form form) { }

        /// <summary>
        /// The path argument is ignored here, unlike Krypton, which uses it to find the docking
        /// element that gets the dockspace. This stub always docks into the control given to
        /// ManageControl.
        /// </summary>
        public KryptonDockingDockspace AddDockspace(string path, DockingEdge edge, KryptonPage[] pages)
        {
            var dockspace = new KryptonDockingDockspace(edge);
            var dock = edge == DockingEdge.Top ? DockStyle.Top : edge == DockingEdge.Bottom ? DockStyle.Bottom : edge == DockingEdge.Left ? DockStyle.Left : DockStyle.Right;
            dockspace.Navigator.Dock = dockspace.Splitter.Dock = dock;
            dockspace.Size = edge == DockingEdge.Top || edge == DockingEdge.Bottom ? 160 : 320;
            _dockspaces.Add(dockspace);
            foreach (var page in pages) { _pages.Add(page); _dockOf[page] = dockspace; dockspace.Navigator.AddPage(page); }
            // Docked controls lay out in reverse order of adding: the splitter goes in first so it sits inside the strip.
            _control.Controls.Add(dockspace.Splitter);
            _control.Controls.Add(dockspace.Navigator);
            _control.Controls.SetChildIndex(dockspace.Splitter, 0);
            _control.Controls.SetChildIndex(dockspace.Navigator, 1);
            if (_workspace != null) _workspace.Workspace.BringToFront();
            dockspace.UpdateVisibility();
            return dockspace;
        }

        /// <summary>
        /// The path is ignored here as well, and pages always go into the single cell of the
        /// managed workspace.
        /// </summary>
        public void AddToWorkspace(string path, KryptonPage[] pages)
        {
            foreach (var page in pages) { _pages.Add(page); _workspace.Workspace.AddPage(page); }
        }

        private KryptonPage Find(string uniqueName) { return _pages.FirstOrDefault(p => p.UniqueName == uniqueName); }

        public void ShowPage(string uniqueName) { SetVisible(Find(uniqueName), true); }
        public void HidePage(string uniqueName) { SetVisible(Find(uniqueName), false); }

        private void SetVisible(KryptonPage page, bool visible)
        {
            if (page == null) return;
            page.Visible = visible;
            KryptonDockingDockspace dockspace;
            KryptonNavigator navigator = _dockOf.TryGetValue(page, out dockspace) ? dockspace.Navigator : (KryptonNavigator)_workspace.Workspace.Cell;
            if (visible) navigator.ShowPage(page); else navigator.HidePage(page);
            if (dockspace != null) dockspace.UpdateVisibility();
        }

        /// <summary>Moves a page into the workspace or the dockspace at an edge, making that dockspace if there is none.</summary>
        private void Move(KryptonPage page, string location)
        {
            KryptonDockingDockspace current;
            _dockOf.TryGetValue(page, out current);
            string now = current == null ? "Workspace" : current.Edge.ToString();
            if (now == location) return;
            if (current != null) { current.Navigator.RemovePage(page); current.UpdateVisibility(); _dockOf.Remove(page); }
            else _workspace.Workspace.Cell.RemovePage(page);
            if (location == "Workspace") { _workspace.Workspace.AddPage(page); return; }
            var edge = (DockingEdge)Enum.Parse(typeof(DockingEdge), location);
            var target = _dockspaces.FirstOrDefault(d => d.Edge == edge);
            if (target == null) { _pages.Remove(page); AddDockspace("Control", edge, new[] { page }); return; }
            _dockOf[page] = target;
            target.Navigator.AddPage(page);
            target.UpdateVisibility();
        }

        public void SaveConfigToFile(string fileName)
        {
            using (var writer = XmlWriter.Create(fileName, new XmlWriterSettings { Indent = true }))
            {
                writer.WriteStartElement("KryptonDocking");
                writer.WriteStartElement("Global");
                if (GlobalSaving != null) GlobalSaving(this, new DockGlobalSavingEventArgs(writer));
                writer.WriteEndElement();
                foreach (var page in _pages)
                {
                    KryptonDockingDockspace dockspace;
                    bool docked = _dockOf.TryGetValue(page, out dockspace);
                    writer.WriteStartElement("Page");
                    writer.WriteAttributeString("UniqueName", page.UniqueName);
                    writer.WriteAttributeString("Visible", page.Visible.ToString());
                    writer.WriteAttributeString("Location", docked ? dockspace.Edge.ToString() : "Workspace");
                    if (docked) writer.WriteAttributeString("Size", dockspace.Size.ToString());
                    if (PageSaving != null) PageSaving(this, new DockPageSavingEventArgs(page, writer));
                    writer.WriteEndElement();
                }
                writer.WriteEndElement();
            }
        }

        /// <summary>Places, sizes and shows or hides each page the file names; pages it does not name stay as they are.</summary>
        public void LoadConfigFromFile(string fileName)
        {
            var doc = new XmlDocument();
            doc.Load(fileName);
            var global = doc.DocumentElement.SelectSingleNode("Global");
            if (global != null && GlobalLoading != null) GlobalLoading(this, new DockGlobalLoadingEventArgs(Fragment(global)));
            foreach (XmlElement element in doc.DocumentElement.SelectNodes("Page"))
            {
                var page = Find(element.GetAttribute("UniqueName"));
                if (page == null) continue;
                if (element.HasAttribute("Location")) Move(page, element.GetAttribute("Location"));
                KryptonDockingDockspace dockspace;
                if (element.HasAttribute("Size") && _dockOf.TryGetValue(page, out dockspace)) dockspace.Size = int.Parse(element.GetAttribute("Size"));
                if (element.HasAttribute("Visible")) SetVisible(page, bool.Parse(element.GetAttribute("Visible")));
                if (PageLoading != null) PageLoading(this, new DockPageLoadingEventArgs(page, Fragment(element)));
            }
        }

        /// <summary>A reader over the custom data inside an element, as the saving handlers wrote it.</summary>
        private static XmlReader Fragment(XmlNode node)
        {
            return XmlReader.Create(new StringReader(node.InnerXml), new XmlReaderSettings { ConformanceLevel = ConformanceLevel.Fragment });
        }
    }
}
