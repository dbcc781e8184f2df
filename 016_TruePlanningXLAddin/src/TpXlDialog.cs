/*
 * One modal form is built up row by row. Add places an optional label and a fixed-width control in
 * a top-down panel, and the helpers Grid, Choice, Checks and Note build on Add. Ask shows the form
 * and reports whether OK closed it. The static Checked and Column helpers turn a checked list and
 * a view model's object[,] into string lists.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace TruePlanningXLAddin
{
    /// <summary>
    /// The add-in's plain dialog for the view models' jobs: labelled rows (a property grid, a
    /// choice, a checked list or a text) above OK and Cancel.
    /// </summary>
    internal sealed class TpXlDialog : Form
    {
        /// <summary>
        /// The rows flow downward with no wrapping. Once they grow taller than the form, the panel
        /// scrolls.
        /// </summary>
        private readonly FlowLayoutPanel rows = new FlowLayoutPanel { Dock = DockStyle.Fill, FlowDirection = FlowDirection.TopDown, WrapContents = false, AutoScroll = true };

        public TpXlDialog(string title)
        {
            Text = title;
            Size = new Size(460, 520);
            StartPosition = FormStartPosition.CenterScreen;
            // Each button carries a DialogResult, so clicking it closes the modal form with that
            // result. AcceptButton and CancelButton also map Enter and Esc to the same two
            // buttons.
            var ok = new Button { Name = "OK", Text = "OK", DialogResult = DialogResult.OK };
            var cancel = new Button { Name = "Cancel", Text = "Cancel", DialogResult = DialogResult.Cancel };
            var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 36, FlowDirection = FlowDirection.RightToLeft };
            // In the right-to-left flow the first control added sits at the right edge, so Cancel
            // is on the right with OK to its left.
            buttons.Controls.AddRange(new Control[] { cancel, ok });
            // The fill panel takes whatever space the bottom-docked button bar leaves.
            Controls.Add(rows);
            Controls.Add(buttons);
            AcceptButton = ok;
            CancelButton = cancel;
        }

        /// <summary>Adds a row: the label, then the control at the dialog's width.</summary>
        public T Add<T>(string label, T control, int height = 24) where T : Control
        {
            // A null label adds the control with no caption row.
            if (label != null) rows.Controls.Add(new Label { Text = label, AutoSize = true });
            // Every control gets the same 420 width. Only the height varies from one call to the
            // next.
            control.Size = new Size(420, height);
            rows.Controls.Add(control);
            return control;
        }

        public PropertyGrid Grid(object item) => Add(null, new PropertyGrid { SelectedObject = item }, 420);

        public ComboBox Choice(string label, IEnumerable<string> items, string selected)
        {
            ComboBox box = Add(label, new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList });
            box.Items.AddRange(items.Cast<object>().ToArray());
            // If the selected value is null or missing from the items, the first item is chosen
            // instead. With no items, nothing is selected and SelectedItem stays null.
            box.SelectedItem = selected;
            if (box.SelectedIndex < 0 && box.Items.Count > 0) box.SelectedIndex = 0;
            return box;
        }

        /// <summary>The chosen items first, checked and in their order, then the others.</summary>
        public CheckedListBox Checks(string label, IEnumerable<string> chosen, IEnumerable<string> others)
        {
            CheckedListBox list = Add(label, new CheckedListBox { CheckOnClick = true }, 360);
            foreach (string item in chosen) list.Items.Add(item, true);
            // Except removes the chosen items and also collapses duplicates among the others.
            // Chosen entries that are not in the catalog still appear, checked.
            foreach (string item in others.Except(chosen)) list.Items.Add(item, false);
            return list;
        }

        public Label Note(string text) => Add(null, new Label { Text = text }, 60);

        public bool Ask() => ShowDialog() == DialogResult.OK;

        /// <summary>
        /// CheckedItems keeps the list's order, so callers get the checked entries top to bottom.
        /// </summary>
        public static List<string> Checked(CheckedListBox list) => list.CheckedItems.Cast<string>().ToList();

        /// <summary>
        /// Cast over a two-dimensional array walks it row by row, and any cell that is not a string
        /// becomes null. A 3×1 column, for example, yields three entries.
        /// </summary>
        public static List<string> Column(object[,] column) => column.Cast<object>().Select(o => o as string).ToList();
    }
}
