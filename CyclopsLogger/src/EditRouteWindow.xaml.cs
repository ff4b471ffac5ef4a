/*
 * Dialog that shows a Route's name and, on OK, writes the edited text back into that same Route
 * before closing with a true result.
 */
using System.Windows;
using System.Windows.Controls;

namespace CyclopsLogger
{
    public partial class EditRouteWindow : Window
    {
        public Route route;
        public EditRouteWindow()
        {
            InitializeComponent();
        }

        public EditRouteWindow(Route route)
        {
            InitializeComponent();
            this.route = route;
            tbRouteName.Text = route.Name;
        }

        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            route.Name = tbRouteName.Text;
            DialogResult = true;
        }
    }
}
