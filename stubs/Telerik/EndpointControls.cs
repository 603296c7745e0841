// Stand-in for Telerik's WPF controls (continued): the tab item, the row item, the toggle button,
// the tab control's selection event and the masked text input, as the endpoint window (024) uses them; built on plain WPF.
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

    public class RadMaskedTextInput : Control
    {
        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register("Value", typeof(string), typeof(RadMaskedTextInput), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
        public string Value { get => (string)GetValue(ValueProperty); set => SetValue(ValueProperty, value); }
        public string Mask { get; set; }
    }
}
