/*
 * Shows routes and their locations in an Aga.Controls.Tree view whose model must be set through
 * SetModel before any button is used. Each row button passes a Route or a Location as its
 * CommandParameter, and each handler checks which type it got. A route or location is edited in a
 * dialog or deleted after confirmation, and a route can be handed to listeners through
 * SendRouteEvent. After a successful edit the model is detached and set again so the tree redraws.
 */
using Aga.Controls.Tree;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;

namespace CyclopsLogger
{
    /// <summary>
    /// Interaction logic for RouteEditorControl.xaml
    /// </summary>
    public partial class RouteEditorControl : UserControl
    {

        private CyclopsDevice mCyclops;
        private RouteViewModel mRouteListModel;

        /// <summary>
        /// Listeners receive the route whose send button was clicked.
        /// </summary>
        public event SendRouteEventHandler SendRouteEvent;

        public Route SeletectedRoute { get; set; }

        public RouteEditorControl()
        {
            InitializeComponent();
        }

        internal void SetModel(RouteViewModel model)
        {
            mRouteListModel = model;
            _tree.Model = mRouteListModel;
        }

        /// <summary>
        /// Same as the one-argument overload, and it also stores the device.
        /// </summary>
        internal void SetModel(RouteViewModel mRouteListModel, CyclopsDevice cyclops)
        {
            this.mRouteListModel = mRouteListModel;
            _tree.Model = mRouteListModel;
            this.mCyclops = cyclops;
        }

        private void _tree_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            ListView listView = sender as ListView;
            GridView gView   = listView.View as GridView;
        
            // The first column takes whatever width the other columns and the vertical scroll bar
            // leave. With a 500 width, a 17 scroll bar and other columns of 100 and 80, it gets
            // 303.
            double workingWidth = listView.ActualWidth - SystemParameters.VerticalScrollBarWidth;
        
            // Starts at 1 so the first column's own width is not subtracted.
            for (int i = 1; i < gView.Columns.Count; i++)
            {
                workingWidth -= gView.Columns[i].ActualWidth;
            }
        
            gView.Columns[0].Width = workingWidth;
        }

        private void btnEditRoute_Click(object sender, RoutedEventArgs e)
        {
            Button senderButton = sender as Button;
            Route senderRoute = senderButton.CommandParameter as Route;
            if ( senderRoute != null )
            {
                EditRouteWindow wndDlg = new EditRouteWindow(senderRoute);

                // The tree is redrawn only when the dialog returns true.
                if (wndDlg.ShowDialog().Value)
                {
                    // Route edits are saved, but we need a trick here to ensure a Redraw of the tree:
                    // after setting the model to null, the tree will stop to update views. It will only start to update views again after set 
                    // the model again.
                    _tree.Model = null;
                    _tree.Model = mRouteListModel;

                }
            }
            else
            {

                // When the parameter is not a Route, it is tried as a Location, and anything else
                // is ignored.
                Location senderLocation = senderButton.CommandParameter as Location;
                if ( senderLocation != null)
                {
                    EditLocationWindow wndLocDlg = new EditLocationWindow(senderLocation);
                    if (wndLocDlg.ShowDialog().Value)
                    {
                        // same tricks like above ...
                        _tree.Model = null;
                        _tree.Model = mRouteListModel;

                    }
                }
            }
        }

        private void btnDeleteRoute_Click(object sender, RoutedEventArgs e)
        {

            // We add here a popup confirmation ...
            ConfirmDeleteRoute wndDlg = new ConfirmDeleteRoute();
            if (wndDlg.ShowDialog().Value)
            {

                Button senderButton = sender as Button;
                Route deleteRoute = senderButton.CommandParameter as Route;
                if (deleteRoute != null)
                {
                    // Reads the tree's current model, which is the same object that SetModel
                    // stored, and removes the route from its top-level Root list.
                    RouteViewModel theModel = _tree.Model as RouteViewModel;

                    theModel.Root.Remove(deleteRoute);

                }
                else
                {
                    Location deleteLocation = senderButton.CommandParameter as Location;
                    if(deleteLocation != null)
                    {
                        FocusManager.GetFocusedElement(this);
                        // The owning route is the one whose list holds the clicked location,
                        // whichever tree node is selected.
                        Route parentRoute = (_tree.Model as RouteViewModel).Root.FirstOrDefault(r => r.LocationList.Contains(deleteLocation));
                        if(parentRoute != null)
                        {
                            // delete location from List ...
                            int locIndex = parentRoute.LocationList.IndexOf(deleteLocation);
                            if (locIndex >= 0)
                            {
                                parentRoute.LocationList.RemoveAt(locIndex);
                            }
                        }
                    }
                }
            }

        }

        private void btnSendRoute_Click(object sender, RoutedEventArgs e)
        {
            Button snderButton = sender as Button;
            Route route = snderButton.CommandParameter as Route;
            if(route != null)
            {
                // The route is stored in the public property before the event is raised, so
                // listeners can read it there as well as from the argument.
                SeletectedRoute = route;
                SendRouteEvent.Invoke(SeletectedRoute);

            }
        }

    }
}
