// Stand-in for Xceed's WPF toolkit: a PropertyGrid that lists the selected object's browsable
// properties (from System.ComponentModel) by category, edits them in text boxes, check boxes or
// the converter's standard values, and raises PropertyValueChanged with the edited PropertyItem.
using System;
using System.Collections;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")]
[assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit.PropertyGrid")]

namespace Xceed.Wpf.Toolkit.PropertyGrid.Attributes
{
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
    public class CategoryOrderAttribute : Attribute
    {
        public CategoryOrderAttribute(string name, int order) { Name = name; Order = order; }
        public string Name { get; }
        public int Order { get; }
    }

    [AttributeUsage(AttributeTargets.Property)]
    public class PropertyOrderAttribute : Attribute
    {
        public PropertyOrderAttribute(int order) { Order = order; }
        public int Order { get; }
    }
}

namespace Xceed.Wpf.Toolkit.PropertyGrid
{
    using Xceed.Wpf.Toolkit.PropertyGrid.Attributes;

    public delegate void PropertyValueChangedEventHandler(object sender, PropertyValueChangedEventArgs e);

    public class PropertyValueChangedEventArgs : RoutedEventArgs
    {
        public PropertyValueChangedEventArgs(RoutedEvent routedEvent, object source, object oldValue, object newValue)
            : base(routedEvent, source)
        {
            OldValue = oldValue;
            NewValue = newValue;
        }
        public object OldValue { get; }
        public object NewValue { get; }
    }

    /// <summary>One row of the grid: a property of the selected object.</summary>
    public class PropertyItem : DockPanel
    {
        internal PropertyItem(PropertyDescriptor descriptor) { PropertyDescriptor = descriptor; }
        public PropertyDescriptor PropertyDescriptor { get; }
        public string Category => PropertyDescriptor.Category;
        public string DisplayName => PropertyDescriptor.DisplayName;
        public string Description => PropertyDescriptor.Description;
    }

    public class PropertyGrid : ScrollViewer
    {
        public static readonly RoutedEvent PropertyValueChangedEvent = EventManager.RegisterRoutedEvent(
            "PropertyValueChanged", RoutingStrategy.Bubble, typeof(PropertyValueChangedEventHandler), typeof(PropertyGrid));

        private object _selectedObject;

        public event PropertyValueChangedEventHandler PropertyValueChanged
        {
            add { AddHandler(PropertyValueChangedEvent, value); }
            remove { RemoveHandler(PropertyValueChangedEvent, value); }
        }

        public object SelectedObject
        {
            get => _selectedObject;
            set { _selectedObject = value; Build(); }
        }

        private void Build()
        {
            var panel = new StackPanel();
            Content = panel;
            if (_selectedObject == null) return;

            var categoryOrder = TypeDescriptor.GetAttributes(_selectedObject).OfType<CategoryOrderAttribute>()
                .ToDictionary(a => a.Name, a => a.Order);
            var properties = TypeDescriptor.GetProperties(_selectedObject).Cast<PropertyDescriptor>()
                .Where(p => p.IsBrowsable)
                .OrderBy(p => categoryOrder.TryGetValue(p.Category, out int o) ? o : int.MaxValue)
                .ThenBy(p => p.Category)
                .ThenBy(p => p.Attributes.OfType<PropertyOrderAttribute>().Select(a => a.Order).DefaultIfEmpty(int.MaxValue).First());

            string category = null;
            foreach (PropertyDescriptor descriptor in properties)
            {
                if (descriptor.Category != category)
                {
                    category = descriptor.Category;
                    panel.Children.Add(new TextBlock { Text = category, FontWeight = FontWeights.Bold, Margin = new Thickness(0, 6, 0, 2) });
                }
                panel.Children.Add(CreateItem(descriptor));
            }
        }

        private PropertyItem CreateItem(PropertyDescriptor descriptor)
        {
            var item = new PropertyItem(descriptor) { ToolTip = descriptor.Description, Margin = new Thickness(8, 1, 0, 1) };
            var label = new TextBlock { Text = descriptor.DisplayName, Width = 220 };
            DockPanel.SetDock(label, Dock.Left);
            item.Children.Add(label);

            object value = descriptor.GetValue(_selectedObject);
            bool readOnly = descriptor.IsReadOnly;
            Action<object> commit = newValue =>
            {
                object oldValue = descriptor.GetValue(_selectedObject);
                descriptor.SetValue(_selectedObject, newValue);
                item.RaiseEvent(new PropertyValueChangedEventArgs(PropertyValueChangedEvent, item, oldValue, newValue));
                if (descriptor.Attributes.OfType<RefreshPropertiesAttribute>().Any(a => a.RefreshProperties != RefreshProperties.None))
                {
                    Dispatcher.BeginInvoke((Action)Build);
                }
            };

            if (descriptor.PropertyType == typeof(bool))
            {
                var box = new CheckBox { IsChecked = (bool)value, IsEnabled = !readOnly };
                box.Click += (s, e) => commit(box.IsChecked == true);
                item.Children.Add(box);
            }
            else if (descriptor.Converter != null && descriptor.Converter.GetStandardValuesSupported())
            {
                var combo = new ComboBox { ItemsSource = (IEnumerable)descriptor.Converter.GetStandardValues(), SelectedItem = value, IsEnabled = !readOnly };
                combo.SelectionChanged += (s, e) => commit(combo.SelectedItem);
                item.Children.Add(combo);
            }
            else
            {
                var text = new TextBox { Text = Convert.ToString(value), IsReadOnly = readOnly };
                // Leaving the box commits the text and raises PropertyValueChanged every time,
                // even when the text is unchanged, whereas the toolkit raises it only when the
                // property's value changes.
                text.LostFocus += (s, e) => commit(descriptor.Converter.ConvertFromString(text.Text));
                item.Children.Add(text);
            }
            return item;
        }
    }
}
