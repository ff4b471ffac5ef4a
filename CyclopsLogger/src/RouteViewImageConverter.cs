/*
 * Maps a route tree item to the relative path of its icon for a WPF binding. Non-route items get
 * the location icon, routes in slots 1 to 9 get the numbered route icon, and null or any other
 * slot gets the plain route icon. ConvertBack throws, so the binding can only run one way.
 */
using System;
using System.Windows.Data;
using System.Globalization;

namespace CyclopsLogger
{        
    class RouteViewImageConverter : IValueConverter
    {
        public object Convert (object value, Type type, object parameter, CultureInfo culture)
        {
            if (value == null)
            {
                return "Images/Route.png";
            }

            // Any non-null value must be a RouteItem, because any other type makes this cast
            // throw.
            RouteItem routeItem = (RouteItem)value;

            if (routeItem.IsRoute)
            {
                // For example, slot 4 returns CyclopsRoute4.png, while slot 0, slot 10 or a
                // negative slot falls to the default and returns Route.png.
                switch (routeItem.CyclopsRouteSlot)
                {
                    case 0:
                        return "Images/Route.png";
                    case 1:
                        return "Images/CyclopsRoute1.png";
                    case 2:
                        return "Images/CyclopsRoute2.png";
                    case 3:
                        return "Images/CyclopsRoute3.png";
                    case 4:
                        return "Images/CyclopsRoute4.png";
                    case 5:
                        return "Images/CyclopsRoute5.png";
                    case 6:
                        return "Images/CyclopsRoute6.png";
                    case 7:
                        return "Images/CyclopsRoute7.png";
                    case 8:
                        return "Images/CyclopsRoute8.png";
                    case 9:
                        return "Images/CyclopsRoute9.png";
                    default:
                        return "Images/Route.png";
                }        
            }
            else
            {
                return "Images/Location.png";
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
