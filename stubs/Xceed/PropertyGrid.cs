// Stand-in for the WPF toolkit's property grid (Xceed.Wpf.Toolkit.PropertyGrid.PropertyGrid), which no
// package registry serves here: it lists the browsable properties of SelectedObject by category, each with
// its display name, its description as a tooltip and an editor bound two-way to it (a check box for a
// Boolean, a combo box for an enum or for the values of its ItemsSource, a text box otherwise).
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using Xceed.Wpf.Toolkit.PropertyGrid.Attributes;

namespace Xceed.Wpf.Toolkit.PropertyGrid
{
  public class PropertyGrid : UserControl
  {
    public static readonly DependencyProperty SelectedObjectProperty = DependencyProperty.Register(
      nameof(SelectedObject), typeof(object), typeof(PropertyGrid),
      new PropertyMetadata(null, (grid, e) => ((PropertyGrid)grid).Rebuild()));

    public object SelectedObject
    {
      get => GetValue(SelectedObjectProperty);
      set => SetValue(SelectedObjectProperty, value);
    }

    private void Rebuild()
    {
      var rows = new StackPanel();
      Content = new ScrollViewer { Content = rows, VerticalScrollBarVisibility = ScrollBarVisibility.Auto };
      if (SelectedObject == null) return;
      var properties = TypeDescriptor.GetProperties(SelectedObject).Cast<PropertyDescriptor>().Where(p => p.IsBrowsable);
      foreach (var category in properties.GroupBy(p => p.Category).OrderBy(g => g.Key))
      {
        rows.Children.Add(new TextBlock { Text = category.Key, FontWeight = FontWeights.Bold, Margin = new Thickness(2, 6, 2, 2) });
        foreach (PropertyDescriptor property in category.OrderBy(p => p.DisplayName))
        {
          var row = new DockPanel { Margin = new Thickness(2), ToolTip = property.Description };
          var label = new TextBlock { Text = property.DisplayName, Width = 120, TextWrapping = TextWrapping.Wrap };
          DockPanel.SetDock(label, Dock.Left);
          row.Children.Add(label);
          row.Children.Add(Editor(property));
          rows.Children.Add(row);
        }
      }
    }

    private Control Editor(PropertyDescriptor property)
    {
      var binding = new Binding(property.Name) { Source = SelectedObject, Mode = BindingMode.TwoWay };
      if (property.Attributes[typeof(ItemsSourceAttribute)] is ItemsSourceAttribute source)
      {
        var values = new ComboBox
        {
          ItemsSource = ((IItemsSource)Activator.CreateInstance(source.Type)).GetValues(),
          DisplayMemberPath = nameof(Item.DisplayName), SelectedValuePath = nameof(Item.Value),
        };
        values.SetBinding(Selector.SelectedValueProperty, binding);
        return values;
      }
      if (property.PropertyType.IsEnum)
      {
        var values = new ComboBox { ItemsSource = Enum.GetValues(property.PropertyType) };
        values.SetBinding(Selector.SelectedItemProperty, binding);
        return values;
      }
      if (property.PropertyType == typeof(bool))
      {
        var check = new CheckBox();
        check.SetBinding(ToggleButton.IsCheckedProperty, binding);
        return check;
      }
      var text = new TextBox();
      text.SetBinding(TextBox.TextProperty, binding);
      return text;
    }
  }
}
