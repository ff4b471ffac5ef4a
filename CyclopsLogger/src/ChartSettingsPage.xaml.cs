using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;

namespace CyclopsLogger
{
    /// <summary>
    /// Interaction logic for ChartSettingsPage.xaml
    /// Extends page to allow for better navigation
    /// </summary>
    public partial class ChartSettingsPage : Page
    {  
        public ChartSettingsPage(MyViewModel ViewModel)
        {
            InitializeComponent(); 
            DataContext = ViewModel;
        } 
         

        private void btnExitSettings_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.GoBack();
        }

        /// <summary>
        /// Like Cancel, this only returns to the previous page; the check boxes apply as they change.
        /// </summary>
        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.GoBack();
        }
    }

}
