/*
 * Displays the view model's routes grouped by their Site value, and shows the locations of the
 * selected route in a second list. Buttons add routes, delete them after confirmation, and move or
 * set the selection. Other buttons add or remove locations on the selected route, or load a
 * location image picked from disk. All edits go straight into the view model's collections, so any
 * other view bound to them sees the same changes. Only the two-argument constructor sets the
 * fields; the parameterless one leaves them null.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace CyclopsLogger
{
    /// <summary>
    /// Interaction logic for RouteEdit.xaml
    /// </summary>
    public partial class RouteEditPage : Page
    {
        private MyViewModel m_ViewModel;
        private CyclopsDevice m_Cyclops;

        /// <summary>
        /// Holds the same collection object as m_ViewModel.RouteList, so adding or removing here
        /// changes the view model's list.
        /// </summary>
        private ObservableCollection<Route> myRouteList;
        private ObservableCollection<Location> myLocationList;
        /// <summary>
        /// Points at the LocationList of the route last selected and is replaced on each selection
        /// change; lvLocations shows this same collection, so edits to it appear at once.
        /// </summary>
        private ObservableCollection<Location> mySelectedRouteLocations;

        public RouteEditPage()
        {
            InitializeComponent();
        }

        public RouteEditPage(CyclopsDevice cyclops, MyViewModel vModel)
        {
            InitializeComponent();

            m_ViewModel = vModel;
            m_Cyclops = cyclops;

            DataContext = m_ViewModel;

            myRouteList = m_ViewModel.RouteList;
            lvRoutes.ItemsSource = myRouteList;
            // GetDefaultView returns the view shared by every binding to this collection, so the
            // grouping added next applies to all of them, with one group per distinct Site.
            CollectionView view = (CollectionView)CollectionViewSource.GetDefaultView(lvRoutes.ItemsSource);
            PropertyGroupDescription groupDescription = new PropertyGroupDescription("Site");
            view.GroupDescriptions.Add(groupDescription);

            // With no routes yet (no route file), the location list starts empty.
            if (myRouteList.Count > 0)
                mySelectedRouteLocations = myRouteList[0].LocationList;
            
            // With no routes this sets ItemsSource to null, and the list stays empty until a route
            // is selected.
            lvLocations.ItemsSource = mySelectedRouteLocations;

        }

        private void btnBack_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.GoBack();
        }

        private void btnOpenFile_Click(object sender, RoutedEventArgs e)
        {

        }

        private void btnShowSelectedItem_Click(object sender, RoutedEventArgs e)
        {
            foreach (var v in lvRoutes.SelectedItems)
            {
                MessageBox.Show((v as Route).Name);
            }
        }

        private void btnSelectLast_Click(object sender, RoutedEventArgs e)
        {
            // With no items this sets -1, which clears the selection.
            lvRoutes.SelectedIndex = lvRoutes.Items.Count - 1;
        }

        private void btnSelectNext_Click(object sender, RoutedEventArgs e)
        {
            // Wraps to the first item when nothing is selected or the last item is selected; with
            // three items, index 1 moves to 2 and index 2 moves back to 0.
            int newIndex = 0;

            if (lvRoutes.SelectedIndex >= 0 && lvRoutes.SelectedIndex < lvRoutes.Items.Count - 1)
            {
                newIndex = lvRoutes.SelectedIndex + 1;
            }

            lvRoutes.SelectedIndex = newIndex;
        }

        private void btnSelectCSharp_Click(object sender, RoutedEventArgs e)
        {
            // Stops at the first route whose Name contains "C#", and setting SelectedItem replaces
            // any earlier multiple selection.
            foreach (var v in lvRoutes.Items)
            {
                if ((v is Route) && (v as Route).Name.Contains("C#"))
                {
                    lvRoutes.SelectedItem = v;
                    return;
                }
            }
        }

        private void btnSelectAll_Click(object sender, RoutedEventArgs e)
        {
            foreach (var v in lvRoutes.Items)
            {
                lvRoutes.SelectedItems.Add(v);
            }
        }

        void EditRoute(object sender, RoutedEventArgs e)
        {

            // The row's Route comes in as the button's CommandParameter.
            MessageBox.Show(((sender as Button).CommandParameter as Route).ToString());

        }

        void DeleteRoute(object sender, RoutedEventArgs e)
        {

            ConfirmDeleteRoute wndDlg = new ConfirmDeleteRoute();
            // The route is removed only when the dialog returns true.
            if (wndDlg.ShowDialog().Value)
            {
                Route rt = (sender as Button).CommandParameter as Route;
                myRouteList.Remove(rt);
            }
        }

        private void btnAddRoute_Click(object sender, RoutedEventArgs e)
        {
            // The number starts from the current count and moves past any ID already in use. With
            // three routes the new one is "MyRoute 4" with ID "4", unless a route "4" remains.
            int idx = myRouteList.Count + 1;
            while (myRouteList.Any(r => r.ID == idx.ToString()))
                idx++;
            string strName = "MyRoute " + idx.ToString();
            // The fixed Site value places each new route in the "MySite" group of the grouped
            // view.
            Route newRoute = new Route() { Name = strName, Site = "MySite", ID = idx.ToString() };
            myRouteList.Add(newRoute);
        }

        void SendRoute(object sender, RoutedEventArgs e)
        {

            Route rt = (sender as Button).CommandParameter as Route;

            MessageBox.Show("Sent Route to Cyclops: " + rt.ToString());

        }

        private void lvRoutes_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // SelectedItem is null when the selection is cleared, and then the location list keeps
            // showing the previous route's locations.
            if (lvRoutes.SelectedItem != null)
            {
                tbSelectedRoute.Text = (lvRoutes.SelectedItem as Route).ToString();

                mySelectedRouteLocations = (lvRoutes.SelectedItem as Route).LocationList;
                lvLocations.ItemsSource = mySelectedRouteLocations;
            }
        }

        void EditLocation(object sender, RoutedEventArgs e)
        {
        }

        void DeleteLocation(object sender, RoutedEventArgs e)
        {
            Location lc = (sender as Button).CommandParameter as Location;

            // The location is removed from the route that is selected at the moment of the click;
            // if that route's list does not hold it, Remove leaves the list unchanged.
            if (lvRoutes.SelectedItem != null)
            {
                var grp = lvRoutes.SelectedItem as Route;

                grp.LocationList.Remove(lc);
            }
        }
        private void btnAddLocation_Click(object sender, RoutedEventArgs e)
        {
            Route gp = (sender as Button).CommandParameter as Route;

            if (lvRoutes.SelectedItem != null)
            {
                var grp = lvRoutes.SelectedItem as Route;

                // A default Location is added to the selected route, and it appears in lvLocations
                // while that route's list is the one shown.
                grp.LocationList.Add(new Location());
            }
        }

        void EditLocationImage(object sender, RoutedEventArgs e)
        {
            Location locItem = (sender as Button).CommandParameter as Location;

            Stream myStream = null;
            // Uses the Windows Forms dialog, so its result is compared with the Windows Forms
            // DialogResult.OK.
            System.Windows.Forms.OpenFileDialog openFileDialog1 = new System.Windows.Forms.OpenFileDialog();

            openFileDialog1.InitialDirectory = "c:\\";
            openFileDialog1.Filter = "Image Files(*.BMP;*.JPG;*.PNG)|*.BMP;*.JPG;*.PNG";
            openFileDialog1.RestoreDirectory = true;

            if (openFileDialog1.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                try
                {
                    // Opening the stream checks that the file can be read. The using block
                    // disposes the stream once LoadImage, which reads the file by name, returns.
                    if ((myStream = openFileDialog1.OpenFile()) != null)
                    {
                        using (myStream)
                        {
                            // Load the image from the file
                            locItem.LoadImage(openFileDialog1.FileName);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Failures from opening the file or from LoadImage end up here and are only
                    // shown to the user.
                    MessageBox.Show("Error: Could not read file from disk. Original error: " + ex.Message);
                }

            }
        }

        private void btnSave_Click(object sender, RoutedEventArgs e)
        {

        }


    }
}
