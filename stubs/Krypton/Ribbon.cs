// Stand-in for Krypton's ribbon (ComponentFactory.Krypton.Ribbon): a real strip along the top of the form, with an
// application button menu, quick-access buttons and one tab per ribbon tab holding its groups; each ribbon item is
// a WinForms control whose clicks raise the item's events.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using ComponentFactory.Krypton.Toolkit;

namespace ComponentFactory.Krypton.Ribbon
{
    public enum GroupButtonType { Push, Check, DropDown, Split }
    public enum GroupItemSize { Small, Medium, Large }

    public abstract class KryptonRibbonGroupItem : Component
    {
        /// <summary>The WinForms control that shows the item on the strip.</summary>
        internal abstract Control Control { get; }
        private bool _visible = true;
        /// <summary>What was last set, whether or not the strip is on screen.</summary>
        public bool Visible { get { return _visible; } set { _visible = value; Control.Visible = value; } }
        public bool Enabled { get { return Control.Enabled; } set { Control.Enabled = value; } }
        /// <summary>
        /// KeyTip is only stored. This stub never shows key tips, unlike Krypton, which shows them
        /// when the Alt key is pressed.
        /// </summary>
        public string KeyTip { get; set; }
        public object Tag { get; set; }
    }

    public abstract class KryptonRibbonGroupContainer : KryptonRibbonGroupItem
    {
        private readonly FlowLayoutPanel _panel = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, AutoSize = true, WrapContents = true, Margin = new Padding(0) };
        internal override Control Control { get { return _panel; } }
        protected KryptonRibbonGroupContainer() { Items = new KryptonRibbonGroupItemCollection(_panel); }
        public KryptonRibbonGroupItemCollection Items { get; private set; }
        public GroupItemSize MaximumSize { get; set; }
        public GroupItemSize MinimumSize { get; set; }
    }

    /// <summary>Items laid out in up to three lines, wrapping into further columns.</summary>
    public class KryptonRibbonGroupLines : KryptonRibbonGroupContainer
    {
        public KryptonRibbonGroupLines() { Control.MaximumSize = new Size(0, 72); }
    }

    public class KryptonRibbonGroupTriple : KryptonRibbonGroupLines { }

    public class KryptonRibbonGroupItemCollection : List<KryptonRibbonGroupItem>
    {
        private readonly Control _host;
        internal KryptonRibbonGroupItemCollection(Control host) { _host = host; }
        public new void Add(KryptonRibbonGroupItem item) { base.Add(item); _host.Controls.Add(item.Control); }
        public new void AddRange(IEnumerable<KryptonRibbonGroupItem> items) { foreach (var item in items) Add(item); }
    }

    public class KryptonRibbonGroupButton : KryptonRibbonGroupItem
    {
        private readonly CheckBox _button = new CheckBox { Appearance = Appearance.Button, AutoCheck = false, AutoSize = true, TextImageRelation = TextImageRelation.ImageBeforeText, Margin = new Padding(1) };
        private string _line1 = "";
        private Image _large, _small;

        public KryptonRibbonGroupButton() { _button.Click += OnClick; }
        internal override Control Control { get { return _button; } }
        public event EventHandler Click;
        public GroupButtonType ButtonType { get; set; }
        public KryptonContextMenu KryptonContextMenu { get; set; }
        public ContextMenuStrip ContextMenuStrip { get; set; }
        public string TextLine1 { get { return _line1; } set { _line1 = value ?? ""; _button.Text = _line1.Trim(); } }
        /// <summary>
        /// ImageLarge is only stored, and the button always shows ImageSmall. Krypton shows the
        /// large image when the button is drawn large.
        /// </summary>
        public Image ImageLarge { get { return _large; } set { _large = value; } }
        public Image ImageSmall { get { return _small; } set { _small = value; _button.Image = value; } }
        /// <summary>
        /// ToolTipTitle and ToolTipBody are only stored, so no tooltip appears, unlike Krypton.
        /// </summary>
        public string ToolTipTitle { get; set; }
        public string ToolTipBody { get; set; }
        public bool Checked { get { return _button.Checked; } set { _button.Checked = value; } }

        /// <summary>A drop-down button opens its menu; a check button toggles; any other raises Click (a split button also opens its menu).</summary>
        public void PerformClick() { OnClick(this, EventArgs.Empty); }

        private void OnClick(object sender, EventArgs e)
        {
            if (ButtonType == GroupButtonType.Check) Checked = !Checked;
            if (ButtonType != GroupButtonType.DropDown && Click != null) Click(this, e);
            if (ButtonType == GroupButtonType.DropDown || ButtonType == GroupButtonType.Split)
            {
                var strip = KryptonContextMenu != null ? KryptonContextMenu.ToContextMenuStrip() : ContextMenuStrip;
                if (strip != null && _button.IsHandleCreated) strip.Show(_button, new Point(0, _button.Height));
            }
        }
    }

    public class KryptonRibbonGroupRadioButton : KryptonRibbonGroupItem
    {
        private readonly RadioButton _radio = new RadioButton { AutoSize = true, AutoCheck = false, Margin = new Padding(1) };
        public KryptonRibbonGroupRadioButton() { _radio.Click += (s, e) => PerformClick(); }
        internal override Control Control { get { return _radio; } }
        public event EventHandler Click;
        public event EventHandler CheckedChanged;
        public string TextLine1 { get { return _radio.Text; } set { _radio.Text = value; } }
        public bool Checked
        {
            get { return _radio.Checked; }
            set { if (_radio.Checked == value) return; _radio.Checked = value; if (CheckedChanged != null) CheckedChanged(this, EventArgs.Empty); }
        }

        /// <summary>Checks this button, clears the others of its container and raises Click.</summary>
        public void PerformClick()
        {
            if (_radio.Parent != null)
                foreach (var other in _radio.Parent.Controls.OfType<RadioButton>().Where(r => r != _radio)) other.Checked = false;
            Checked = true;
            if (Click != null) Click(this, EventArgs.Empty);
        }
    }

    public class KryptonRibbonGroupComboBox : KryptonRibbonGroupItem
    {
        private readonly ComboBox _combo = new ComboBox { Width = 120, Margin = new Padding(1) };
        public KryptonRibbonGroupComboBox() { _combo.SelectedIndexChanged += (s, e) => { if (SelectedIndexChanged != null) SelectedIndexChanged(this, e); }; }
        internal override Control Control { get { return _combo; } }
        public event EventHandler SelectedIndexChanged;
        public ComboBox.ObjectCollection Items { get { return _combo.Items; } }
        public ComboBoxStyle DropDownStyle { get { return _combo.DropDownStyle; } set { _combo.DropDownStyle = value; } }
        public int DropDownWidth { get { return _combo.DropDownWidth; } set { _combo.DropDownWidth = value; } }
        public bool FormattingEnabled { get { return _combo.FormattingEnabled; } set { _combo.FormattingEnabled = value; } }
        public int ItemHeight { get { return _combo.ItemHeight; } set { _combo.ItemHeight = value; } }
        public Size MaximumSize { get { return _combo.MaximumSize; } set { _combo.MaximumSize = value; } }
        public Size MinimumSize { get { return _combo.MinimumSize; } set { _combo.MinimumSize = value; if (value.Width > _combo.Width) _combo.Width = value.Width; } }
        public int SelectedIndex { get { return _combo.SelectedIndex; } set { _combo.SelectedIndex = value; } }
        public object SelectedItem { get { return _combo.SelectedItem; } set { _combo.SelectedItem = value; } }
        public string Text { get { return _combo.Text; } set { _combo.Text = value; } }
    }

    public class KryptonRibbonGroupSeparator : KryptonRibbonGroupContainer
    {
        private readonly Label _line = new Label { Width = 2, Height = 60, BorderStyle = BorderStyle.Fixed3D, Margin = new Padding(3) };
        internal override Control Control { get { return _line; } }
    }

    public class KryptonRibbonGroupContainerCollection : List<KryptonRibbonGroupContainer>
    {
        private readonly Control _host;
        internal KryptonRibbonGroupContainerCollection(Control host) { _host = host; }
        public new void Add(KryptonRibbonGroupContainer item) { base.Add(item); _host.Controls.Add(item.Control); }
        public new void AddRange(IEnumerable<KryptonRibbonGroupContainer> items) { foreach (var item in items) Add(item); }
    }

    /// <summary>A titled box on a ribbon tab holding the group's containers side by side.</summary>
    public class KryptonRibbonGroup : Component
    {
        internal readonly GroupBox Box = new GroupBox { AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink, Margin = new Padding(2), Padding = new Padding(2) };
        private readonly FlowLayoutPanel _flow = new FlowLayoutPanel { Dock = DockStyle.Fill, AutoSize = true, WrapContents = false };
        public KryptonRibbonGroup() { Box.Controls.Add(_flow); Items = new KryptonRibbonGroupContainerCollection(_flow); }
        /// <summary>
        /// No launcher button is drawn here, so DialogBoxLauncherClick fires only through
        /// PerformDialogBoxLauncherClick. Krypton can show a clickable launcher in the group's
        /// caption.
        /// </summary>
        public event EventHandler DialogBoxLauncherClick;
        public KryptonRibbonGroupContainerCollection Items { get; private set; }
        public string TextLine1 { get { return Box.Text; } set { Box.Text = value; } }
        public Image Image { get; set; }
        public string KeyTipDialogLauncher { get; set; }
        public string KeyTipGroup { get; set; }
        public int MinimumWidth { get { return Box.MinimumSize.Width; } set { Box.MinimumSize = new Size(value, 0); } }
        private bool _visible = true;
        public bool Visible { get { return _visible; } set { _visible = value; Box.Visible = value; } }
        public void PerformDialogBoxLauncherClick() { if (DialogBoxLauncherClick != null) DialogBoxLauncherClick(this, EventArgs.Empty); }
    }

    public class KryptonRibbonGroupCollection : List<KryptonRibbonGroup>
    {
        private readonly Control _host;
        internal KryptonRibbonGroupCollection(Control host) { _host = host; }
        public new void Add(KryptonRibbonGroup group) { base.Add(group); _host.Controls.Add(group.Box); }
        public new void AddRange(IEnumerable<KryptonRibbonGroup> groups) { foreach (var group in groups) Add(group); }
    }

    public class KryptonRibbonTab : Component
    {
        internal readonly TabPage Page = new TabPage();
        private readonly FlowLayoutPanel _flow = new FlowLayoutPanel { Dock = DockStyle.Fill, WrapContents = false, AutoScroll = true };
        public KryptonRibbonTab() { Page.Controls.Add(_flow); Groups = new KryptonRibbonGroupCollection(_flow); }
        public KryptonRibbonGroupCollection Groups { get; private set; }
        public string Text { get { return Page.Text; } set { Page.Text = value; } }
        public string KeyTip { get; set; }
        /// <summary>
        /// Visible is only stored here, and the tab page stays on the strip when it is false.
        /// Krypton hides the tab.
        /// </summary>
        public bool Visible { get; set; } = true;
    }

    public class KryptonRibbonTabCollection : List<KryptonRibbonTab>
    {
        private readonly TabControl _tabs;
        internal KryptonRibbonTabCollection(TabControl tabs) { _tabs = tabs; }
        public new void Add(KryptonRibbonTab tab) { base.Add(tab); _tabs.TabPages.Add(tab.Page); }
        public new void AddRange(IEnumerable<KryptonRibbonTab> tabs) { foreach (var tab in tabs) Add(tab); }
    }

    public class KryptonRibbonRecentDoc : Component
    {
        public string Text { get; set; }
        public string ExtraText { get; set; }
        public Image Image { get; set; }
        public object Tag { get; set; }
        public event EventHandler Click;
        public void PerformClick() { if (Click != null) Click(this, EventArgs.Empty); }
    }

    public class KryptonRibbonQATButton : Component
    {
        internal readonly Button Button = new Button { Width = 24, Height = 22, FlatStyle = FlatStyle.Flat, Margin = new Padding(1) };
        public KryptonRibbonQATButton() { Button.Click += (s, e) => PerformClick(); }
        public event EventHandler Click;
        public Image Image { get { return Button.Image; } set { Button.Image = value; } }
        public string Text { get; set; }
        public string ToolTipTitle { get; set; }
        public string ToolTipBody { get; set; }
        public bool Enabled { get { return Button.Enabled; } set { Button.Enabled = value; } }
        private bool _visible = true;
        public bool Visible { get { return _visible; } set { _visible = value; Button.Visible = value; } }
        public void PerformClick() { if (Click != null) Click(this, EventArgs.Empty); }
    }

    public class KryptonRibbonQATButtonCollection : List<Component>
    {
        private readonly Control _host;
        internal KryptonRibbonQATButtonCollection(Control host) { _host = host; }
        public new void Add(Component button) { base.Add(button); var qat = button as KryptonRibbonQATButton; if (qat != null) _host.Controls.Add(qat.Button); }
        public new void AddRange(IEnumerable<Component> buttons) { foreach (var button in buttons) Add(button); }
    }

    /// <summary>The application button's menu: its items, then the recent documents.</summary>
    public class RibbonAppButton
    {
        internal RibbonAppButton() { AppButtonMenuItems = new KryptonContextMenuCollection(); AppButtonRecentDocs = new List<KryptonRibbonRecentDoc>(); AppButtonText = "File"; }
        public KryptonContextMenuCollection AppButtonMenuItems { get; private set; }
        public List<KryptonRibbonRecentDoc> AppButtonRecentDocs { get; private set; }
        public Size AppButtonMinRecentSize { get; set; }
        public string AppButtonText { get; set; }
    }

    public class KryptonRibbon : UserControl, ISupportInitialize
    {
        private readonly TabControl _tabs = new TabControl { Dock = DockStyle.Fill };
        private readonly FlowLayoutPanel _top = new FlowLayoutPanel { Dock = DockStyle.Top, Height = 26, WrapContents = false };
        private readonly Button _appButton = new Button { Text = "File", Width = 60, Height = 22, Margin = new Padding(1) };

        public KryptonRibbon()
        {
            Dock = DockStyle.Top;
            Height = 156;
            _top.Controls.Add(_appButton);
            Controls.Add(_tabs);
            Controls.Add(_top);
            RibbonAppButton = new RibbonAppButton();
            RibbonTabs = new KryptonRibbonTabCollection(_tabs);
            QATButtons = new KryptonRibbonQATButtonCollection(_top);
            _appButton.Click += (s, e) => ShowAppButtonMenu();
        }

        public event CancelEventHandler AppButtonMenuOpening;
        public RibbonAppButton RibbonAppButton { get; private set; }
        public KryptonRibbonTabCollection RibbonTabs { get; private set; }
        public KryptonRibbonQATButtonCollection QATButtons { get; private set; }
        public bool InDesignHelperMode { get; set; }
        /// <summary>
        /// SelectedContext and PaletteMode are only stored, so neither contextual tabs nor palette
        /// changes take effect, unlike Krypton.
        /// </summary>
        public string SelectedContext { get; set; }
        public PaletteMode PaletteMode { get; set; }

        public KryptonRibbonTab SelectedTab
        {
            get { return RibbonTabs.FirstOrDefault(t => t.Page == _tabs.SelectedTab); }
            set { if (value != null) _tabs.SelectedTab = value.Page; }
        }

        /// <summary>Raises AppButtonMenuOpening and, unless cancelled, opens the menu of items and recent documents.</summary>
        public ContextMenuStrip ShowAppButtonMenu()
        {
            var args = new CancelEventArgs();
            if (AppButtonMenuOpening != null) AppButtonMenuOpening(this, args);
            if (args.Cancel) return null;
            _appButton.Text = RibbonAppButton.AppButtonText;
            var menu = new KryptonContextMenu();
            menu.Items.AddRange(RibbonAppButton.AppButtonMenuItems);
            var strip = menu.ToContextMenuStrip();
            if (RibbonAppButton.AppButtonRecentDocs.Count > 0) strip.Items.Add(new ToolStripSeparator());
            foreach (var doc in RibbonAppButton.AppButtonRecentDocs)
            {
                var recent = doc;
                strip.Items.Add(new ToolStripMenuItem(doc.Text, doc.Image, (s, e) => recent.PerformClick()));
            }
            if (_appButton.IsHandleCreated) strip.Show(_appButton, new Point(0, _appButton.Height));
            return strip;
        }

        public void BeginInit() { }
        public void EndInit() { _appButton.Text = RibbonAppButton.AppButtonText; }
    }
}
