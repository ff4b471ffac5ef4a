/*
 * Dialog that copies a Location's values into its controls when it opens and, when OK is clicked,
 * writes the edited values back into that same Location object. The numeric values are shown as
 * doubles and stored back as floats. Because the Location is changed in place, the caller sees the
 * edits through its own reference.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using System.Windows.Forms;

namespace CyclopsLogger
{
    /// <summary>
    /// Interaction logic for EditLocationWindow.xaml
    /// </summary>
    public partial class EditLocationWindow : Window
    {
        Location mlocation;

        public EditLocationWindow()
        {
            InitializeComponent();
        }

        public EditLocationWindow(Location location)
        {
            InitializeComponent();

            mlocation = location;

            //Populate the fields
            tbEmissivity.Value = (double)mlocation.Emissivity;
            tbName.Text = mlocation.Name.ToString();
            tbWindowFactor.Value = (double)mlocation.WindowCorrection;
            cbEnableWindowComp.IsChecked = mlocation.WindowEnabled;
            tbLocationNotes.Text = mlocation.Notes;
            tbLocationID.Text = mlocation.ID;
        }

        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            //Update the class
            mlocation.Emissivity = (float)tbEmissivity.Value;
            mlocation.Name = tbName.Text;
            mlocation.WindowCorrection = (float)tbWindowFactor.Value;
            // IsChecked is a nullable bool, so reading Value relies on the checkbox never being
            // left in its indeterminate state.
            mlocation.WindowEnabled = cbEnableWindowComp.IsChecked.Value;
            mlocation.Notes = tbLocationNotes.Text;
            mlocation.ID = tbLocationID.Text;

            // Setting DialogResult to true closes the window and makes ShowDialog return true to
            // the caller.
            DialogResult = true;

        }
    }
}
