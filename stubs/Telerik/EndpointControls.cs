// Stand-in for Telerik's WPF controls (continued): the tab item, the template column, the numeric
// up-down and the masked text input, as the endpoint window (024) uses them; built on plain WPF.
using System.Windows;
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public class RadTabItem : TabItem { }

    /// <summary>A row of an items control; Item is the data item it shows.</summary>
    public class RadRowItem : Control
    {
        public object Item => DataContext;
    }

    public class RadToggleButton : System.Windows.Controls.Primitives.ToggleButton { }

    public class RadSelectionChangedEventArgs : SelectionChangedEventArgs
    {
        public RadSelectionChangedEventArgs(SelectionChangedEventArgs e) : base(e.RoutedEvent, e.RemovedItems, e.AddedItems) { }
    }

    public delegate void RadSelectionChangedEventHandler(object sender, RadSelectionChangedEventArgs e);

    /// <summary>The tab control's selection change, with Telerik's event arguments.</summary>
    public partial class RadTabControl
    {
        public new event RadSelectionChangedEventHandler SelectionChanged;

        public RadTabControl()
        {
            base.SelectionChanged += (s, e) => SelectionChanged?.Invoke(s, new RadSelectionChangedEventArgs(e));
        }
    }

    /// <summary>A column that shows its CellTemplate (the grid's data column holds the same members).</summary>
    public class GridViewColumn : GridViewDataColumn { }

    public class RadNumericUpDown : Control
    {
        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register("Value", typeof(double?), typeof(RadNumericUpDown), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
        public double? Value { get => (double?)GetValue(ValueProperty); set => SetValue(ValueProperty, value); }
        public double Minimum { get; set; }
        public double Maximum { get; set; } = double.MaxValue;
        public bool IsInteger { get; set; }
    }

    public class RadMaskedTextInput : Control
    {
        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register("Value", typeof(string), typeof(RadMaskedTextInput), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
        public string Value { get => (string)GetValue(ValueProperty); set => SetValue(ValueProperty, value); }
        public string Mask { get; set; }
    }
}
