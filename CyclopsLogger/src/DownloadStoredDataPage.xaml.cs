/*
 * Lets the user pick a destination folder and start a download of stored data, then moves on to a
 * progress page. The view model given to the constructor is the page's binding source. It also
 * receives the chosen folder and the download call, and it is passed on to the progress page.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using System.Windows.Forms;

namespace CyclopsLogger
{
    public partial class DownloadStoredDataPage : Page
    {
        MyViewModel mViewModel;
        public DownloadStoredDataPage()
        {
            InitializeComponent();
        }
        public DownloadStoredDataPage(MyViewModel mViewModel)
        {
            InitializeComponent();
            this.mViewModel = mViewModel;
            this.DataContext = mViewModel;
        }

        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.GoBack();
        }

        private void btnDownload_Click(object sender, RoutedEventArgs e)
        {
            mViewModel.DownloadCyclopsStoredData();
            NavigationService.Navigate(new DownloadAllProgress(mViewModel));
        }

        private void btnFileBrowse_Click(object sender, RoutedEventArgs e)
        {
            FolderBrowserDialog fbBrowse = new FolderBrowserDialog();
            fbBrowse.ShowNewFolderButton = true;
            // The chosen path is stored only when the dialog returns OK, so cancelling leaves
            // FileLocation as it was.
            if (fbBrowse.ShowDialog() == DialogResult.OK)
            {
                mViewModel.FileLocation = fbBrowse.SelectedPath;
            }
        }
    }
}
