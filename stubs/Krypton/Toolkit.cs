// Stand-in for Krypton's toolkit (ComponentFactory.Krypton.Toolkit): each control derives from the WinForms control it
// looks like; palette, style and state members are plain properties; context menus open as WinForms menus.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace ComponentFactory.Krypton.Toolkit
{
    public enum PaletteMode
    {
        Global, ProfessionalSystem, ProfessionalOffice2003, Office2007Blue, Office2007Silver, Office2007Black,
        Office2010Blue, Office2010Silver, Office2010Black, SparkleBlue, SparkleOrange, SparklePurple, Custom
    }
    public enum PaletteModeManager { ProfessionalSystem, Office2010Blue, Custom }
    public enum LabelStyle { NormalControl, TitleControl }
    public enum DataGridViewStyle { List, Sheet, Custom1 }
    public enum PaletteButtonSpecStyle { Generic, ArrowLeft, ArrowRight, ArrowUp, ArrowDown, Close }
    public enum PaletteRelativeEdgeAlign { Inherit, Near, Far }
    public enum VisualOrientation { Top, Bottom, Left, Right }

    /// <summary>A text style; setting its font restyles the text it belongs to.</summary>
    public class PaletteContentText
    {
        private readonly Action<Font> _apply;
        private Font _font;
        internal PaletteContentText(Action<Font> apply) { _apply = apply; }
        public Font Font { get { return _font; } set { _font = value; if (value != null) _apply(value); } }
    }

    public class PaletteContent
    {
        internal PaletteContent(Action<Font> apply) { ShortText = new PaletteContentText(apply); }
        public PaletteContentText ShortText { get; private set; }
    }

    public class PaletteHeader
    {
        internal PaletteHeader(Action<Font> apply) { Content = new PaletteContent(apply); }
        public PaletteContent Content { get; private set; }
    }

    /// <summary>The look of a control in one state: its text and, for header groups, its header.</summary>
    public class PaletteState
    {
        internal PaletteState(Action<Font> text, Action<Font> header)
        {
            ShortText = new PaletteContentText(text);
            HeaderPrimary = new PaletteHeader(header);
        }
        public PaletteContentText ShortText { get; private set; }
        public PaletteHeader HeaderPrimary { get; private set; }
    }

    /// <summary>The text, heading and image a control shows, passed on to the control.</summary>
    public class ContentValues
    {
        private readonly Control _owner;
        private Image _image;
        internal ContentValues(Control owner) { _owner = owner; }
        public string Text { get { return _owner.Text; } set { _owner.Text = value; } }
        public string Heading { get { return _owner.Text; } set { _owner.Text = value; } }
        /// <summary>
        /// ExtraText and Description are only stored here and never drawn, unlike Krypton, where a
        /// control's ExtraText shows beside its Text.
        /// </summary>
        public string ExtraText { get; set; }
        public string Description { get; set; }
        public Image Image
        {
            get { return _image; }
            set { _image = value; var button = _owner as ButtonBase; if (button != null) button.Image = value; }
        }
    }

    public class KryptonPalette : Component
    {
        public KryptonPalette() { }
        public KryptonPalette(IContainer container) { container.Add(this); }
        /// <summary>
        /// BasePaletteMode is only stored here and changes nothing, unlike Krypton, where it sets
        /// the palette's base look.
        /// </summary>
        public PaletteMode BasePaletteMode { get; set; }
    }

    public class KryptonManager : Component
    {
        public KryptonManager() { }
        public KryptonManager(IContainer container) { container.Add(this); }
        /// <summary>
        /// GlobalPalette and GlobalPaletteMode are only stored here. In Krypton they restyle every
        /// Krypton control that follows the global palette.
        /// </summary>
        public KryptonPalette GlobalPalette { get; set; }
        public PaletteModeManager GlobalPaletteMode { get; set; }
    }

    public class KryptonForm : Form
    {
        /// <summary>
        /// PaletteMode is only stored here, so the form keeps the plain WinForms look. A Krypton
        /// form draws its frame with the chosen palette.
        /// </summary>
        public PaletteMode PaletteMode { get; set; }
    }

    public class KryptonLabel : Label
    {
        public KryptonLabel()
        {
            AutoSize = true;
            Values = new ContentValues(this);
            StateCommon = new PaletteState(f => Font = f, f => Font = f);
            StateNormal = new PaletteState(f => Font = f, f => Font = f);
        }
        public ContentValues Values { get; private set; }
        public PaletteState StateCommon { get; private set; }
        public PaletteState StateNormal { get; private set; }
        private LabelStyle _labelStyle;
        public LabelStyle LabelStyle
        {
            get { return _labelStyle; }
            set { _labelStyle = value; Font = new Font(Font, value == LabelStyle.TitleControl ? FontStyle.Bold : FontStyle.Regular); }
        }
    }

    public class KryptonButton : Button
    {
        public KryptonButton() { Values = new ContentValues(this); StateCommon = new PaletteState(f => Font = f, f => Font = f); }
        public ContentValues Values { get; private set; }
        public PaletteState StateCommon { get; private set; }
    }

    public class KryptonCheckBox : CheckBox
    {
        public KryptonCheckBox() { AutoSize = true; Values = new ContentValues(this); StateCommon = new PaletteState(f => Font = f, f => Font = f); }
        public ContentValues Values { get; private set; }
        public PaletteState StateCommon { get; private set; }
    }

    public class KryptonPanel : Panel, ISupportInitialize
    {
        public void BeginInit() { }
        public void EndInit() { }
    }

    public class KryptonComboBox : ComboBox, ISupportInitialize
    {
        public void BeginInit() { }
        public void EndInit() { }
    }

    public class KryptonTextBox : TextBox { }
    public class KryptonListBox : ListBox { }
    public class KryptonCheckedListBox : CheckedListBox { }
    public class KryptonNumericUpDown : NumericUpDown { }
    public class KryptonDateTimePicker : DateTimePicker { }

    public class KryptonSplitterPanel : KryptonPanel { }

    /// <summary>Two panels with a splitter between them, side by side or, when Horizontal, one above the other.</summary>
    public class KryptonSplitContainer : Panel, ISupportInitialize
    {
        private readonly Splitter _splitter = new Splitter();
        private Orientation _orientation = Orientation.Vertical;

        public KryptonSplitContainer()
        {
            Panel1 = new KryptonSplitterPanel { Width = 150, Height = 150 };
            Panel2 = new KryptonSplitterPanel { Dock = DockStyle.Fill };
            Controls.Add(Panel2);
            Controls.Add(_splitter);
            Controls.Add(Panel1);
            Orientation = Orientation.Vertical;
        }

        public KryptonSplitterPanel Panel1 { get; private set; }
        public KryptonSplitterPanel Panel2 { get; private set; }

        public Orientation Orientation
        {
            get { return _orientation; }
            set { _orientation = value; Panel1.Dock = _splitter.Dock = value == Orientation.Horizontal ? DockStyle.Top : DockStyle.Left; }
        }

        public int SplitterDistance
        {
            get { return _orientation == Orientation.Horizontal ? Panel1.Height : Panel1.Width; }
            set { if (_orientation == Orientation.Horizontal) Panel1.Height = value; else Panel1.Width = value; }
        }

        public void BeginInit() { }
        public void EndInit() { }
    }

    public class DataGridViewStyles
    {
        /// <summary>
        /// Style is only stored here and the grid keeps its WinForms look, unlike Krypton, where it
        /// switches the grid between list and sheet styling.
        /// </summary>
        public DataGridViewStyle Style { get; set; }
    }

    public class KryptonDataGridView : DataGridView
    {
        public KryptonDataGridView() { GridStyles = new DataGridViewStyles(); }
        public DataGridViewStyles GridStyles { get; private set; }
    }

    /// <summary>A group box whose child controls go into its Panel.</summary>
    public class KryptonGroupBox : GroupBox, ISupportInitialize
    {
        public KryptonGroupBox()
        {
            Panel = new KryptonPanel { Dock = DockStyle.Fill };
            Controls.Add(Panel);
            Values = new ContentValues(this);
            StateCommon = new PaletteState(f => Font = f, f => Font = f);
        }
        public KryptonPanel Panel { get; private set; }
        public ContentValues Values { get; private set; }
        public PaletteState StateCommon { get; private set; }
        public void BeginInit() { }
        public void EndInit() { }
    }

    /// <summary>A header button of a header group; a click on it raises Click.</summary>
    public class ButtonSpecHeaderGroup : Component
    {
        internal readonly Button Button = new Button { Width = 24, Dock = DockStyle.Right, FlatStyle = FlatStyle.Flat };
        private PaletteButtonSpecStyle _type;
        private PaletteRelativeEdgeAlign _edge;
        public ButtonSpecHeaderGroup() { Button.Click += (s, e) => { if (Click != null) Click(this, e); }; }
        public event EventHandler Click;
        public string UniqueName { get; set; }
        public PaletteButtonSpecStyle Type
        {
            get { return _type; }
            set
            {
                _type = value;
                Button.Text = value == PaletteButtonSpecStyle.ArrowLeft ? "<" : value == PaletteButtonSpecStyle.ArrowRight ? ">"
                    : value == PaletteButtonSpecStyle.ArrowUp ? "^" : value == PaletteButtonSpecStyle.ArrowDown ? "v" : "x";
            }
        }
        public PaletteRelativeEdgeAlign Edge
        {
            get { return _edge; }
            set { _edge = value; Button.Dock = value == PaletteRelativeEdgeAlign.Near ? DockStyle.Left : DockStyle.Right; }
        }
    }

    public class ButtonSpecHeaderGroupCollection : List<ButtonSpecHeaderGroup>
    {
        private readonly Control _header;
        internal ButtonSpecHeaderGroupCollection(Control header) { _header = header; }
        public new void Add(ButtonSpecHeaderGroup spec) { base.Add(spec); _header.Controls.Add(spec.Button); }
        public new void AddRange(IEnumerable<ButtonSpecHeaderGroup> specs) { foreach (var spec in specs) Add(spec); }
    }

    public class HeaderGroupValues
    {
        private readonly Label _label;
        internal HeaderGroupValues(Label label) { _label = label; }
        public string Heading { get { return _label.Text; } set { _label.Text = value; } }
        /// <summary>
        /// Description and Image are only stored here, unlike Krypton, where the header shows the
        /// image and the description beside the heading.
        /// </summary>
        public string Description { get; set; }
        public Image Image { get; set; }
    }

    /// <summary>A panel under a header that shows a heading and the header buttons; its children go into Panel.
    /// With the header on the right it stands upright along the right edge.</summary>
    public class KryptonHeaderGroup : Panel, ISupportInitialize
    {
        private readonly Panel _header = new Panel { Dock = DockStyle.Top, Height = 24 };
        private readonly Label _heading = new Label { Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleLeft, Font = new Font(SystemFonts.DefaultFont, FontStyle.Bold) };
        private VisualOrientation _headerPosition;

        public KryptonHeaderGroup()
        {
            Panel = new KryptonPanel { Dock = DockStyle.Fill };
            _header.Controls.Add(_heading);
            Controls.Add(Panel);
            Controls.Add(_header);
            ButtonSpecs = new ButtonSpecHeaderGroupCollection(_header);
            ValuesPrimary = new HeaderGroupValues(_heading);
            StateCommon = new PaletteState(f => Panel.Font = f, f => _heading.Font = f);
        }

        public KryptonPanel Panel { get; private set; }
        public ButtonSpecHeaderGroupCollection ButtonSpecs { get; private set; }
        public HeaderGroupValues ValuesPrimary { get; private set; }
        public PaletteState StateCommon { get; private set; }
        /// <summary>
        /// Setting this does nothing here, since no secondary header exists. In Krypton it shows or
        /// hides the secondary header.
        /// </summary>
        public bool HeaderVisibleSecondary { get; set; }

        public VisualOrientation HeaderPositionPrimary
        {
            get { return _headerPosition; }
            set
            {
                _headerPosition = value;
                bool side = value == VisualOrientation.Left || value == VisualOrientation.Right;
                _header.Dock = value == VisualOrientation.Right ? DockStyle.Right : value == VisualOrientation.Left ? DockStyle.Left : value == VisualOrientation.Bottom ? DockStyle.Bottom : DockStyle.Top;
                if (side) _header.Width = 24; else _header.Height = 24;
                _heading.Visible = !side;
            }
        }

        public void BeginInit() { }
        public void EndInit() { }
    }

    /// <summary>An entry of a Krypton context menu; it becomes a WinForms menu entry when the menu opens.</summary>
    public abstract class KryptonContextMenuItemBase : Component
    {
        public bool Visible { get; set; } = true;
        internal abstract IEnumerable<ToolStripItem> ToToolStrip();
    }

    public class KryptonContextMenuCollection : List<KryptonContextMenuItemBase> { }

    public class KryptonContextMenuItems : KryptonContextMenuItemBase
    {
        public KryptonContextMenuItems() { Items = new KryptonContextMenuCollection(); }
        public KryptonContextMenuCollection Items { get; private set; }
        internal override IEnumerable<ToolStripItem> ToToolStrip() { return Items.Where(i => i.Visible).SelectMany(i => i.ToToolStrip()); }
    }

    public class KryptonContextMenuSeparator : KryptonContextMenuItemBase
    {
        internal override IEnumerable<ToolStripItem> ToToolStrip() { yield return new ToolStripSeparator(); }
    }

    public class KryptonContextMenuItem : KryptonContextMenuItemBase
    {
        public KryptonContextMenuItem() { Items = new KryptonContextMenuCollection(); Enabled = true; }
        public KryptonContextMenuItem(string text) : this() { Text = text; }
        public string Text { get; set; }
        /// <summary>
        /// ExtraText is only stored here, and the menu entry shows only Text and Image, unlike
        /// Krypton, which draws ExtraText beside the text.
        /// </summary>
        public string ExtraText { get; set; }
        public Image Image { get; set; }
        public bool Enabled { get; set; }
        public bool Checked { get; set; }
        public KryptonContextMenuCollection Items { get; private set; }
        public event EventHandler Click;
        public void PerformClick() { if (Click != null) Click(this, EventArgs.Empty); }

        internal override IEnumerable<ToolStripItem> ToToolStrip()
        {
            var item = new ToolStripMenuItem(Text, Image) { Enabled = Enabled, Checked = Checked };
            item.Click += (s, e) => PerformClick();
            foreach (var sub in Items.Where(i => i.Visible).SelectMany(i => i.ToToolStrip())) item.DropDownItems.Add(sub);
            yield return item;
        }
    }

    public class KryptonContextMenuCheckBox : KryptonContextMenuItemBase
    {
        private bool _checked;
        public KryptonContextMenuCheckBox() { Enabled = true; }
        public string Text { get; set; }
        public string ExtraText { get; set; }
        public bool Enabled { get; set; }
        public event EventHandler CheckedChanged;
        public bool Checked
        {
            get { return _checked; }
            set { if (_checked == value) return; _checked = value; if (CheckedChanged != null) CheckedChanged(this, EventArgs.Empty); }
        }

        internal override IEnumerable<ToolStripItem> ToToolStrip()
        {
            var item = new ToolStripMenuItem(Text) { Checked = Checked, Enabled = Enabled, CheckOnClick = true };
            item.CheckedChanged += (s, e) => Checked = item.Checked;
            yield return item;
        }
    }

    public class KryptonContextMenu : Component
    {
        public KryptonContextMenu() { Items = new KryptonContextMenuCollection(); }
        public KryptonContextMenu(IContainer container) : this() { container.Add(this); }
        public KryptonContextMenuCollection Items { get; private set; }

        internal ContextMenuStrip ToContextMenuStrip()
        {
            var strip = new ContextMenuStrip();
            foreach (var item in Items.Where(i => i.Visible).SelectMany(i => i.ToToolStrip())) strip.Items.Add(item);
            return strip;
        }

        public bool Show(object caller) { return Show(caller, Control.MousePosition); }

        public bool Show(object caller, Point screenPt)
        {
            ToContextMenuStrip().Show(screenPt);
            return true;
        }
    }
}
