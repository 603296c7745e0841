// Stand-in for Telerik's WPF controls (continued): the ribbon window and its parts, pickers, the
// grid's sorting, row and column members, and the virtual (paged) collection view, as the log
// viewer (026) and the job status window (030) use them; built on plain WPF.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Controls.GridView;

namespace Telerik.Windows
{
    public class RadRoutedEventArgs : RoutedEventArgs { }
}

namespace Telerik.Windows.Controls
{
    public enum ButtonSize { Small, Medium, Large }
    public enum SortingState { None, Ascending, Descending }

    /// <summary>A column width: a number of pixels, or Auto.</summary>
    public struct GridViewLength
    {
        public GridViewLength(double value) { Value = value; IsAuto = false; }
        public double Value { get; private set; }
        public bool IsAuto { get; private set; }
        public static GridViewLength Auto => new GridViewLength { IsAuto = true };
    }

    public class GridViewSortingEventArgs : EventArgs
    {
        public GridViewColumn Column { get; set; }
        public SortingState OldSortingState { get; set; }
        public SortingState NewSortingState { get; set; }
        public bool Cancel { get; set; }
    }

    public class RadRibbonWindow : Window { }

    public class ApplicationMenu : ItemsControl
    {
        public void HideInternalPopups() { }
    }

    public class RadRibbonView : ItemsControl
    {
        public ApplicationMenu ApplicationMenu { get; set; } = new ApplicationMenu();
        public bool IsBackstageOpen { get; set; }
        public RadRibbonBackstage Backstage { get; set; }
        public string ApplicationName { get; set; }
        public Visibility HelpButtonVisibility { get; set; }
        public Visibility ApplicationButtonVisibility { get; set; }
        public Visibility MinimizeButtonVisibility { get; set; }
        /// <summary>
        /// HelpRequested is never raised in this stub; Telerik's ribbon raises it when its help
        /// button is clicked.
        /// </summary>
        public event EventHandler<RadRoutedEventArgs> HelpRequested;
    }

    public class RadRibbonBackstage : ItemsControl { }

    public class RadRibbonBackstageItem : HeaderedContentControl
    {
        public bool IsSelectable { get; set; } = true;
        public event RoutedEventHandler Click;
    }

    public class RadRibbonTab : HeaderedItemsControl { }
    public class RadRibbonGroup : HeaderedItemsControl { }

    public class RadRibbonButton : Button
    {
        public string Text { get; set; }
        public ButtonSize Size { get; set; }
    }

    public class RadRibbonDropDownButton : RadRibbonButton
    {
        /// <summary>
        /// DropDownContent is never shown and DropDownOpened and DropDownClosed are never raised in
        /// this stub, while Telerik's button opens a popup with that content and raises both
        /// events.
        /// </summary>
        public object DropDownContent { get; set; }
        public event RoutedEventHandler DropDownOpened;
        public event RoutedEventHandler DropDownClosed;
    }

    public class RadComboBox : ComboBox { }
    public class RadRibbonComboBox : RadComboBox { }
    public class RadListBox : ListBox { }
    public class RadContextMenu : ContextMenu { }
    public class RadMenuItem : MenuItem { }

    public class RadDateTimePicker : Control
    {
        /// <summary>
        /// SelectedValue is a plain property in this stub, so a binding can't target it, unlike
        /// Telerik's picker, where it is a dependency property.
        /// </summary>
        public DateTime? SelectedValue { get; set; }
    }

    public class RadNumericUpDown : Control
    {
        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register("Value", typeof(double?), typeof(RadNumericUpDown), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
        public double? Value { get => (double?)GetValue(ValueProperty); set => SetValue(ValueProperty, value); }
        /// <summary>
        /// Value is not kept between Minimum and Maximum in this stub, unlike Telerik's control,
        /// which coerces it into that range.
        /// </summary>
        public double Minimum { get; set; }
        public double Maximum { get; set; } = double.MaxValue;
        public bool IsInteger { get; set; }
    }
}

namespace Telerik.Windows.Controls.GridView
{
    public class GridViewCell : ContentControl { }

    public class RowEventArgs : EventArgs
    {
        public Control Row { get; set; }
    }

    public class RowLoadedEventArgs : EventArgs
    {
        public Control Row { get; set; }
    }
}

namespace Telerik.Windows.Controls
{
    public partial class RadGridView
    {
        public DataTemplate RowDetailsTemplate { get; set; }
        /// <summary>
        /// None of these grid events is raised in this stub; Telerik raises Sorting when a column
        /// header is clicked, RowActivated when a row is activated and RowLoaded as each row is
        /// loaded.
        /// </summary>
        public event EventHandler<GridViewSortingEventArgs> Sorting;
        public event EventHandler<RowEventArgs> RowActivated;
        public event EventHandler<RowLoadedEventArgs> RowLoaded;
    }
}

namespace Telerik.Windows.Data
{
    public class ObservableItemCollection<T> : ObservableCollection<T> { }

    public class VirtualQueryableCollectionViewItemsLoadingEventArgs : EventArgs
    {
        public int StartIndex { get; set; }
        public int ItemCount { get; set; }
    }

    /// <summary>
    /// A list of VirtualItemCount items that are loaded on demand: reading an item that is not
    /// loaded raises ItemsLoading for the LoadSize items from it, and the handler calls Load.
    /// </summary>
    public class VirtualQueryableCollectionView : IList, INotifyCollectionChanged
    {
        private readonly List<object> items = new List<object>();
        private readonly List<bool> loaded = new List<bool>();

        public event EventHandler<VirtualQueryableCollectionViewItemsLoadingEventArgs> ItemsLoading;
        public event NotifyCollectionChangedEventHandler CollectionChanged;

        public int LoadSize { get; set; } = 50;

        public int VirtualItemCount
        {
            get { return items.Count; }
            set
            {
                items.Clear(); loaded.Clear();
                for (int i = 0; i < value; i++) { items.Add(null); loaded.Add(false); }
                CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
            }
        }

        /// <summary>Puts the rows of items (an IEnumerable, or a DataTable's rows) from startIndex on.</summary>
        public void Load(int startIndex, object items)
        {
            IEnumerable rows = items is System.Data.DataTable table ? table.Rows : (IEnumerable)items;
            int i = startIndex;
            foreach (object row in rows)
            {
                if (i >= this.items.Count) break;
                this.items[i] = row; loaded[i] = true; i++;
            }
        }

        public object this[int index]
        {
            get
            {
                if (!loaded[index])
                {
                    ItemsLoading?.Invoke(this, new VirtualQueryableCollectionViewItemsLoadingEventArgs { StartIndex = index, ItemCount = Math.Min(LoadSize, items.Count - index) });
                    loaded[index] = true;
                }
                return items[index];
            }
            set { items[index] = value; }
        }

        public int Count => items.Count;
        public bool IsReadOnly => true;
        public bool IsFixedSize => true;
        public object SyncRoot => this;
        public bool IsSynchronized => false;
        public IEnumerator GetEnumerator() { for (int i = 0; i < Count; i++) yield return this[i]; }
        public bool Contains(object value) => items.Contains(value);
        public int IndexOf(object value) => items.IndexOf(value);
        public void CopyTo(Array array, int index) { for (int i = 0; i < Count; i++) array.SetValue(this[i], index + i); }
        public int Add(object value) { throw new NotSupportedException(); }
        public void Clear() { throw new NotSupportedException(); }
        public void Insert(int index, object value) { throw new NotSupportedException(); }
        public void Remove(object value) { throw new NotSupportedException(); }
        public void RemoveAt(int index) { throw new NotSupportedException(); }
    }
}
