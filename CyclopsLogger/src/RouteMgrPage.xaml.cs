/*
 * Backs a page that edits the route tree and sends a chosen route to the CyclopsDevice. The
 * constructor binds the tree control to a RouteViewModel whose root is the view model's route
 * list. It also listens for the tree's send request and for view model changes. A send request
 * opens SendRoutePage; once that page reports a slot, the remembered route is written as a delete
 * command, then a route info command, then one location command per location, in that order.
 * Buttons add routes and locations, save or load the XML file, and navigate back.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Xml.Linq;
using System.Windows.Forms;

namespace CyclopsLogger
{
    delegate void DelegateUpdateRoutes();

    public partial class RouteMgrPage : Page
    {
        private CyclopsDevice mCyclops;
        private MyViewModel mViewModel;
        private RouteViewModel mRouteListModel;
        private DelegateUpdateRoutes m_DelegateUpdateRoutes;
        private SendRoutePage mSendRoutePage;
        /// <summary>
        /// Route picked in the tree, kept until SendRoutePage reports the slot to write it into.
        /// </summary>
        private Route mSelectedRoute;

        public RouteMgrPage()
        {
            InitializeComponent();
        }

        public RouteMgrPage(CyclopsDevice cyclops, MyViewModel viewModel)
        {
            InitializeComponent();
            mCyclops = cyclops; 
            mViewModel = viewModel;
            DataContext = mViewModel;
            mRouteListModel = new RouteViewModel();
            mRouteListModel.Root = mViewModel.RouteList;
            mTreeList.SetModel(mRouteListModel, cyclops);
            mTreeList.SendRouteEvent += new SendRouteEventHandler(mTreeList_SendRouteEvent);
            viewModel.PropertyChanged += new PropertyChangedEventHandler(viewModel_PropertyChanged);
            m_DelegateUpdateRoutes = new DelegateUpdateRoutes(UpdateRoutes);
        }

        /// <summary>
        /// Each request builds a new SendRoutePage, so its slot event only ever refers to the route
        /// stored here.
        /// </summary>
        void mTreeList_SendRouteEvent(Route route)
        {
            mSendRoutePage = new SendRoutePage(mViewModel);
            mSelectedRoute = route;
            mSendRoutePage.SelectedRouteLocationEvent += new SelectedRouteLocationEventHandler(mSendRoutePage_SelectedRouteLocationEvent);
            this.NavigationService.Navigate(mSendRoutePage);
        }


        /// <summary>
        /// Lines go out as "DRE,slot", then "ERI,slot,uid" with the route's UidString, then one
        /// "ERL" line per location in list order. For slot 3 and a first location with ID "1",
        /// emissivity 0.95, window enabled and correction 0.85, the line is
        /// "ERL,3,00,1,095,1,0850".
        /// </summary>
        void mSendRoutePage_SelectedRouteLocationEvent(int slotID)
        {
            // Delete the route first
            string outp = "";
            outp = "DRE" + "," + slotID.ToString();
            mCyclops.SendRouteLocation(outp);

            // Enter the route slot info
            outp = "ERI" + ","+ slotID.ToString() + "," + mSelectedRoute.UidString;
            mCyclops.SendRouteLocation(outp);

            // Firmware index starts at 0
            int index = 0;
            // Now write the route location
            foreach (Location location in mSelectedRoute.LocationList)
            {
                outp = "ERL,";
                outp = outp + slotID.ToString() + ",";                      // Slot value
                // Index is padded to two digits: 0 gives "00" and 12 gives "12".
                outp = outp + index.ToString("D2") + ",";                   // Index value
                outp = outp + location.ID + ",";                            // Location ID
                // Emissivity is scaled by 100 and rounded, then padded to three digits. 0.95
                // gives "095" and 1.0 gives "100".
                int tempInt = (int)Math.Round(location.Emissivity*100.0f);  // Then Emissivity
                outp = outp + tempInt.ToString("D3") + ",";                 
                int windowEnabled = 0;                                      // Then Window enabled
                if (location.WindowEnabled)
                {
                    windowEnabled = 1;
                }
                else
                {
                    windowEnabled = 0;
                }
                outp = outp + windowEnabled.ToString() + ",";
                // Window correction is scaled by 1000 and rounded, then padded to four digits.
                // 0.85 gives "0850" and 1.0 gives "1000".
                tempInt = (int)Math.Round(location.WindowCorrection*1000.0f);
                outp = outp + tempInt.ToString("D4");
                mCyclops.SendRouteLocation(outp);
                index++;
            }
        }


        void UpdateRoutes()
        {
        }

        

        /// <summary>
        /// Only a "RouteList" change is handled: the tree's root is emptied and then refilled from
        /// the view model's list in order.
        /// </summary>
        void viewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "RouteList")
            {
                mRouteListModel.Root.Clear();
                int i = 0;
                foreach (Route route in mViewModel.RouteList)
                {
                    mRouteListModel.Root.Add(mViewModel.RouteList[i++]);
                }

                // Deselect all items
                this.mTreeList._tree.SelectAll();
                // Adding and then removing a blank Location leaves the selected route's locations
                // unchanged, but raises an add notification and a remove notification on its list.
                if (this.mTreeList._tree.SelectedNode != null)
                {
                    Route route = this.mTreeList._tree.SelectedNode.Tag as Route;
                    Location location = new Location();

                    if (route != null)
                    {
                        route.LocationList.Add(location);
                        route.LocationList.Remove(location);
                    }
                }
                // Selection is cleared again whether or not a route was found.
                this.mTreeList._tree.UnselectAll();
            }
        }

        /// <summary>
        /// Cancelling the dialog saves nothing; the start folder comes from the view model's
        /// FileLocation.
        /// </summary>
        private void btnSave_Click(object sender, RoutedEventArgs e)
        {
            SaveFileDialog saveDlg = new SaveFileDialog();
            saveDlg.Filter = "xml Files(*.xml)|*.xml|All(*.*)|*";
            saveDlg.InitialDirectory = mViewModel.FileLocation;
            if (saveDlg.ShowDialog() == DialogResult.OK)
            {
                mViewModel.SaveRoutesToFile(saveDlg.FileName);
            }
        }

        private void btnOpenFile_Click(object sender, RoutedEventArgs e)
        {
            OpenFileDialog openFileDialog = new OpenFileDialog();
            openFileDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            openFileDialog.Filter = "txt files (*.xml)|*.xml|All files (*.*)|*.*";
            // FilterIndex is 1-based, so 2 preselects the "All files" filter.
            openFileDialog.FilterIndex = 2;
            // RestoreDirectory puts the process's current directory back after the dialog closes.
            openFileDialog.RestoreDirectory = true;
            if (openFileDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                mViewModel.ReadRoutesFromFile(openFileDialog.FileName);
            }
        }

        private void btnBack_Click(object sender, RoutedEventArgs e)
        {
            this.NavigationService.GoBack();
        }

        /// <summary>
        /// Example: with two routes whose IDs are "1" and "3", n starts at 3, "3" is taken, so the
        /// new route gets "4". The selected node is collapsed, the route is appended to the root,
        /// and the model is handed to the tree again.
        /// </summary>
        private void btnNewRoute_Click(object sender, RoutedEventArgs e)
        {
            // The new ID starts at the next position in the root list and moves past any ID
            // already in use.
            int n = mRouteListModel.Root.Count + 1;
            while (mRouteListModel.Root.Any(r => r.ID == n.ToString()))
                n++;
            Route route = new Route() { Name = "New Route", ID = n.ToString()};
            if (this.mTreeList._tree.SelectedNode != null)
            {
                this.mTreeList._tree.SelectedNode.IsExpanded = false;
            }

            mRouteListModel.Root.Add(route);
            int count = this.mTreeList._tree.Items.Count;
            mTreeList.SetModel(mRouteListModel);
        }

        /// <summary>
        /// Works only when the selected node holds a Route. The new ID is the location count plus
        /// 1, with no check for IDs already in use, and the node is expanded to show the new
        /// location.
        /// </summary>
        private void btnNewLocation_Click(object sender, RoutedEventArgs e)
        {
            if (this.mTreeList._tree.SelectedNode != null)
            {
                if (this.mTreeList._tree.SelectedNode.Tag is Route)
                {
                    int n = (this.mTreeList._tree.SelectedNode.Tag as Route).LocationList.Count + 1;
                    Location location = new Location() { Name = "NewLocation", ID = n.ToString() };
                    (this.mTreeList._tree.SelectedNode.Tag as Route).LocationList.Add(location);
                    (this.mTreeList._tree.SelectedNode.IsExpanded) = true;
                }
            }
        }

        /// <summary>
        /// Saves through the no-argument SaveRoutesToFile before going back; btnExitSettings_Click
        /// does the same.
        /// </summary>
        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            mViewModel.SaveRoutesToFile();
            this.NavigationService.GoBack();
        }

        private void btnExitSettings_Click(object sender, RoutedEventArgs e)
        {
            mViewModel.SaveRoutesToFile();
            this.NavigationService.GoBack();
        }

    } // End of RouteMgrPage class

}// End of CyclopsLogger namespace
