/*
 * Acts as a menu page whose buttons navigate to the stored-data, route and download-all pages,
 * each given the same view model. It can also clear the device data after a confirmation dialog.
 * In every case the clear button returns to the previous page, whether or not the data was
 * cleared.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;

namespace CyclopsLogger
{
    public partial class DownloadDataPage : Page
    {
        private MyViewModel mViewModel;
        public DownloadDataPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The view model is kept here and passed on unchanged to every page this one navigates to.
        /// </summary>
        public DownloadDataPage(MyViewModel ViewModel)
        {
            InitializeComponent();
            mViewModel = ViewModel;            
        }

      
        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.GoBack();
        }

        private void btnDownloadData_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.Navigate(new DownloadStoredDataPage(mViewModel));
        }

        private void btnDownloadRoutes_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.Navigate(new DownloadRouteDataPage(mViewModel));
        }

        private void btnDownloadAll_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.Navigate(new DownloadAllPage(mViewModel));
        }

        private void btnClearCyclopsData_Click(object sender, RoutedEventArgs e)
        {
            ConfirmDeleteRoute confirmDeleteRouteDlg = new ConfirmDeleteRoute();
            bool? result = confirmDeleteRouteDlg.ShowDialog();
            // The data is cleared only when the dialog returns true. Any other answer skips
            // straight to going back.
            if (result.Value == true)
            {
                mViewModel.ClearCyclopsData();
            }
            NavigationService.GoBack();
        }
    }
}
