// Stand-in for Telerik's WPF controls (continued): the watermark text box that the database
// utility's windows (031) name in XAML, as a plain WPF control.
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    /// <summary>A text box with a hint shown while it is empty (kept as WatermarkContent).</summary>
    public class RadWatermarkTextBox : TextBox
    {
        public object WatermarkContent { get; set; }
    }
}
