using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace CyclopsLogger
{
    /// <summary>
    /// Maps a route item to the style of its row button. With RoutesOnly set the button shows on
    /// route rows only (a site alone is never sent); otherwise it shows on every row.
    /// </summary>
    class ItemTypeToStyleConverter : IValueConverter
    {
        public bool RoutesOnly { get; set; }

        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            RouteItem item = value as RouteItem;
            Style style = new Style(typeof(Button));
            if (item == null || (RoutesOnly && !item.IsRoute))
            {
                style.Setters.Add(new Setter(UIElement.VisibilityProperty, Visibility.Collapsed));
            }
            return style;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
