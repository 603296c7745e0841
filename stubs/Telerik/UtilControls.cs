// Stand-in for Telerik's WPF controls (continued): the button and watermark text box that the
// database utility's windows (031) name in XAML, as plain WPF controls, and the XAML namespace
// under which the XAML finds them.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")]

namespace Telerik.Windows.Controls
{
    /// <summary>A text box with a hint shown while it is empty (kept as WatermarkContent).</summary>
    public class RadWatermarkTextBox : TextBox
    {
        public object WatermarkContent { get; set; }
    }
}
