/*
 * Lets the user capture the view model's current reading as the background temperature. OK applies
 * emissivity window parameters when background correction is enabled, then saves the settings to
 * file and goes back.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;

namespace CyclopsLogger
{
    /// <summary>
    /// Interaction logic for BackgroundCorrPage.xaml
    /// Extends page to allow for better navigation
    /// </summary>
    public partial class BackgroundCorrPage : Page
    {
        private MyViewModel m_ViewModel; 

        public BackgroundCorrPage()
        {
            InitializeComponent();
        }

        public BackgroundCorrPage(MyViewModel ViewModel)
        {
            InitializeComponent();
            m_ViewModel = ViewModel;
            this.DataContext = this.m_ViewModel;
        }


        private void btnSaveBackValue_Click(object sender, RoutedEventArgs e)
        {
            // Only copies the value in memory; nothing is written to file until OK.
            m_ViewModel.BackgroundTemperature = m_ViewModel.CurrentValue; 
        }

        /// <summary>
        /// Goes back without saving; a value the save button already copied stays in the view
        /// model.
        /// </summary>
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.GoBack();
        }

        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            if (m_ViewModel.IsBackgroundEnabled == true)
            { 
                m_ViewModel.SetEmissivityWindowParams(1, 1, false);
            }
            m_ViewModel.SaveSettingsToFile();
            NavigationService.GoBack();
        }
    }

}
