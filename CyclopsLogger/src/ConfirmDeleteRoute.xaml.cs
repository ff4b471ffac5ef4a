/*
 * Confirmation dialog whose OK handler sets the dialog result to true, which closes a modally
 * shown window and is what its caller checks.
 */
using System.Windows;
using System.Windows.Controls;

namespace CyclopsLogger
{
    /// <summary>
    /// Interaction logic for ConfirmDeleteRoute.xaml
    /// </summary>
    public partial class ConfirmDeleteRoute : Window
    {  
        public ConfirmDeleteRoute() 
        {
            InitializeComponent();
        }
 
        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
        }
    }
}
