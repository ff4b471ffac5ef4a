using System;
using System.Windows.Data;

namespace CyclopsLogger
{
    /// <summary>
    /// Binding converter that chooses a tree-node icon path. A Route gets the route image, and
    /// every other value, null included, gets the location image. ConvertBack throws, so the
    /// converter only works in one-way bindings.
    /// </summary>
    class TreeImageConverter : IValueConverter
    {

        public object Convert(object value, Type type, object parameter, System.Globalization.CultureInfo culture)
        {
            if (value is Route)
            {
                return "Images/Route.png";
            }
            else
            {
                return "Images/Location.png";
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
