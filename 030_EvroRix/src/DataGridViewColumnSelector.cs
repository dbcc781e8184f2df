/*
 * Shows a popup checked list of a grid's column headers when the user right-clicks the grid's
 * top-left corner cell. Assigning DataGridView moves the CellMouseClick subscription from the old
 * grid to the new one. Each such click rebuilds the list from the grid's columns, filtered by the
 * workspace's data-grid option. It then sizes the list and opens it near the mouse. Each item
 * starts checked when its column is visible.
 */
using System;
using System.Windows.Forms;
using System.Drawing;

namespace EvroRix
{
    /// <summary>
    /// The list box sits inside a ToolStripControlHost within a ToolStripDropDown, so it can pop up
    /// over the grid without a separate form.
    /// </summary>
    class DataGridViewColumnSelector
    {
        public DataGridViewColumnSelector()
        {
            this.mCheckedListBox = new CheckedListBox();
            this.mCheckedListBox.CheckOnClick = true;
            this.mCheckedListBox.ItemCheck += new ItemCheckEventHandler(this.mCheckedListBox_ItemCheck);

            ToolStripControlHost host = new ToolStripControlHost(this.mCheckedListBox);
            // Padding and margin are removed on both host and dropdown so the popup wraps the list
            // box with no extra space.
            host.Padding = Padding.Empty;
            host.Margin = Padding.Empty;
            host.AutoSize = false;

            this.mPopup = new ToolStripDropDown();
            this.mPopup.Padding = Padding.Empty;
            this.mPopup.Items.Add(host);
        }
        /// <param name="dgv">The DataGridView instance to control the columns on</param>
        public DataGridViewColumnSelector(DataGridView dgv)
            : this()
        {
            // Goes through the DataGridView setter, so the click handler is attached as soon as
            // the selector is built.
            this.DataGridView = dgv;
        }
        /// <summary>
        /// Gets or sets the data grid view to control
        /// </summary>
        public DataGridView DataGridView
        {
            get
            {
                return this.mDataGridView;
            }
            set
            {
                // Detaching from the previous grid first keeps an old grid from still opening this
                // popup; assigning null only detaches.
                if (this.mDataGridView != null)
                    this.mDataGridView.CellMouseClick -= new DataGridViewCellMouseEventHandler(this.mDataGridView_CellMouseClick);

                this.mDataGridView = value;

                if (this.mDataGridView != null)
                    this.mDataGridView.CellMouseClick += new DataGridViewCellMouseEventHandler(this.mDataGridView_CellMouseClick);
            }
        }
        /// <summary>
        /// Defines the max height of the drop down window.
        /// </summary>
        public int MaxHeight = 300;
        /// <summary>
        /// Defines the width of the drop down window.
        /// </summary>
        public int Width = 200;

        private void mDataGridView_CellMouseClick(object sender, DataGridViewCellMouseEventArgs e)
        {
            // Row and column index both -1 mean the top-left header cell; left clicks and clicks
            // on any other cell are ignored.
            if (e.Button == System.Windows.Forms.MouseButtons.Right && e.RowIndex == -1 && e.ColumnIndex == -1)
            {
                // Rebuilt on every click so the items reflect the current columns and their
                // current visibility.
                this.mCheckedListBox.Items.Clear();
                foreach (DataGridViewColumn col in this.mDataGridView.Columns)
                {
                    if (col.Name != "Id")
                    {
                        // TextOnly lists only text-typed columns, NonText lists non-text columns
                        // plus Name, and any other option lists every column; Id is excluded in
                        // all three.
                        if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.DataGridViewOption == GlobalDefinitions.DataGridViewOption.TextOnly)
                        {
                            if (GlobalDefinitions.IsTextType(col.ValueType))
                            {
                                this.mCheckedListBox.Items.Add(col.HeaderText, col.Visible);
                            }
                        }
                        else if (ApplicationSpace.Workspace.RibbonBarHomeTabOptions.DataGridViewOption == GlobalDefinitions.DataGridViewOption.NonText)
                        {
                            if (!GlobalDefinitions.IsTextType(col.ValueType) || col.Name == "Name")
                            {
                                this.mCheckedListBox.Items.Add(col.HeaderText, col.Visible);
                            }
                        }
                        else
                        {
                            this.mCheckedListBox.Items.Add(col.HeaderText, col.Visible);
                        }
                    }
                }

                // Roughly 16 pixels per item plus 7; e.g. 10 columns give 167, while 25 columns
                // give 407 and are capped at MaxHeight, 300 by default.
                int height = this.mCheckedListBox.Items.Count * 16 + 7;
                this.mCheckedListBox.Height = height < this.MaxHeight ? height : this.MaxHeight;
                this.mCheckedListBox.Width = this.Width;

                // The click's cell-relative X and Y are turned into screen coordinates through the
                // grid's PointToScreen to place the popup.
                this.mPopup.Show(this.mDataGridView.PointToScreen(new Point(e.X, e.Y)));
            }
        }

        private DataGridView mDataGridView;
        private CheckedListBox mCheckedListBox;
        private ToolStripDropDown mPopup;

        private void mCheckedListBox_ItemCheck(object sender, ItemCheckEventArgs e)
        {
        }
    }
}
