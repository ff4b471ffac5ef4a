/*
 * Code-behind for a WPF page: the constructor builds the controls declared in the page's XAML, and
 * the settings button's clicks arrive here.
 */
using System.IO.Ports;
using System.Windows.Forms;
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Controls;
using GraphControls;

namespace CyclopsLogger
{
    public partial class RoutePage : Page
    {
        public RoutePage()
        {
            InitializeComponent();
        }

        private void btnSettings_Click(object sender, RoutedEventArgs e)
        {
        }
    }
}
