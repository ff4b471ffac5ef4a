/*
 * Page for downloading all device data: it binds the shared view model, lets the user choose the
 * target folder, then starts the download and moves to a progress page that gets the same view
 * model.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Markup;


namespace CyclopsLogger
{
    public partial class DownloadAllPage : Page
    {
        MyViewModel mViewModel;


        public DownloadAllPage()
        {
            InitializeComponent();
        }


        public DownloadAllPage(MyViewModel mViewModel)
        {
            InitializeComponent();
            this.mViewModel = mViewModel;
            this.DataContext = mViewModel;


        }


        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.GoBack();
        }


        private void btnFileBrowse_Click(object sender, RoutedEventArgs e)
        {
            var dialog = new System.Windows.Forms.FolderBrowserDialog();
            dialog.ShowNewFolderButton = true;

            if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                // The folder is stored only when the dialog returns OK.
                mViewModel.FileLocation = dialog.SelectedPath;
            }
        }

        private void btnDownloadAll_Click(object sender, RoutedEventArgs e)
        {
            // The download starts before navigation, so the progress page opens on a download
            // already running.
            mViewModel.DownloadAllCyclopsData();
            NavigationService.Navigate(new DownloadAllProgress(mViewModel));
        }

    }
}
