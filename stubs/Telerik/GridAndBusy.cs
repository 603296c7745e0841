// Stand-in for Telerik's WPF controls (continued): the grid, its columns, filters and export, the
// busy indicator and the button, as the licence dialogs (025) use them; built on plain WPF.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Security;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Markup;
using System.Windows.Media;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Data;

[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")]
[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls.GridView")]

namespace Telerik.Windows.Data
{
    public enum FilterOperator { IsEqualTo, IsNotEqualTo }

    /// <summary>Keeps the rows whose property Member compares with Value as Operator says.</summary>
    public class FilterDescriptor
    {
        public string Member { get; set; }
        public FilterOperator Operator { get; set; }
        public object Value { get; set; }
        public bool IsCaseSensitive { get; set; } = true;

        public bool Matches(object item)
        {
            var p = item?.GetType().GetProperty(Member);
            object v = p?.GetValue(item, null);
            bool equal = v is string s && Value is string t
                ? string.Equals(s, t, IsCaseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase)
                : Equals(v, Value);
            return Operator == FilterOperator.IsEqualTo ? equal : !equal;
        }
    }
}

namespace Telerik.Windows.Controls.GridView
{
    public class GridViewRow : Telerik.Windows.Controls.RadRowItem
    {
        public Visibility? DetailsVisibility { get; set; }
    }

    public class GridViewDataControl : MultiSelector
    {
        public GridViewColumnCollection Columns { get; } = new GridViewColumnCollection();
    }
}

namespace Telerik.Windows.Controls
{
    public class RadButton : Button { }

    public class RadBusyIndicator : ContentControl
    {
        public bool IsBusy { get; set; }
        public object BusyContent { get; set; }
    }

    public class GridViewColumn
    {
        public string UniqueName { get; set; }
        public object Header { get; set; }
        public bool IsVisible { get; set; } = true;
        public DataTemplate CellTemplate { get; set; }
        public GridViewLength Width { get; set; } = GridViewLength.Auto;
        public string SortMemberPath { get; set; }
    }

    public class GridViewDataColumn : GridViewColumn
    {
        public Binding DataMemberBinding { get; set; }
        public bool IsReadOnly { get; set; }
        public string DataFormatString { get; set; }
    }

    /// <summary>The grid's columns, found by UniqueName.</summary>
    public class GridViewColumnCollection : ObservableCollection<GridViewColumn>
    {
        public GridViewColumn this[string uniqueName] => this.FirstOrDefault(c => c.UniqueName == uniqueName);
    }

    public enum ExportFormat { ExcelML }
    public enum ExportElement { Table, Row, Cell }

    public class GridViewExportOptions
    {
        public ExportFormat Format { get; set; }
        public bool ShowColumnHeaders { get; set; }
        public bool ShowColumnFooters { get; set; }
        public bool ShowGroupFooters { get; set; }
    }

    public class GridViewElementExportingEventArgs : EventArgs
    {
        public ExportElement Element { get; set; }
        public object Value { get; set; }
    }

    public partial class RadGridView : GridViewDataControl
    {
        public RadGridView()
        {
            FilterDescriptors.CollectionChanged += (s, e) =>
                Items.Filter = FilterDescriptors.Count == 0 ? null : new Predicate<object>(i => FilterDescriptors.All(f => f.Matches(i)));
        }

        public ObservableCollection<FilterDescriptor> FilterDescriptors { get; } = new ObservableCollection<FilterDescriptor>();
        public bool AutoGenerateColumns { get; set; }
        public bool IsReadOnly { get; set; }
        public bool ShowGroupPanel { get; set; }
        public Visibility RowIndicatorVisibility { get; set; }

        public event EventHandler<GridViewElementExportingEventArgs> ElementExporting;

        /// <summary>Writes the rows shown, in the visible bound columns, as an ExcelML workbook.</summary>
        public void Export(Stream stream, GridViewExportOptions options)
        {
            var cols = Columns.OfType<GridViewDataColumn>().Where(c => c.IsVisible && c.DataMemberBinding != null).ToList();
            var w = new StreamWriter(stream);
            Raise(ExportElement.Table, null);
            w.Write("<?xml version=\"1.0\"?><Workbook xmlns=\"urn:schemas-microsoft-com:office:spreadsheet\" xmlns:ss=\"urn:schemas-microsoft-com:office:spreadsheet\"><Worksheet ss:Name=\"Sheet1\"><Table>");
            var rows = new List<IEnumerable<object>>();
            if (options.ShowColumnHeaders) rows.Add(cols.Select(c => c.Header));
            foreach (object item in Items)
                rows.Add(cols.Select(c => item.GetType().GetProperty(c.DataMemberBinding.Path.Path)?.GetValue(item, null)));
            foreach (var row in rows)
            {
                Raise(ExportElement.Row, row);
                w.Write("<Row>");
                foreach (object cell in row)
                {
                    Raise(ExportElement.Cell, cell);
                    w.Write("<Cell><Data ss:Type=\"String\">" + SecurityElement.Escape(Convert.ToString(cell)) + "</Data></Cell>");
                }
                w.Write("</Row>");
            }
            w.Write("</Table></Worksheet></Workbook>");
            w.Flush();
        }

        private void Raise(ExportElement element, object value)
        {
            ElementExporting?.Invoke(this, new GridViewElementExportingEventArgs { Element = element, Value = value });
        }
    }

    public static class ParentOfTypeExtensions
    {
        /// <summary>The nearest element of type T above element in the visual tree, or null.</summary>
        public static T ParentOfType<T>(this DependencyObject element) where T : DependencyObject
        {
            for (var p = element == null ? null : VisualTreeHelper.GetParent(element); p != null; p = VisualTreeHelper.GetParent(p))
                if (p is T t) return t;
            return null;
        }
    }
}
