/*
 * Page whose bindings read the shared view model. OK and Cancel both just navigate back, and
 * neither copies, saves nor reverts anything.
 */
using System.Windows;
using System.Windows.Controls;

namespace CyclopsLogger
{
    /// <summary>
    /// Interaction logic for TimedLoggingPage.xaml
    /// </summary>
    public partial class TimedLoggingPage : Page
    {
        public TimedLoggingPage(MyViewModel ViewModel)
        {
            this.InitializeComponent();
            // The caller's view model becomes the binding source.
            DataContext = ViewModel;
        }
        private void btnOK_Click(object sender, RoutedEventArgs e)
        {            
            NavigationService.GoBack();
        }
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.GoBack();
        }
    }
}
