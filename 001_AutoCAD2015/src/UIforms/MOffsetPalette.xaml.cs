using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace UIforms
{
  public enum SelectionType { Single, PreviousSelected, All }

  public enum Theme { Light, Dark }

  /// <summary>What the palette asks for: which curves, the distances, the target layer and whether the source goes.</summary>
  public class OffsetEventArgs : EventArgs
  {
    public OffsetEventArgs(SelectionType selectionType, IList<double> distances, string offsetLayer, bool deleteSource)
    {
      SelectionType = selectionType;
      Distances = distances;
      OffsetLayer = offsetLayer;
      DeleteSource = deleteSource;
    }

    public SelectionType SelectionType { get; }
    public IList<double> Distances { get; }
    public string OffsetLayer { get; }
    public bool DeleteSource { get; }
  }

  /// <summary>
  /// The Multiple Offset palette: distances one a line, the target layer ("Use Source Layer", "Use
  /// Current Layer" or a layer's name), Delete source, and a button for each kind of selection.
  /// </summary>
  public partial class MOffsetPalette : UserControl
  {
    private readonly Func<string, double> _stringToDistance;

    public event EventHandler HelpRequested;

    public event EventHandler<OffsetEventArgs> MultipleOffset;

    public MOffsetPalette(Func<string, double> stringToDistance)
    {
      _stringToDistance = stringToDistance;
      InitializeComponent();
      SetLayers(new List<string>());
    }

    public void SetLayers(List<string> layers)
    {
      var choices = new List<string> { "Use Source Layer", "Use Current Layer" };
      choices.AddRange(layers);
      string selected = (string)LayerBox.SelectedItem;
      LayerBox.ItemsSource = choices;
      LayerBox.SelectedItem = choices.Contains(selected) ? selected : choices[0];
    }

    public void SetTheme(Theme theme)
    {
      Background = theme == Theme.Dark ? new SolidColorBrush(Color.FromRgb(0x33, 0x3B, 0x47)) : Brushes.WhiteSmoke;
      Foreground = theme == Theme.Dark ? Brushes.WhiteSmoke : Brushes.Black;
    }

    private void Offset_Click(object sender, RoutedEventArgs e)
    {
      // A line the converter refuses is left out.
      var distances = new List<double>();
      foreach (string line in DistancesBox.Text.Split('\r', '\n').Select(l => l.Trim()).Where(l => l != ""))
      {
        try
        {
          distances.Add(_stringToDistance(line));
        }
        catch (Exception)
        {
        }
      }
      MultipleOffset?.Invoke(this, new OffsetEventArgs((SelectionType)((Button)sender).Tag, distances,
                                                       (string)LayerBox.SelectedItem, DeleteSourceBox.IsChecked == true));
    }

    private void Help_Click(object sender, RoutedEventArgs e) => HelpRequested?.Invoke(this, EventArgs.Empty);
  }
}
