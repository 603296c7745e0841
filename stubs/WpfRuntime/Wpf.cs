// Stand-in for WPF's PresentationCore and PresentationFramework at run time under Mono, which has
// no WPF. Code built against the real WPF reference assemblies loads these instead, so its
// non-window paths run: a signature that names a Window, and the theme object a library builds
// when no WPF application runs (Application.Current is Nothing). They hold plain data; nothing is
// drawn. Never referenced at compile time; built twice from this file, once per assembly name, and
// copied next to the test assemblies. On Windows the real, strong-named WPF is loaded instead.
using System;
using System.Collections;
using System.Collections.ObjectModel;

#if CORE
namespace System.Windows.Media
{
    public struct Color
    {
        public byte A, R, G, B;
        public static Color FromArgb(byte a, byte r, byte g, byte b) { return new Color { A = a, R = r, G = g, B = b }; }
        public static Color FromRgb(byte r, byte g, byte b) { return FromArgb(255, r, g, b); }
    }

    public static class Colors
    {
        public static Color Black { get { return Color.FromRgb(0, 0, 0); } }
        public static Color White { get { return Color.FromRgb(255, 255, 255); } }
        public static Color LightPink { get { return Color.FromRgb(255, 182, 193); } }
        public static Color Linen { get { return Color.FromRgb(250, 240, 230); } }
    }

    public abstract class Brush
    {
        public double Opacity { get; set; } = 1.0;
        public Brush Clone() { return (Brush)MemberwiseClone(); }
    }

    public sealed class SolidColorBrush : Brush
    {
        public SolidColorBrush() { }
        public SolidColorBrush(Color color) { Color = color; }
        public Color Color { get; set; }
    }

    /// <summary>An icon or picture (the endpoint's start and client configuration take the window's icon).</summary>
    public abstract class ImageSource { }
}

namespace System.Windows.Input
{
    public class Cursor { }
}

// The routed-event types that the Telerik stand-in's events name (030's window fields load them).
namespace System.Windows
{
    public class RoutedEventArgs : EventArgs { }
    public delegate void RoutedEventHandler(object sender, RoutedEventArgs e);
}

namespace System.Windows
{
    public enum Visibility { Visible, Hidden, Collapsed }
}
#endif

#if FRAMEWORK
namespace System.Windows
{
    public class ResourceDictionary
    {
        private readonly Hashtable m_Items = new Hashtable();
        public Uri Source { get; set; }
        public Collection<ResourceDictionary> MergedDictionaries { get; } = new Collection<ResourceDictionary>();
        public object this[object key] { get { return m_Items[key]; } set { m_Items[key] = value; } }
        public void Add(object key, object value) { m_Items.Add(key, value); }
    }

    public class Application
    {
        /// <summary>No WPF application runs under Mono.</summary>
        public static Application Current { get { return null; } }
        public ResourceDictionary Resources { get; set; } = new ResourceDictionary();
    }

    public class Window : System.Windows.Controls.ContentControl
    {
        /// <summary>No window opens under Mono: a dialog ends at once, with no result.</summary>
        public bool? ShowDialog() { return null; }
    }

    public enum WindowStartupLocation { Manual = 0, CenterScreen = 1, CenterOwner = 2 }

    public static class SystemParameters
    {
        public static bool HighContrast { get { return false; } }
    }
}

namespace System.Windows.Controls
{
    public class ContentControl { }
    public class TextBlock { }
    // The element types of the database utility's windows (031), so that code naming them loads.
    public class Panel { }
    public class StackPanel : Panel { }
    public class Grid : Panel { }
    public class Label : ContentControl { }
    public class Button : ContentControl { }
    public class RadioButton : ContentControl { }
    public class TextBox { }
    public class PasswordBox { }
    // The element types of the job status window (030), whose fields its globals' status handler
    // names (through the Telerik stand-in's ribbon, menu and grid classes).
    public class Control : ContentControl { }
    public class ItemsControl : Control { }
    public class HeaderedItemsControl : ItemsControl { }
    public class HeaderedContentControl : ContentControl { }
    public class ComboBox : Primitives.Selector { }
    public class ListBox : Primitives.Selector { }
    public class ContextMenu : Primitives.MenuBase { }
    public class MenuItem : HeaderedItemsControl { }
    public class GridSplitter : Primitives.Thumb { }
    // The element types of the endpoint's window (024), whose static fields its globals' status
    // and connection handlers read (through the Telerik stand-in's tab classes).
    public class TabControl : Primitives.Selector { }
    public class TabItem : HeaderedContentControl { }
}
namespace System.Windows.Documents
{
    public class Hyperlink { }
}
namespace System.Windows.Controls.Primitives
{
    public class MultiSelector { }
    public class Selector : ItemsControl { }
    public class MenuBase : ItemsControl { }
    public class Thumb : Control { }
}
namespace System.Windows
{
    public class DataTemplate { }
}
namespace System.Windows.Data
{
    public class Binding { }
}

namespace System.Windows.Data
{
    public interface IValueConverter
    {
        object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture);
        object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture);
    }

    public interface IMultiValueConverter
    {
        object Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture);
        object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture);
    }
}

// The log viewer's (026) window type, named by its globals.
namespace System.Windows.Markup
{
    public interface IStyleConnector
    {
        void Connect(int connectionId, object target);
    }
}
#endif
