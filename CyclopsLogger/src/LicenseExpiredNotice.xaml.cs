/*
 * Page shown when the license has expired, which either moves forward to a new license page or
 * returns to the previous page in the navigation history.
 */
using System.Windows;
using System.Windows.Controls;

namespace CyclopsLogger
{
    /// <summary>
    /// Interaction logic for LicenseExpiredNotice.xaml
    /// </summary>
    public partial class LicenseExpiredNotice : Page
    {
        public LicenseExpiredNotice()
        {
            this.InitializeComponent();
        }

        private void btnLicense_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.Navigate(new LicensePage());
        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.GoBack();
        }
    }
}
