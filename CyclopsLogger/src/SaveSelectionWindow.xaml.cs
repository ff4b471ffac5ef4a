/*
 * Modal window for choosing where to save an XML file: browsing stores the picked path in
 * SelectedPath, and OK sets DialogResult to true, closing a window opened with ShowDialog.
 */
using System;
using System.Windows.Forms;
using System.Windows;
using System.Windows.Controls;

namespace CyclopsLogger
{
    public partial class SaveSelectionWindow : Window
    {
        /// <summary>
        /// Null until a file is chosen in the browse dialog.
        /// </summary>
        public string SelectedPath { get; set; }

        public SaveSelectionWindow()
        {
            InitializeComponent();
        }

        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
        }

        private void btnFileBrowse_Click(object sender, RoutedEventArgs e)
        {
            SaveFileDialog saveFileDialog1 = new SaveFileDialog();

            saveFileDialog1.Filter = "xml Files(*.xml)|*.xml|All(*.*)|*";
            saveFileDialog1.FileName = "Routes.xml";
            saveFileDialog1.InitialDirectory =
                Environment.GetFolderPath(Environment.SpecialFolder.Personal);

            // Cancelling the dialog keeps any previously chosen path.
            if (saveFileDialog1.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                SelectedPath = saveFileDialog1.FileName;
            }
        }
    }
}
