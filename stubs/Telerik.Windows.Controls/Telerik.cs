// Stand-in for the Telerik WPF controls (Telerik.Windows.Controls and its GridView and Data parts),
// outside code no registry serves: each class derives from the nearest WPF control and has only
// the members the program's XAML and code use.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")]

namespace Telerik.Windows.Controls
{
    public class RadButton : Button { }

    public class RadComboBox : ComboBox { }

    public class RadComboBoxItem : ComboBoxItem { }

    public class RadWindow : Window { }

    public static class StyleManager
    {
        /// <summary>
        /// The theme name is only stored and nothing applies it, unlike Telerik's StyleManager,
        /// which restyles the control with that theme.
        /// </summary>
        public static readonly DependencyProperty ThemeProperty = DependencyProperty.RegisterAttached(
            "Theme", typeof(string), typeof(StyleManager));

        public static string GetTheme(DependencyObject element) { return (string)element.GetValue(ThemeProperty); }

        public static void SetTheme(DependencyObject element, string value) { element.SetValue(ThemeProperty, value); }
    }

    public class GridViewDataColumn : DataGridTemplateColumn
    {
        public static readonly DependencyProperty IsVisibleProperty = DependencyProperty.Register(
            "IsVisible", typeof(bool), typeof(GridViewDataColumn), new PropertyMetadata(true,
                (d, e) => ((GridViewDataColumn)d).Visibility = (bool)e.NewValue ? Visibility.Visible : Visibility.Collapsed));

        /// <summary>
        /// DataMemberBinding is only stored and never read, so the cell shows only what its
        /// templates bind, unlike Telerik, where it supplies the cell's displayed value.
        /// </summary>
        public BindingBase DataMemberBinding { get; set; }

        public DataTemplate CellEditTemplate
        {
            get { return CellEditingTemplate; }
            set { CellEditingTemplate = value; }
        }

        public bool IsVisible
        {
            get { return (bool)GetValue(IsVisibleProperty); }
            set { SetValue(IsVisibleProperty, value); }
        }
    }

    public class GridViewToggleColumn : DataGridCheckBoxColumn
    {
        public BindingBase DataMemberBinding
        {
            get { return Binding; }
            set { Binding = value; }
        }
    }

    public class ColumnSortDescriptor
    {
        public ListSortDirection Direction { get; set; }

        public string ColumnDataMemberPath { get; set; }
    }

    /// <summary>
    /// Names, through its ItemsSource binding path, the property that holds a row's child rows.
    /// </summary>
    public class TreeListViewTableDefinition
    {
        public BindingBase ItemsSource { get; set; }
    }

    /// <summary>
    /// A grid whose rows are the items of ItemsSource, each followed by its child items (named by
    /// the first ChildTableDefinition, at every level), siblings ordered by SortDescriptors.
    /// Changes to any listed collection rebuild the rows.
    /// </summary>
    public class RadTreeListView : DataGrid
    {
        public static readonly DependencyProperty IsBusyProperty = DependencyProperty.Register(
            "IsBusy", typeof(bool), typeof(RadTreeListView));

        private readonly ObservableCollection<object> rows = new ObservableCollection<object>();
        private readonly List<INotifyCollectionChanged> watched = new List<INotifyCollectionChanged>();
        private IEnumerable source;

        public RadTreeListView()
        {
            AutoGenerateColumns = false;
            CanUserAddRows = false;
            CanUserDeleteRows = false;
            CanUserSortColumns = false;
            SortDescriptors = new ObservableCollection<ColumnSortDescriptor>();
            ChildTableDefinitions = new ObservableCollection<TreeListViewTableDefinition>();
        }

        /// <summary>
        /// IsBusy and BusyContent are only stored here and show nothing, unlike Telerik, which
        /// overlays a busy indicator with BusyContent while IsBusy is true.
        /// </summary>
        public bool IsBusy
        {
            get { return (bool)GetValue(IsBusyProperty); }
            set { SetValue(IsBusyProperty, value); }
        }

        public object BusyContent { get; set; }

        public bool AllowMultiColumnSorting { get; set; }

        public bool IsLiveSorting { get; set; }

        public bool IsLoadOnDemandEnabled { get; set; }

        public ObservableCollection<ColumnSortDescriptor> SortDescriptors { get; set; }

        public ObservableCollection<TreeListViewTableDefinition> ChildTableDefinitions { get; }

        /// <summary>
        /// The current item follows the selection.
        /// </summary>
        public new object CurrentItem
        {
            get { return SelectedItem; }
        }

        public void ScrollIntoViewAsync(object item, DataGridColumn column, Action<FrameworkElement> scrollFinishedCallback)
        {
            // The callback is never called here, unlike Telerik, which calls it once the row has
            // been scrolled into view.
            Dispatcher.BeginInvoke(new Action(() => ScrollIntoView(item, column)));
        }

        /// <summary>
        /// The grid itself always shows the flattened rows; a collection set as ItemsSource is
        /// kept as the source of those rows.
        /// </summary>
        protected override void OnItemsSourceChanged(IEnumerable oldValue, IEnumerable newValue)
        {
            if (newValue != null && newValue != rows)
            {
                source = newValue;
                ItemsSource = rows;
                Rebuild();
                return;
            }
            base.OnItemsSourceChanged(oldValue, newValue);
        }

        private void Rebuild()
        {
            object selected = SelectedItem;
            CommitEdit(DataGridEditingUnit.Row, true);
            foreach (INotifyCollectionChanged collection in watched)
                collection.CollectionChanged -= Collection_CollectionChanged;
            watched.Clear();
            rows.Clear();
            AddRows(source);
            if (selected != null && rows.Contains(selected))
                SelectedItem = selected;
        }

        private void AddRows(IEnumerable items)
        {
            if (items == null) return;
            INotifyCollectionChanged collection = items as INotifyCollectionChanged;
            if (collection != null)
            {
                collection.CollectionChanged += Collection_CollectionChanged;
                watched.Add(collection);
            }
            IEnumerable<object> ordered = items.Cast<object>();
            foreach (ColumnSortDescriptor sort in SortDescriptors.Reverse())
            {
                ColumnSortDescriptor key = sort;
                ordered = key.Direction == ListSortDirection.Ascending
                    ? ordered.OrderBy(i => MemberValue(i, key.ColumnDataMemberPath), Comparer<object>.Default)
                    : ordered.OrderByDescending(i => MemberValue(i, key.ColumnDataMemberPath), Comparer<object>.Default);
            }
            foreach (object item in ordered.ToList())
            {
                rows.Add(item);
                // Child rows are always shown, flat after their parent with no expander or indent,
                // unlike Telerik's tree list, which nests them under expandable rows.
                if (ChildTableDefinitions.Count > 0)
                {
                    Binding childBinding = ChildTableDefinitions[0].ItemsSource as Binding;
                    if (childBinding != null)
                        AddRows(MemberValue(item, childBinding.Path.Path) as IEnumerable);
                }
            }
        }

        private static object MemberValue(object item, string path)
        {
            PropertyDescriptor property = TypeDescriptor.GetProperties(item)[path];
            return property == null ? null : property.GetValue(item);
        }

        private void Collection_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            Rebuild();
        }
    }
}
