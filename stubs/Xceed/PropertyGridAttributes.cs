// Stand-in for the WPF toolkit's property grid (Xceed.Wpf.Toolkit.PropertyGrid.Attributes), which no
// package registry serves here: the list-of-values source that a property names for its editor.
using System;
using System.Collections.Generic;

namespace Xceed.Wpf.Toolkit.PropertyGrid.Attributes
{
  public interface IItemsSource
  {
    ItemCollection GetValues();
  }

  public class Item
  {
    public object Value { get; set; }
    public string DisplayName { get; set; }
  }

  /// <summary>The values a property may take, each with the text the grid shows for it.</summary>
  public class ItemCollection : List<Item>
  {
    public void Add(object value, string displayName) => Add(new Item { Value = value, DisplayName = displayName });
  }

  [AttributeUsage(AttributeTargets.Property, AllowMultiple = false)]
  public class ItemsSourceAttribute : Attribute
  {
    public ItemsSourceAttribute(Type type) { Type = type; }

    public Type Type { get; }
  }
}
