/*
 * Supplies a two-level tree to the Aga.Controls tree view, with the routes in Root at the top and
 * each route's locations beneath it. GetChildren(null) gives the top level and GetChildren(route)
 * gives that route's locations. HasChildren marks only a route with locations as expandable.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections;
using Aga.Controls.Tree;

namespace CyclopsLogger
{
    public class RouteViewModel : ITreeModel
    {
        /// <summary>
        /// Builds routeCount routes, each holding locationCount locations. For example, (2, 3, n)
        /// gives "Route 0" and "Route 1", each with "Location 0" to "Location 2".
        /// </summary>
        public static RouteViewModel CreateTestModel(int routeCount, int locationCount, int count3)
        {
            RouteViewModel model = new RouteViewModel();

            for (int i = 0; i < routeCount; i++)
            {
                Route route = new Route();
                route.Name = "Route " + i;

                for (int j = 0; j < locationCount; j++)
                {
                    Location location = new Location();
                    location.Name = "Location " + j;
                    route.LocationList.Add(location);
                }
                model.Root.Add(route);
            }

            return model;
        }

        public ObservableCollection<Route> Root { get; set; }

        public RouteViewModel()
        {
            // Root starts empty rather than null, so GetChildren(null) and CreateTestModel can use
            // it at once.
            Root = new ObservableCollection<Route>();
        }

        #region ITreeModel Members

        public IEnumerable GetChildren(object parent)
        {
            if (parent == null)
            {
                parent = Root;
                return Root;
            }
            else
            {
                // The parent must be a Route here, because as yields null for anything else and
                // reading LocationList would then throw.
                var node = parent as Route;
                return node.LocationList;
            }
        }

        public bool HasChildren(object parent)
        {
            var node = parent as Route;
            // A route with three locations gives true, while an empty route or a Location gives
            // false.
            return (node != null &&node.LocationList.Count > 0);
        }

        #endregion
    }
}
