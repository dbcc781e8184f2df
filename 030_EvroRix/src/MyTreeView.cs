/*
 * Builds WPF search trees from the workspace's data and reads the user's choices back as filter
 * conditions. Assigning DataSource replaces the whole MyDataStruct and calls the virtual Rebuild,
 * which clears and refills the inner TreeView. GetUpdatedItems, GetTextItemList and
 * UpdateFilterCondition later walk the same items through PropertyItems and ReadChild. The reading
 * code relies on the item shapes that Rebuild creates: a TreeViewItem tagged with a DataRow or
 * ParentItem, one check box per value, and a range row of two text boxes. MyTreeViewWithButton
 * shows the conditions in force instead of the property table, raises events for Search and Add
 * more, and writes edits back into a conditions dictionary.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using ChildItem = EvroRix.GlobalDefinitions.ChildItem;
using ParentItem = EvroRix.GlobalDefinitions.ParentItem;

namespace EvroRix
{
    /// <summary>
    /// Search tree of the properties found in the current rows (the workspace's property table:
    /// Name, GroupName, Value, ValueType, ItemCount). A text property lists its values with check
    /// boxes, a number or date property has "from" and "to" boxes. Each item template holds the
    /// named parts "checkBoxValue", "textBoxMin" and "textBoxMax" that GlobalDefinitions'
    /// Get*Control helpers find. Checked values and filled ranges become filter conditions.
    /// </summary>
    public class MyTreeView : UserControl
    {
        protected readonly TreeView m_treeView = new TreeView();
        private readonly TextBox m_keywordTextBox = new TextBox { Margin = new Thickness(2) };
        /// <summary>
        /// Never null, because the setter replaces null with an empty struct; the empty struct's
        /// null table makes Rebuild leave the tree empty.
        /// </summary>
        private MyDataStruct m_dataSource = new MyDataStruct();

        public MyTreeView()
        {
            // The keyword box is docked to the top, and the tree, added last, fills the rest of
            // the panel because a DockPanel's last child fills by default.
            DockPanel panel = new DockPanel();
            DockPanel.SetDock(m_keywordTextBox, Dock.Top);
            panel.Children.Add(m_keywordTextBox);
            panel.Children.Add(m_treeView);
            Content = panel;
        }

        public MyDataStruct DataSource
        {
            get { return m_dataSource; }
            set
            {
                m_dataSource = value ?? new MyDataStruct();
                // Every assignment, even of the same object, clears and rebuilds the tree, so
                // checked values and typed ranges are lost; read them with GetUpdatedItems first.
                Rebuild();
            }
        }

        public TextBox GetKeywordTextBoxControl()
        {
            return m_keywordTextBox;
        }

        public void SetDefaultValues()
        {
            m_keywordTextBox.Text = "";
            DataSource = new MyDataStruct();
        }

        /// <summary>The conditions the user set in the tree, one a property.</summary>
        public List<KeyValuePair<ParentItem, ChildItem>> GetUpdatedItems(bool typeGrouping)
        {
            List<KeyValuePair<ParentItem, ChildItem>> items = new List<KeyValuePair<ParentItem, ChildItem>>();
            // Yields one entry per property item that has a checked value or a parsable bound;
            // properties left blank are skipped.
            foreach (TreeViewItem property in PropertyItems())
            {
                // The Tag is the first table row seen for this property name, as set in Rebuild;
                // its Name and ValueType become the ParentItem.
                DataRow row = (DataRow)property.Tag;
                ChildItem child = ReadChild(property, row);
                if (child != null)
                {
                    items.Add(new KeyValuePair<ParentItem, ChildItem>(new ParentItem { Name = row["Name"].ToString(), ValueType = Convert.ToInt32(row["ValueType"]) }, child));
                }
            }
            return items;
        }

        protected virtual void Rebuild()
        {
            m_treeView.Items.Clear();
            DataTable table = m_dataSource.DataSource;
            if (table == null)
            {
                return;
            }
            // Grouping is on when no filter conditions are given; otherwise TypeGrouping decides
            // whether properties sit under group nodes or at the top level.
            bool grouping = m_dataSource.FilterConditions == null || m_dataSource.FilterConditions.TypeGrouping;
            // Rows of one property are merged: the first row with a given Name creates the item
            // (and its group on first use), and later rows only add values. Example: rows (Color,
            // Red, 3) and (Color, Blue, 1) give one Color item with the check boxes 'Red (3)' and
            // 'Blue (1)'.
            Dictionary<string, TreeViewItem> groups = new Dictionary<string, TreeViewItem>();
            Dictionary<string, TreeViewItem> properties = new Dictionary<string, TreeViewItem>();
            foreach (DataRow row in table.Rows)
            {
                string name = row["Name"].ToString();
                TreeViewItem property;
                if (!properties.TryGetValue(name, out property))
                {
                    property = new TreeViewItem { Header = name, Tag = row };
                    properties[name] = property;
                    string groupName = row["GroupName"].ToString();
                    if (grouping)
                    {
                        if (!groups.ContainsKey(groupName))
                        {
                            groups[groupName] = new TreeViewItem { Header = groupName, IsExpanded = true };
                            m_treeView.Items.Add(groups[groupName]);
                        }
                        groups[groupName].Items.Add(property);
                    }
                    else
                    {
                        m_treeView.Items.Add(property);
                    }
                    // A number or date property gets a single range row when the item is created,
                    // and ReadChild expects that row at Items[0].
                    if (!IsText(row))
                    {
                        property.Items.Add(RangeItem());
                    }
                }
                // Each text row, including the first, adds a value check box; later rows of a
                // non-text property add nothing.
                if (IsText(row))
                {
                    property.Items.Add(ValueItem(row["Value"].ToString(), Convert.ToInt32(row["ItemCount"]), false));
                }
            }
        }

        protected static bool IsText(DataRow row)
        {
            // True only for value types that the workspace maps to String; dates and numbers both
            // count as non-text.
            return ApplicationSpace.Workspace.DataTypes.ValueTypeToIntrinsicTypeDict[Convert.ToInt32(row["ValueType"])] == GlobalDefinitions.IntrinsicTypeEnum.String;
        }

        protected static TreeViewItem ValueItem(string value, int count, bool isChecked)
        {
            // The label shows the count only when it is above zero, e.g. 'Red (3)', while Tag
            // keeps the bare value 'Red', which ReadChild returns.
            CheckBox checkBox = new CheckBox { Name = "checkBoxValue", Content = count > 0 ? value + " (" + count + ")" : value, Tag = value, IsChecked = isChecked };
            return new TreeViewItem { Header = checkBox, Tag = value };
        }

        private static TreeViewItem RangeItem()
        {
            StackPanel panel = new StackPanel { Orientation = Orientation.Horizontal };
            // Order matters: ReadChild takes Children[0] as the lower bound and Children[2] as the
            // upper one, with the 'to' label at index 1.
            panel.Children.Add(new TextBox { Name = "textBoxMin", MinWidth = 60, Margin = new Thickness(0, 0, 4, 0) });
            panel.Children.Add(new TextBlock { Text = "to", Margin = new Thickness(0, 0, 4, 0) });
            panel.Children.Add(new TextBox { Name = "textBoxMax", MinWidth = 60 });
            return new TreeViewItem { Header = panel };
        }

        protected IEnumerable<TreeViewItem> PropertyItems()
        {
            foreach (TreeViewItem top in m_treeView.Items)
            {
                // A top item tagged with a DataRow (ungrouped base tree) or a ParentItem
                // (conditions tree) is a property; any other top item is a group node whose
                // children are the properties.
                if (top.Tag is DataRow || top.Tag is ParentItem)
                {
                    yield return top;
                }
                else
                {
                    foreach (TreeViewItem property in top.Items)
                    {
                        yield return property;
                    }
                }
            }
        }

        /// <summary>Checked values of a text property, or the range of a number or date one; null when unset.</summary>
        protected static ChildItem ReadChild(TreeViewItem property, DataRow row)
        {
            ChildItem child = new ChildItem();
            // A null row comes from the conditions tree, whose text items carry no DataRow, so the
            // item is read as a text property.
            if (row == null || IsText(row))
            {
                foreach (TreeViewItem item in property.Items)
                {
                    CheckBox checkBox = item.Header as CheckBox;
                    if (checkBox != null && checkBox.IsChecked == true)
                    {
                        child.NameList.Add(checkBox.Tag.ToString());
                    }
                }
                // An empty NameList gives null, so an unticked property adds no condition.
                return child.NameList.Count > 0 ? child : null;
            }
            // Relies on the range row being the first child, as Rebuild adds it.
            StackPanel range = (StackPanel)((TreeViewItem)property.Items[0]).Header;
            string min = ((TextBox)range.Children[0]).Text, max = ((TextBox)range.Children[2]).Text;
            bool isDate = ApplicationSpace.Workspace.DataTypes.ValueTypeToIntrinsicTypeDict[Convert.ToInt32(row["ValueType"])] == GlobalDefinitions.IntrinsicTypeEnum.Date;
            double number;
            DateTime date;
            if (isDate)
            {
                // Dates parse with the current culture; a box that fails to parse, an empty one
                // included, leaves that end open.
                child.StartDate = DateTime.TryParse(min, out date) ? date : (DateTime?)null;
                child.EndDate = DateTime.TryParse(max, out date) ? date : (DateTime?)null;
                return child.StartDate.HasValue || child.EndDate.HasValue ? child : null;
            }
            // NumberStyles.Any also accepts signs, thousands separators, currency symbols and
            // exponents. Example: min '5' and max '' give Min 5 and Max null, a condition with
            // only a lower bound; both empty give null.
            child.Min = double.TryParse(min, NumberStyles.Any, CultureInfo.CurrentCulture, out number) ? number : (double?)null;
            child.Max = double.TryParse(max, NumberStyles.Any, CultureInfo.CurrentCulture, out number) ? number : (double?)null;
            return child.Min.HasValue || child.Max.HasValue ? child : null;
        }
    }

    /// <summary>
    /// The filter tree: the conditions in force, each value with a check box, a Search button
    /// (MyWpfButtonClick) and, on each text condition, an "Add more" button (button
    /// "buttonAddMore", MyWpfAddMoreButtonClick) that lists all values of that property
    /// (CategoryString) to choose more from.
    /// </summary>
    public class MyTreeViewWithButton : MyTreeView
    {
        /// <summary>
        /// Raised by the Search button with the tree itself as sender and empty args, so handlers
        /// read the tree's state through its public members.
        /// </summary>
        public event EventHandler MyWpfButtonClick;
        /// <summary>
        /// CategoryString is set just before this event is raised, so handlers can read which
        /// property asked.
        /// </summary>
        public event EventHandler MyWpfAddMoreButtonClick;

        private readonly Button m_searchButton = new Button { Content = "Search", Margin = new Thickness(2) };

        public MyTreeViewWithButton()
        {
            // The base constructor has already set Content to its DockPanel. The keyword box is
            // taken out, and the Search button takes its place at the top ahead of the tree, so
            // the tree still fills the rest.
            DockPanel panel = (DockPanel)Content;
            panel.Children.Remove(GetKeywordTextBoxControl());
            DockPanel.SetDock(m_searchButton, Dock.Top);
            panel.Children.Insert(0, m_searchButton);
            m_searchButton.Click += (sender, e) => MyWpfButtonClick?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>The property whose values "Add more" asked for.</summary>
        public string CategoryString { get; set; }

        /// <summary>Set while a column is normalized, so that the conditions are not rebuilt meanwhile.</summary>
        public bool FromNormalize { get; set; }

        /// <summary>The checked values of a text condition.</summary>
        public List<string> GetTextItemList(string category)
        {
            // Items here are tagged with ParentItem, so the lookup is by condition name; the first
            // match wins, and an unknown name gives an empty list.
            TreeViewItem property = PropertyItems().FirstOrDefault(p => ((ParentItem)p.Tag).Name == category);
            ChildItem child = property == null ? null : ReadChild(property, null);
            return child == null ? new List<string>() : child.NameList;
        }

        /// <summary>
        /// Writes the tree back into the conditions: a text condition keeps the checked values
        /// and is dropped with none; a number or date condition is dropped when unchecked.
        /// </summary>
        public void UpdateFilterCondition(Dictionary<ParentItem, ChildItem> conditions)
        {
            // Only items whose ParentItem is a key of the given dictionary are touched; other keys
            // and items are left alone.
            foreach (TreeViewItem property in PropertyItems().ToList())
            {
                ParentItem parent = (ParentItem)property.Tag;
                if (!conditions.ContainsKey(parent))
                {
                    continue;
                }
                // Only number and date conditions have a check box as header, while text ones have
                // a StackPanel, so this cast tells them apart.
                CheckBox range = property.Header as CheckBox;
                if (range != null)
                {
                    if (range.IsChecked != true)
                    {
                        conditions.Remove(parent);
                    }
                    continue;
                }
                // A text condition's list is replaced by the checked values, so values added
                // through Add more and then ticked are kept.
                ChildItem child = ReadChild(property, null);
                if (child == null)
                {
                    conditions.Remove(parent);
                }
                else
                {
                    conditions[parent] = child;
                }
            }
        }

        protected override void Rebuild()
        {
            // While FromNormalize is set, a new DataSource is stored but the tree keeps its items
            // and checks.
            if (FromNormalize)
            {
                return;
            }
            m_treeView.Items.Clear();
            GlobalDefinitions.FilterConditions conditions = DataSource.FilterConditions;
            if (conditions == null)
            {
                return;
            }
            DataTable category = DataSource.DataSource;
            foreach (KeyValuePair<ParentItem, ChildItem> condition in conditions.Conditions)
            {
                ParentItem parent = condition.Key;
                // Tagged with the ParentItem itself, so PropertyItems treats the item as a
                // property and UpdateFilterCondition can look it up in the conditions.
                TreeViewItem property = new TreeViewItem { Tag = parent, IsExpanded = true };
                bool isText = ApplicationSpace.Workspace.DataTypes.ValueTypeToIntrinsicTypeDict[parent.ValueType] == GlobalDefinitions.IntrinsicTypeEnum.String;
                if (isText)
                {
                    StackPanel header = new StackPanel { Orientation = Orientation.Horizontal };
                    header.Children.Add(new TextBlock { Text = parent.Name, Margin = new Thickness(0, 0, 6, 0) });
                    Button addMore = new Button { Name = "buttonAddMore", Content = "Add more" };
                    // The lambda captures this condition's parent, so each button reports its own
                    // property.
                    addMore.Click += (sender, e) =>
                    {
                        CategoryString = parent.Name;
                        MyWpfAddMoreButtonClick?.Invoke(this, EventArgs.Empty);
                    };
                    header.Children.Add(addMore);
                    property.Header = header;
                    // A copy, so appending table values does not change the condition's own list.
                    List<string> values = condition.Value.NameList.ToList();
                    // Extra values are listed only for the property named by SelectedCategory, and
                    // values already in the list are skipped. Example: NameList {A} with table
                    // values A and B gives A ticked and B unticked.
                    if (category != null && conditions.SelectedCategory == parent.Name)
                    {
                        values.AddRange(category.Rows.Cast<DataRow>().Select(r => r["Value"].ToString()).Where(v => !values.Contains(v)));
                    }
                    foreach (string value in values)
                    {
                        // A count of 0 hides the count suffix, and an item is ticked only when its
                        // value is in the condition.
                        property.Items.Add(ValueItem(value, 0, condition.Value.NameList.Contains(value)));
                    }
                }
                else
                {
                    ChildItem child = condition.Value;
                    // Dates are shown when either end is set, and a missing end prints as empty.
                    // Example: Min 5 with no Max gives 'Weight: 5 - '.
                    string range = child.StartDate.HasValue || child.EndDate.HasValue
                        ? child.StartDate + " - " + child.EndDate
                        : child.Min + " - " + child.Max;
                    // Starts ticked; unticking it makes UpdateFilterCondition drop the condition.
                    property.Header = new CheckBox { Name = "checkBoxValue", Content = parent.Name + ": " + range, IsChecked = true };
                }
                m_treeView.Items.Add(property);
            }
        }
    }
}
