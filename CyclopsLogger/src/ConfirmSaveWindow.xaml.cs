/*
 * Save dialog that splits a full path at its last backslash into a folder and an editable file
 * name. OK rebuilds Path from the folder and the edited name. The XML and CSV buttons set a flag
 * and leave Path unchanged, and Cancel returns false. Clicking the folder opens it in Explorer.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;
using System.Diagnostics;
using System.Windows.Input;

namespace CyclopsLogger
{
    /// <summary>
    /// Interaction logic for ConfirmSaveWindow.xaml
    /// </summary>
    public partial class ConfirmSaveWindow : Window
    {
        /// <summary>
        /// Holds the full path passed in; after OK it holds the folder plus the edited file name.
        /// </summary>
        private string mPath;
        public string Path
        {
            get { return mPath; }
            set { mPath = value; }
        }

        private bool mSaveXML;
        public bool SaveXML
        {
            get { return mSaveXML; }
            set { mSaveXML = value; }
        }

        private bool mSaveCSV;
        public bool SaveCSV
        {
            get { return mSaveCSV; }
            set { mSaveCSV = value; }
        }

        public ConfirmSaveWindow()
        { 
            InitializeComponent();
        }

        public ConfirmSaveWindow(string path)
        {
            InitializeComponent();

            Path = path;

            int intChar = Path.LastIndexOf("\\");
            // For a\b\c.csv the split is at index 3, giving a\b\ and c.csv; with no backslash, or
            // one only at index 0, both text blocks keep their markup values.
            if (intChar > 0)
            {
                tbPath.Text = Path.Substring(0, intChar + 1);
                string strFile = Path.Substring(intChar+1,Path.Length-intChar-1);
                tbFileName.Text = strFile;
                
            }

            this.Topmost = true;
        }

        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            int intChar = Path.LastIndexOf("\\");
            if (intChar > 0)
            {
                string strTemp = Path.Substring(0, intChar + 1);
                Path = strTemp + tbFileName.Text;
            }
            else
            {
                // A path with no usable folder part yields an empty Path, not the file name alone.
                Path = String.Empty;
            }
            this.DialogResult = true;
        }

        private void btnSaveXML_Click(object sender, RoutedEventArgs e)
        {
            // The caller tells the XML choice from the CSV one by these flags; OK leaves both
            // false.
            this.SaveXML = true;
            this.DialogResult = true;
        }

        private void btnSaveCSV_Click(object sender, RoutedEventArgs e)
        {
            this.SaveCSV = true;
            this.DialogResult = true;
        }
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
        }

        private void tbPath_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Starts Explorer with its /n switch and the folder shown in the dialog.
            Process.Start("explorer.exe", "/n, " + tbPath.Text);
        } 
    }
}
