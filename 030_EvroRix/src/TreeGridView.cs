/*
 * Shows a tree of rows inside a WinForms DataGridView. Nodes live in TreeGridNodeCollection lists:
 * the grid holds the top-level list, and each node holds the list of its children. A node is in
 * the grid's Rows only while all its ancestors are expanded. ExpandNode, CollapseNode, RemoveShown
 * and the collection's Add keep Rows in tree order by inserting or removing rows right after their
 * parent. Painting and mouse handling share GlyphBounds, so the +/- box that is drawn is also the
 * area that answers clicks.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace EvroRix
{
    /// <summary>
    /// A DataGridView whose rows form a tree: top-level nodes are rows at once, child rows are
    /// shown below their parent while it is expanded. A click on the +/- box of the first
    /// (tree) column expands or collapses the row.
    /// </summary>
    public class TreeGridView : DataGridView
    {
        /// <summary>
        /// Pixels per tree level, used both for the glyph offset and for the text padding.
        /// </summary>
        private const int m_indent = 14;
        private readonly TreeGridNodeCollection m_nodes;

        public TreeGridView()
        {
            m_nodes = new TreeGridNodeCollection(this, null);
            AllowUserToAddRows = false;
        }

        public TreeGridNodeCollection Nodes
        {
            get { return m_nodes; }
        }

        /// <summary>Images for the nodes of the tree column; none by default.</summary>
        public ImageList ImageList { get; set; }

        /// <summary>Whether lines join the nodes; the +/- boxes are drawn either way.</summary>
        public bool ShowLines { get; set; }

        public void ExpandNode(TreeGridNode node)
        {
            // A node that is not shown in this grid cannot take rows below it, so it is left
            // unchanged.
            if (node.IsExpanded || node.DataGridView != this)
            {
                return;
            }
            node.IsExpanded = true;
            int index = node.Index;
            foreach (TreeGridNode child in node.Nodes)
            {
                // Each child goes right after the previous row. A child still flagged expanded has
                // its flag cleared first, because ExpandNode returns early for expanded nodes; its
                // descendants then get inserted too, and index moves past them. Example: a node at
                // 2 with expanded child A (two children) and child B puts A at 3, A's children at
                // 4 and 5, and B at 6.
                Rows.Insert(++index, child);
                if (child.IsExpanded)
                {
                    child.IsExpanded = false;
                    ExpandNode(child);
                    index = child.Index + child.VisibleDescendants();
                }
            }
            InvalidateRow(node.Index);
        }

        public void CollapseNode(TreeGridNode node)
        {
            if (!node.IsExpanded)
            {
                return;
            }
            // Children keep their IsExpanded flags, so expanding again shows them as they were.
            foreach (TreeGridNode child in node.Nodes)
            {
                RemoveShown(child);
            }
            node.IsExpanded = false;
            if (node.DataGridView == this)
            {
                InvalidateRow(node.Index);
            }
        }

        internal void RemoveShown(TreeGridNode node)
        {
            // Removes depth-first and only rows that are currently in this grid; hidden
            // descendants are skipped.
            foreach (TreeGridNode child in node.Nodes)
            {
                RemoveShown(child);
            }
            if (node.DataGridView == this)
            {
                Rows.Remove(node);
            }
        }

        protected override void OnCellPainting(DataGridViewCellPaintingEventArgs e)
        {
            base.OnCellPainting(e);
            if (e.Handled || e.RowIndex < 0 || e.ColumnIndex != 0 || !(Rows[e.RowIndex] is TreeGridNode))
            {
                return;
            }
            TreeGridNode node = (TreeGridNode)Rows[e.RowIndex];
            // The cell is painted first, its text pushed right by the padding set in Add. The
            // glyph is then drawn over the left margin, and Handled stops the default painting.
            e.Paint(e.CellBounds, DataGridViewPaintParts.All);
            if (node.HasChildren)
            {
                Rectangle box = GlyphBounds(e.CellBounds, node.Level);
                e.Graphics.FillRectangle(Brushes.White, box);
                e.Graphics.DrawRectangle(Pens.Gray, box);
                int middle = box.Top + box.Height / 2;
                e.Graphics.DrawLine(Pens.Black, box.Left + 2, middle, box.Right - 2, middle);
                // Collapsed nodes get the vertical bar, making a plus; expanded nodes keep only
                // the minus.
                if (!node.IsExpanded)
                {
                    int center = box.Left + box.Width / 2;
                    e.Graphics.DrawLine(Pens.Black, center, box.Top + 2, center, box.Bottom - 2);
                }
            }
            e.Handled = true;
        }

        protected override void OnCellMouseDown(DataGridViewCellMouseEventArgs e)
        {
            if (e.RowIndex >= 0 && e.ColumnIndex == 0 && Rows[e.RowIndex] is TreeGridNode)
            {
                TreeGridNode node = (TreeGridNode)Rows[e.RowIndex];
                Rectangle cell = GetCellDisplayRectangle(0, e.RowIndex, false);
                // e.X is relative to the cell, so the box is computed at origin 0,0. A click
                // anywhere up to 2 px right of the box toggles the node and skips base handling;
                // at level 0 that is X up to 13.
                Rectangle box = GlyphBounds(new Rectangle(0, 0, cell.Width, cell.Height), node.Level);
                if (node.HasChildren && e.X <= box.Right + 2)
                {
                    if (node.IsExpanded) CollapseNode(node); else ExpandNode(node);
                    return;
                }
            }
            base.OnCellMouseDown(e);
        }

        private static Rectangle GlyphBounds(Rectangle cell, int level)
        {
            // An 8x8 box, 3 px in plus 14 px per level, centered vertically. Example: level 1
            // spans X 17 to 25, while its text padding starts at 28.
            return new Rectangle(cell.Left + 3 + level * m_indent, cell.Top + (cell.Height - 9) / 2, 8, 8);
        }

        internal static int Indent
        {
            get { return m_indent; }
        }
    }

    /// <summary>A row of a TreeGridView with its own child rows.</summary>
    public class TreeGridNode : DataGridViewRow
    {
        /// <summary>
        /// Null until Attach; Nodes, HasChildren and VisibleDescendants need it, and the
        /// collection's Add attaches each node it creates.
        /// </summary>
        private TreeGridNodeCollection m_nodes;

        public TreeGridNodeCollection Nodes
        {
            get { return m_nodes; }
        }

        public TreeGridNode Parent { get; internal set; }
        public bool IsExpanded { get; internal set; }

        public bool HasChildren
        {
            get { return m_nodes.Count > 0; }
        }

        public int Level
        {
            get { return Parent == null ? 0 : Parent.Level + 1; }
        }

        internal void Attach(TreeGridView grid)
        {
            m_nodes = new TreeGridNodeCollection(grid, this);
        }

        public void Expand()
        {
            m_nodes.Grid.ExpandNode(this);
        }

        public void Collapse()
        {
            m_nodes.Grid.CollapseNode(this);
        }

        internal int VisibleDescendants()
        {
            // Rows shown under this node: zero when collapsed, otherwise each child plus the
            // child's own shown rows. Example: expanded with two children, one of them expanded
            // with three, gives 5.
            return IsExpanded ? m_nodes.Sum(n => 1 + n.VisibleDescendants()) : 0;
        }
    }

    /// <summary>The nodes below a node, or the top-level nodes of the grid.</summary>
    public class TreeGridNodeCollection : List<TreeGridNode>
    {
        internal TreeGridView Grid { get; private set; }
        private readonly TreeGridNode m_owner;

        internal TreeGridNodeCollection(TreeGridView grid, TreeGridNode owner)
        {
            Grid = grid;
            m_owner = owner;
        }

        /// <summary>Adds a node with one value a column; it is shown at once when its parent is.</summary>
        public TreeGridNode Add(params object[] values)
        {
            TreeGridNode node = new TreeGridNode();
            // CreateCells builds cells from the grid's columns, so the columns must exist before
            // nodes are added.
            node.CreateCells(Grid, values);
            node.Attach(Grid);
            node.Parent = m_owner;
            // Leaves room for the glyph: 14 px per level plus one more.
            node.Cells[0].Style.Padding = new Padding(TreeGridView.Indent * (node.Level + 1), 0, 0, 0);
            base.Add(node);
            if (m_owner == null)
            {
                // Top-level nodes are always appended at the end of the grid.
                Grid.Rows.Add(node);
            }
            else if (m_owner.IsExpanded && m_owner.DataGridView == Grid)
            {
                // The node is already in the list, so VisibleDescendants counts it, and the index
                // lands just past the owner's last shown row. Example: an owner at 4 with two
                // shown children inserts at 7. A collapsed or hidden owner only keeps the node in
                // its list.
                Grid.Rows.Insert(m_owner.Index + m_owner.VisibleDescendants(), node);
            }
            return node;
        }

        /// <summary>
        /// Hides List.Clear rather than overriding it, so the shown rows are removed only when the
        /// call is made on this type.
        /// </summary>
        public new void Clear()
        {
            foreach (TreeGridNode node in this)
            {
                Grid.RemoveShown(node);
            }
            base.Clear();
        }
    }

    /// <summary>The tree column of a TreeGridView.</summary>
    public class TreeGridColumn : DataGridViewTextBoxColumn
    {
        public Image DefaultNodeImage { get; set; }
    }
}
