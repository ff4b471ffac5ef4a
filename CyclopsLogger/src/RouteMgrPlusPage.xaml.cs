/*
 * Edits routes and their locations in a tree working copy, and sends a chosen route to one of nine
 * numbered slots on the device. The constructor and LoadRouteDataIntoViewData copy the view
 * model's routes into the data collection shown by the tree. UpdateViewModelFromLocalModel copies
 * them back, so edits reach the view model only through OK or Save. A route's slot is kept on its
 * tree item and mirrored in the view model as one UID string per slot. Sending goes through
 * SendRoutePage: SendRoute keeps the route in mSelectedRoute, and when that page reports a slot,
 * the handler marks the selected tree item and writes the route to the device as a series of
 * commands.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Collections.ObjectModel;
using System.Xml.Serialization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Telerik.Windows.Controls;
using System.Diagnostics;
using System.Media;

namespace CyclopsLogger
{
    public partial class RouteMgrPlusPage : Page
    {
        /// <summary>
        /// Device that the slot-selection handler writes route commands to.
        /// </summary>
        CyclopsDevice m_Cyclops;
        MyViewModel m_ViewModel;

        /// <summary>
        /// Working copy bound to the tree: top-level items are routes, and each route's Items holds
        /// its locations.
        /// </summary>
        ObservableCollection<RouteItem> data;
        /// <summary>
        /// Route built by btnSend_Click and handed over by SendRoute, read later by
        /// mSendRoutePage_SelectedRouteLocationEvent once a slot is picked.
        /// </summary>
        Route mSelectedRoute = null;

        public RouteMgrPlusPage(CyclopsDevice m_Cyclops, MyViewModel m_ViewModel)
        {
            this.InitializeComponent();

            this.data = new ObservableCollection<RouteItem>();
            this.m_Cyclops = m_Cyclops;
            this.m_ViewModel = m_ViewModel;
            this.LoadRouteDataIntoViewData();

            this.xTreeListView.ItemsSource = data;
            this.tbFileName.Text = m_ViewModel.LoggerSettings.RouteFilePath;
        }

        private void LoadRouteDataIntoViewData()
        {
            data.Clear();
            foreach (Route route in m_ViewModel.RouteList)
            {
                // Route items pass true where location items pass false; the 1.0 values are
                // placeholders overwritten from the route on the next lines.
                RouteItem ri = new RouteItem(route.ID, route.Name, 1.0d, 1.0d, false, true, "");
                ri.Emissivity = route.Emissivity;
                ri.Window = route.WindowCorrection;
                ri.WindowEnabled = route.WindowEnabled;
                ri.Notes = route.Notes;
                ri.UidString = route.UidString;
                // A route takes the first slot, checked from 1 to 9, whose stored UID string
                // contains its own as a substring; with no match the slot is not set here.
                if (m_ViewModel.CyclopsRouteID1.Contains(ri.UidString))
                {
                    ri.CyclopsRouteSlot = 1;
                }
                else if (m_ViewModel.CyclopsRouteID2.Contains(ri.UidString))
                {
                    ri.CyclopsRouteSlot = 2;
                }
                else if (m_ViewModel.CyclopsRouteID3.Contains(ri.UidString))
                {
                    ri.CyclopsRouteSlot = 3;
                }
                else if (m_ViewModel.CyclopsRouteID4.Contains(ri.UidString))
                {
                    ri.CyclopsRouteSlot = 4;
                }
                else if (m_ViewModel.CyclopsRouteID5.Contains(ri.UidString))
                {
                    ri.CyclopsRouteSlot = 5;
                }
                else if (m_ViewModel.CyclopsRouteID6.Contains(ri.UidString))
                {
                    ri.CyclopsRouteSlot = 6;
                }
                else if (m_ViewModel.CyclopsRouteID7.Contains(ri.UidString))
                {
                    ri.CyclopsRouteSlot = 7;
                }
                else if (m_ViewModel.CyclopsRouteID8.Contains(ri.UidString))
                {
                    ri.CyclopsRouteSlot = 8;
                }
                else if (m_ViewModel.CyclopsRouteID9.Contains(ri.UidString))
                {
                    ri.CyclopsRouteSlot = 9;
                }
                foreach (Location location in route.LocationList)
                {
                    // Each location becomes a child item carrying its own emissivity, window
                    // correction and notes.
                    ri.Items.Add(new RouteItem(location.ID, location.Name, location.Emissivity, location.WindowCorrection, location.WindowEnabled, false, location.Notes));
                }
                data.Add(ri);
            }
        }

        private void UpdateViewModelFromLocalModel()
        {
            // The route list is rebuilt from scratch in tree order, so routes deleted in the tree
            // disappear and IDs or names edited in the tree replace the old ones.
            m_ViewModel.RouteList.Clear();
            foreach (RouteItem route in data)
            {
                Route r = new Route();
                r.ID = route.ID;
                r.Name = route.Description;
                r.UidString = route.UidString;
                // The tree holds doubles; the model stores floats, so values are narrowed here.
                r.Emissivity = (float)route.Emissivity;
                r.WindowCorrection = (float)route.Window;
                r.WindowEnabled = route.WindowEnabled;
                r.Notes = route.Notes;
                // Only slots claimed by some route are written; a slot that no route holds keeps
                // its previous UID string.
                if (route.CyclopsRouteSlot > 0)
                {
                    switch (route.CyclopsRouteSlot)
                    {
                        case 1: m_ViewModel.CyclopsRouteID1 = route.UidString; break;
                        case 2: m_ViewModel.CyclopsRouteID2 = route.UidString; break;
                        case 3: m_ViewModel.CyclopsRouteID3 = route.UidString; break;
                        case 4: m_ViewModel.CyclopsRouteID4 = route.UidString; break;
                        case 5: m_ViewModel.CyclopsRouteID5 = route.UidString; break;
                        case 6: m_ViewModel.CyclopsRouteID6 = route.UidString; break;
                        case 7: m_ViewModel.CyclopsRouteID7 = route.UidString; break;
                        case 8: m_ViewModel.CyclopsRouteID8 = route.UidString; break;
                        case 9: m_ViewModel.CyclopsRouteID9 = route.UidString; break;
                    }
                }
                foreach (RouteItem location in route.Items)
                {
                    Location l = new Location();
                    l.ID = location.ID;
                    l.Name = location.Description;
                    l.Emissivity = (float)location.Emissivity;
                    l.WindowCorrection = (float)location.Window;
                    l.WindowEnabled = location.WindowEnabled;
                    l.Notes = location.Notes;
                    r.LocationList.Add(l);
                }
                m_ViewModel.RouteList.Add(r);
            }
        }

        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            // The tree must be copied into the view model first, or the save would write the
            // routes as they were before editing.
            this.UpdateViewModelFromLocalModel();
            this.m_ViewModel.SaveRoutesToFile();
            NavigationService.GoBack();
        }

        private void btnOpenFile_Click(object sender, RoutedEventArgs e)
        {
            System.Windows.Forms.OpenFileDialog openFileDialog = new System.Windows.Forms.OpenFileDialog();
            openFileDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            openFileDialog.Filter = "txt files (*.xml)|*.xml|All files (*.*)|*.*";
            // FilterIndex is 1-based, so 2 opens the dialog on "All files".
            openFileDialog.FilterIndex = 2;
            openFileDialog.RestoreDirectory = true;

            if (openFileDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                // Loading replaces the view model's routes and then rebuilds the tree, discarding
                // any unsaved edits in it.
                m_ViewModel.ReadRoutesFromFile(openFileDialog.FileName);
                this.LoadRouteDataIntoViewData();
                tbFileName.Text = openFileDialog.FileName;
            }
        }

        private void btnSave_Click(object sender, RoutedEventArgs e)
        {
            System.Windows.Forms.SaveFileDialog saveFileDialog = new System.Windows.Forms.SaveFileDialog();
            saveFileDialog.Filter = "xml Files(*.xml)|*.xml|All(*.*)|*";
            saveFileDialog.InitialDirectory = m_ViewModel.FileLocation;
            // The dialog starts in the folder of the current route file.
            saveFileDialog.InitialDirectory = System.IO.Path.GetDirectoryName(m_ViewModel.LoggerSettings.RouteFilePath);
            if (saveFileDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                // Same order as OK: copy the tree into the view model, then save, here to the
                // chosen path instead of the default one.
                this.UpdateViewModelFromLocalModel();
                m_ViewModel.SaveRoutesToFile(saveFileDialog.FileName);
                tbFileName.Text = saveFileDialog.FileName;
            }
        }

        private void btnNewRoute_Click(object sender, RoutedEventArgs e)
        {
            if (data.Count > 999)
                return;
            // Route IDs start from the row count: with 5 routes the new one is "R006", or the next
            // number that no route has yet. The limit above allows up to 1000 routes.
            int n = data.Count + 1;
            while (data.Any(r => r.ID == "R" + n.ToString("D3")))
                n++;
            string tmpRoute = "R" + n.ToString("D3");
            data.Add(new RouteItem(tmpRoute, "Route " + tmpRoute, 1.0, 1.0, false, true, ""));
            // Selecting the new route makes it the current item, so New Location adds to it next.
            xTreeListView.SelectedItem = data.Last();
        }

        private void btnNewLocation_Click(object sender, RoutedEventArgs e)
        {
            // A selected location adds a sibling right after it; a selected route appends to its
            // end.
            RouteItem ri = (RouteItem)xTreeListView.CurrentItem;
            if (ri == null)
                return;

            // Is the current selected item a route?
            if (ri.IsRoute == false)
            {
                // Then find the parent!
                foreach (RouteItem item in data)
                {
                    int i = item.Items.IndexOf(ri);
                    if (i >= 0)
                    {
                        // At most 100 locations per route, which keeps the two-digit index sent
                        // with each location within 00 to 99.
                        if (item.Items.Count > 99)
                            return;
                        // The ID comes from the count, e.g. a route with 3 locations gets "L004";
                        // a route with 100 or more is refused by the check above.
                        string tmp = "L" + (item.Items.Count + 1).ToString("D3");
                        // The new location inherits its route's emissivity and window settings.
                        double tmpEmissivity = item.Emissivity;
                        double tmpWindow = item.Window;
                        bool isWindowEnabled = item.WindowEnabled;
                        item.Items.Insert(i + 1, new RouteItem(tmp, "Location " + tmp, tmpEmissivity, tmpWindow, isWindowEnabled, false, ""));
                        // Changing the location list gives the route a new UID and clears its
                        // slot, so it is no longer shown as the route held on the device.
                        item.UidString = item.CreateUidString();
                        item.CyclopsRouteSlot = 0;
                        xTreeListView.SelectedItem = item.Items[i + 1];
                        break;
                    }
                }
            }
            else
            {
                int i = data.IndexOf(ri);
                if (i >= 0)
                {
                    if (data[i].Items.Count > 99)
                        return;
                    string tmp = "L" + (data[i].Items.Count + 1).ToString("D3");
                    double tmpEmissivity = data.ElementAt(i).Emissivity;
                    double tmpWindow = data.ElementAt(i).Window;
                    bool isWindowEnabled = data.ElementAt(i).WindowEnabled;
                    data[i].Items.Add(new RouteItem(tmp, "Location " + tmp, tmpEmissivity, tmpWindow, isWindowEnabled, false, ""));
                    data[i].UidString = data[i].CreateUidString();
                    data[i].CyclopsRouteSlot = 0;
                    xTreeListView.SelectedItem = data[i].Items.Last();
                }
            }
            // Brings the new location into view in the first column.
            xTreeListView.ScrollIntoViewAsync(xTreeListView.SelectedItem, xTreeListView.Columns[0], null);
        }

        private void btnSend_Click(object sender, RoutedEventArgs e)
        {
            RouteItem ri = (sender as RadButton).CommandParameter as RouteItem;
            // The slot handler later marks whichever item is selected, so the sent route is
            // selected before navigating away.
            xTreeListView.SelectedItem = ri;
            if (ri != null)
            {
                Route route = new Route();
                route.ID = ri.ID;
                route.Name = ri.Description;
                route.UidString = ri.UidString;

                // A route with no locations is not sent. Notes are not part of the sent data.
                if (ri.Items.Count > 0)
                {
                    foreach (RouteItem location in ri.Items)
                    {
                        Location newLocation = new Location();
                        newLocation.ID = location.ID;
                        newLocation.Name = location.Description;
                        newLocation.Emissivity = (float)location.Emissivity;
                        newLocation.WindowCorrection = (float)location.Window;
                        newLocation.WindowEnabled = location.WindowEnabled;
                        route.LocationList.Add(newLocation);
                    }
                    SendRoute(route);
                }
            }
        }

        private void btnDelete_Click(object sender, RoutedEventArgs e)
        {
            RouteItem ri = (sender as RadButton).CommandParameter as RouteItem;
            if (ri != null && ri.IsRoute == false)
            {
                // Then find the parent!
                foreach (RouteItem item in data)
                {
                    // Every route is searched, and the location is removed from each one whose
                    // Items contains it.
                    int i = item.Items.IndexOf(ri);
                    if (i >= 0)
                    {
                        // The site is removed from its route. The parent gets a new UID and loses its
                        // slot, the same as when a site is added.
                        item.Items.RemoveAt(i);
                        item.UidString = item.CreateUidString();
                        item.CyclopsRouteSlot = 0;
                    }
                }
            }
            else if (ri != null)
            {
                // Deleting a route removes it together with its locations.
                data.Remove(ri);
            }
        }

        private void SendRoute (Route route)
        {
            SendRoutePage mSendRoutePage = new SendRoutePage(this.m_ViewModel);
            // Kept for the handler, which runs after the user picks a slot on SendRoutePage.
            mSelectedRoute = route;
            // The handler is attached before navigating so that a slot chosen on the other page
            // reaches this page.
            mSendRoutePage.SelectedRouteLocationEvent += new SelectedRouteLocationEventHandler(mSendRoutePage_SelectedRouteLocationEvent);
            NavigationService.Navigate(mSendRoutePage);
        }

        private void mSendRoutePage_SelectedRouteLocationEvent(int slotID)
        {
            ((RouteItem)xTreeListView.SelectedItem).CyclopsRouteSlot = slotID;
            foreach (RouteItem item in data)
            {
                if (item != (RouteItem)xTreeListView.SelectedItem && item.CyclopsRouteSlot == slotID)
                {
                    item.CyclopsRouteSlot = 0;
                }
            }

            string txCommand = "";
            // First delete the old route
            txCommand = "DRE," + slotID.ToString();
            m_Cyclops.SendRouteLocation(txCommand);

            // The route's UID goes with the slot, e.g. "ERI,3,<uid>".
            txCommand = "ERI," + slotID.ToString() + "," + this.mSelectedRoute.UidString;
            m_Cyclops.SendRouteLocation(txCommand);

            // Then create the new route
            int i = 0;
            string locationID = string.Empty;
            // One ERL command per location, in list order, with a zero-based two-digit index.
            foreach (Location location in this.mSelectedRoute.LocationList)
            {
                txCommand = "ERL,";
                txCommand += slotID.ToString() + ",";
                txCommand += i.ToString("D2") + ",";
                locationID = location.ID;
                // IDs shorter than four characters are padded with trailing zeros, e.g. "L01"
                // becomes "L010"; longer IDs are sent unchanged.
                if (locationID.Length < 4)
                {
                    locationID = locationID.PadRight(4, '0');
                }
                txCommand += locationID + ",";
                // Emissivity is sent in hundredths with three digits, e.g. 0.95 becomes "095" and
                // 1.0 becomes "100".
                int tmpEmissivity = (int)Math.Round(location.Emissivity * 100d, 0);
                txCommand += tmpEmissivity.ToString("D3") + ",";
                int windowEnabled = 0;
                if (location.WindowEnabled == true)
                {
                    windowEnabled = 1;
                }
                else
                {
                    windowEnabled = 0;
                }
                txCommand += windowEnabled.ToString() + ",";
                // Window correction is sent in thousandths with four digits, e.g. 1.0 becomes
                // "1000"; so location L001 at 0.95 with the window on, sent to slot 3 at index 0,
                // gives "ERL,3,00,L001,095,1,1000".
                tmpEmissivity = (int)Math.Round(location.WindowCorrection * 1000, 0);
                txCommand += tmpEmissivity.ToString("D4");
                m_Cyclops.SendRouteLocation(txCommand);
                i += 1;
            }
            // Set only after every command for the route has been passed to the device.
            this.SendRouteInProgress = true;
        }

        public bool SendRouteInProgress { get; set; }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.GoBack();
        }

        private void tbFileName_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Clicking the file name opens Explorer with the file selected, but only if that path
            // exists.
            if (File.Exists(tbFileName.Text))
            {
                Process.Start("explorer.exe", "/select,\"" + tbFileName.Text + "\"");
            }
        }

        private void btnImportRoute_Click(object sender, RoutedEventArgs e)
        {
            System.Windows.Forms.OpenFileDialog openFileDialog = new System.Windows.Forms.OpenFileDialog();
            openFileDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            openFileDialog.Filter = "txt files (*.csv)|*.csv|All files (*.*)|*.*";
            openFileDialog.FilterIndex = 2;
            openFileDialog.RestoreDirectory = true;

            if (openFileDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                // All selected names are passed, but only the first is read.
                this.ImportRouteData(openFileDialog.FileNames);
            }
        }

        private void ImportRouteData (string [] fileNames)
        {
            CsvSerializer<Location> loctationSer = new CsvSerializer<Location>();
            Route importedLocations = new Route();

            IList<Location> loadedLocations = null;

            // The chosen file is only read, never written.
            using (FileStream stream = new FileStream(fileNames[0], FileMode.Open, FileAccess.Read))
            {
                // Each CSV record is deserialized into a Location.
                loadedLocations = loctationSer.Deserialize(stream);
            }
            importedLocations.LocationList = new ObservableCollection<Location>(loadedLocations);
        }
    }
}
